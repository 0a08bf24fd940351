' Stand-in for the XDMD display library's Device, which can't be had here. It shows the 128x32
' DMD's dots enlarged in a window titled XDMD, and writes a line to standard output for each
' thing it is asked to show. The classes stand in namespace XDMD, this project's root namespace.
Public Class Device
    Public Enum PlayState
        Playing
        Done
    End Enum

    ' None and the instant types come first: a phase made only of them takes no frames.
    Public Enum AnimationType
        None
        InstantlyAppear
        InstantlyDisappear
        VerticalDoorClose
        VerticalDoorOpen
        ZoomIn
        ZoomOut
        Anvil
        ToplessCoffin
        ClockWipeHalf
    End Enum

    ' Each speed's value is the number of frames that one phase of a transition takes.
    Public Enum AnimationSpeed
        Fastest = 15
        Normal = 30
    End Enum

    Private Class Transition
        Public Surface As Surface, Rect As Rectangle
        Public Font As Font, Text As String, X As Integer, Y As Integer
        Public Frames As Integer
    End Class

    Private Const DotSize As Integer = 6
    Friend Shared ReadOnly DotColour As Color = Color.FromArgb(255, 88, 0)

    Friend ReadOnly Frame As New Bitmap(128, 32)
    Private ReadOnly FrameGraphics As Graphics = Graphics.FromImage(Frame)
    Private ReadOnly Window As New Form With {.Text = "XDMD", .ClientSize = New Size(128 * DotSize, 32 * DotSize), .BackColor = Color.Black}
    Private ReadOnly Transitions As New Queue(Of Transition)
    Private Playing As Transition
    Private PlayedFrames As Integer
    Private ReadOnly FrameClock As Stopwatch = Stopwatch.StartNew()
    Private Video As Process
    Private VideoFrame As Byte()
    Public VideoWidth, VideoHeight As Integer

    Public Sub New(ByVal Flag1 As Boolean, ByVal Flag2 As Boolean)
        Window.Show()
    End Sub

    ' Main builds its paths with backslashes.
    Friend Shared Function LocalPath(ByVal FileName As String) As String
        Return FileName.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    Public Sub PlayFlash(ByVal FileName As String)
        ' No Flash player can be had: the file is only opened, so a missing one fails.
        FileName = LocalPath(FileName)
        File.OpenRead(FileName).Dispose()
        Console.WriteLine("PlayFlash {0}", Path.GetFileName(FileName))
    End Sub

    Private Shared Function PhaseFrames(ByVal Type1 As AnimationType, ByVal Type2 As AnimationType, ByVal Speed As AnimationSpeed) As Integer
        If Type1 <= AnimationType.InstantlyDisappear AndAlso Type2 <= AnimationType.InstantlyDisappear Then Return 0
        Return Speed
    End Function

    Public Sub TransitionSurface(ByVal Surface As Surface, ByVal Rect As Rectangle, ByVal In1 As AnimationType, ByVal In2 As AnimationType, ByVal InSpeed As AnimationSpeed, ByVal Hold As Integer, ByVal Out1 As AnimationType, ByVal Out2 As AnimationType, ByVal OutSpeed As AnimationSpeed)
        Console.WriteLine("TransitionSurface {0}x{1} into {2},{3},{4},{5}", Surface.Width, Surface.Height, Rect.X, Rect.Y, Rect.Width, Rect.Height)
        Transitions.Enqueue(New Transition With {.Surface = Surface, .Rect = Rect, .Frames = PhaseFrames(In1, In2, InSpeed) + Hold + PhaseFrames(Out1, Out2, OutSpeed)})
    End Sub

    Public Sub TransitionFont(ByVal Font As Font, ByVal Text As String, ByVal X As Integer, ByVal Y As Integer, ByVal In1 As AnimationType, ByVal In2 As AnimationType, ByVal InSpeed As AnimationSpeed, ByVal Hold As Integer, ByVal Out1 As AnimationType, ByVal Out2 As AnimationType, ByVal OutSpeed As AnimationSpeed)
        Console.WriteLine("TransitionFont ""{0}"" at {1},{2}", Text, X, Y)
        Transitions.Enqueue(New Transition With {.Font = Font, .Text = Text, .X = X, .Y = Y, .Frames = PhaseFrames(In1, In2, InSpeed) + Hold + PhaseFrames(Out1, Out2, OutSpeed)})
    End Sub

    ' Width and Height are taken and left alone.
    Public Sub TransitionFont(ByVal Font As Font, ByVal Text As String, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal In1 As AnimationType, ByVal In2 As AnimationType, ByVal InSpeed As AnimationSpeed, ByVal Hold As Integer, ByVal Out1 As AnimationType, ByVal Out2 As AnimationType, ByVal OutSpeed As AnimationSpeed)
        TransitionFont(Font, Text, X, Y, In1, In2, InSpeed, Hold, Out1, Out2, OutSpeed)
    End Sub

    Public ReadOnly Property SurfaceFontTransitionState As PlayState
        Get
            Return If(Playing Is Nothing AndAlso Transitions.Count = 0, PlayState.Done, PlayState.Playing)
        End Get
    End Property

    ' Shows what Font.Draw put into the frame with the playing transition on top, starts the
    ' next frame blank, and waits out the rest of a 1/60 s frame.
    Public Sub RenderWait()
        If Playing Is Nothing AndAlso Transitions.Count > 0 Then Playing = Transitions.Dequeue() : PlayedFrames = 0
        If Playing IsNot Nothing Then
            If Playing.Surface IsNot Nothing Then FrameGraphics.DrawImage(Playing.Surface.Image, Playing.Rect) Else Playing.Font.Paint(Playing.X, Playing.Y, 15, Playing.Text)
            PlayedFrames += 1
            If PlayedFrames >= Playing.Frames Then Playing = Nothing
        End If
        Using G As Graphics = Window.CreateGraphics()
            G.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            G.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            G.DrawImage(Frame, Window.ClientRectangle)
        End Using
        FrameGraphics.Clear(Color.Black)
        Thread.Sleep(CInt(Math.Max(0, 1000 \ 60 - FrameClock.ElapsedMilliseconds)))
        FrameClock.Restart()
    End Sub

    Private Shared Function Run(ByVal Program As String, ByVal Arguments As String) As Process
        Return Process.Start(New ProcessStartInfo(Program, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
    End Function

    ' ffmpeg decodes at the video's own rate; a background thread keeps its newest frame.
    Public Sub PlayVideo(ByVal FileName As String, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Rect As Rectangle, ByVal Flag3 As Boolean)
        FileName = LocalPath(FileName)
        Dim Size() As String = Run("ffprobe", "-v error -select_streams v:0 -show_entries stream=width,height -of csv=p=0 """ & FileName & """").StandardOutput.ReadToEnd().Trim().Split(","c)
        VideoWidth = CInt(Size(0)) : VideoHeight = CInt(Size(1))
        Console.WriteLine("PlayVideo {0} {1}x{2}", Path.GetFileName(FileName), VideoWidth, VideoHeight)
        Dim Decoder As Process = Run("ffmpeg", "-v error -nostdin -re -i """ & FileName & """ -f rawvideo -pix_fmt bgra -")
        Dim FrameBytes As Integer = VideoWidth * VideoHeight * 4
        Video = Decoder
        Dim Reader As New Thread(Sub()
                                     Dim Output As Stream = Decoder.StandardOutput.BaseStream
                                     Do
                                         Dim Buffer(FrameBytes - 1) As Byte, Filled As Integer = 0, Count As Integer
                                         Do
                                             Count = Output.Read(Buffer, Filled, FrameBytes - Filled)
                                             Filled += Count
                                         Loop While Count > 0 AndAlso Filled < FrameBytes
                                         If Count = 0 OrElse Video IsNot Decoder Then Return
                                         VideoFrame = Buffer
                                     Loop
                                 End Sub) With {.IsBackground = True}
        Reader.Start()
    End Sub

    Public Sub DrawVideoFrame(ByVal Surface As Surface, ByVal Rect As Rectangle)
        Dim Pixels As Byte() = VideoFrame
        If Pixels Is Nothing Then Return
        Using Picture As New Bitmap(VideoWidth, VideoHeight, Imaging.PixelFormat.Format32bppArgb), G As Graphics = Graphics.FromImage(Surface.Image)
            Dim Data As Imaging.BitmapData = Picture.LockBits(New Rectangle(0, 0, VideoWidth, VideoHeight), Imaging.ImageLockMode.WriteOnly, Picture.PixelFormat)
            Runtime.InteropServices.Marshal.Copy(Pixels, 0, Data.Scan0, Pixels.Length)
            Picture.UnlockBits(Data)
            G.DrawImage(Picture, Rect)
        End Using
    End Sub

    Public Sub StopVideo()
        Console.WriteLine("StopVideo")
        If Video IsNot Nothing AndAlso Not Video.HasExited Then Video.Kill()
        Video = Nothing : VideoFrame = Nothing
    End Sub

    Public Sub Dispose()
        If Video IsNot Nothing Then StopVideo()
        Window.Close()
    End Sub
End Class
