' Runs a scripted display demo on an XDMD device until Escape is pressed. A step counter walks
' through surface, font and video transitions, and moves on to the next step only when the device
' reports that the current transition has finished. Alongside the steps, a speed value ramps up
' and down on every pass and is later passed to the final text draw. Each pass ends with
' RenderWait and DoEvents, and the device is disposed once the loop exits.
Imports XDMD

Public Class Form1
    ''' <summary>
    ''' Polled once per pass. A nonzero result means the key is down or was pressed since the last
    ''' call.
    ''' </summary>
    Public Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Integer) As Integer

    Public Shared Sub Main(ByVal CmdArgs() As String)
        Dim XD As New Device(True, True)
        Application.DoEvents()

        XD.PlayFlash(Application.StartupPath & "\uac.swf")
        Dim SurfaceToAnimate As New Surface(Application.StartupPath & "\pinballx.png", XD)
        ' Starts at -1 so the first increment selects step 0.
        Dim SurfaceCount As Integer = -1
        Dim XDF As New XDMD.Font(Application.StartupPath & "\Fonts\f7by13.gif", XD)

        Dim Direction As Boolean
        ' Bounces between 0 and 15. Rising past 15 (at 16) clamps it to 15 and reverses, and
        ' falling below 1 (at 0) reverses it back upward.
        Static Speed As Double
        Dim Score As Integer = 0
        Dim AniSurface As XDMD.Surface = Nothing
        While GetAsyncKeyState(Keys.Escape) = 0
            If Direction = False Then
                Speed += 1
                If Speed > 15 Then Direction = True : Speed = 15
            Else
                Speed -= 1
                If Speed < 1 Then Speed = 0 : Direction = False
            End If
            ' While a video surface exists, the current video frame is copied into it on every
            ' pass, so its transitions show live video.
            If AniSurface Is Nothing = False Then XD.DrawVideoFrame(AniSurface, New Rectangle(0, 0, AniSurface.Width, AniSurface.Height))
            ' Steps 7 and 8 queue no transition, so the state stays Done and those steps run on
            ' every pass.
            If XD.SurfaceFontTransitionState = XDMD.Device.PlayState.Done Then
                SurfaceCount += 1
                Select Case SurfaceCount
                    Case 0
                        ' Two transitions are queued back to back and play in order as one step.
                        XD.TransitionSurface(SurfaceToAnimate, New System.Drawing.Rectangle(0, 0, 128, 32), XDMD.Device.AnimationType.None, XDMD.Device.AnimationType.VerticalDoorClose, XDMD.Device.AnimationSpeed.Normal, 0, XDMD.Device.AnimationType.InstantlyDisappear, XDMD.Device.AnimationType.InstantlyDisappear, XDMD.Device.AnimationSpeed.Fastest)
                        XD.TransitionSurface(SurfaceToAnimate, New System.Drawing.Rectangle(0, 0, 128, 32), XDMD.Device.AnimationType.None, XDMD.Device.AnimationType.VerticalDoorOpen, XDMD.Device.AnimationSpeed.Normal, 120, XDMD.Device.AnimationType.ZoomIn, XDMD.Device.AnimationType.Anvil, XDMD.Device.AnimationSpeed.Fastest)
                    Case 1
                        XD.TransitionFont(XDF, "Welcome to the XDMD Demo.", 10, 10, XDMD.Device.AnimationType.ToplessCoffin, XDMD.Device.AnimationType.InstantlyDisappear, XDMD.Device.AnimationSpeed.Normal, 0, XDMD.Device.AnimationType.InstantlyAppear, XDMD.Device.AnimationType.InstantlyDisappear, XDMD.Device.AnimationSpeed.Normal)

                    Case 2
                        XD.PlayVideo(Application.StartupPath & "\invaders.mp4", True, False, New System.Drawing.Rectangle(0, -10, 128, 62), False)
                        ' Keeps the video's aspect ratio at width 128. For example, a 320×240
                        ' video gives 128/320×240 = 96 rows.
                        AniSurface = New XDMD.Surface(128, (128 / XD.VideoWidth) * XD.VideoHeight, XD)
                        XD.TransitionSurface(AniSurface, New System.Drawing.Rectangle(0, 0, 128, AniSurface.Height), XDMD.Device.AnimationType.VerticalDoorClose, XDMD.Device.AnimationType.InstantlyDisappear, XDMD.Device.AnimationSpeed.Normal, 0, XDMD.Device.AnimationType.ClockWipeHalf, XDMD.Device.AnimationType.InstantlyDisappear, XDMD.Device.AnimationSpeed.Normal)
                    Case 3
                        XD.TransitionSurface(AniSurface, New System.Drawing.Rectangle(0, 0, 128, AniSurface.Height), XDMD.Device.AnimationType.VerticalDoorOpen, XDMD.Device.AnimationType.ToplessCoffin, XDMD.Device.AnimationSpeed.Normal, 0, XDMD.Device.AnimationType.Anvil, XDMD.Device.AnimationType.InstantlyDisappear, XDMD.Device.AnimationSpeed.Normal)
                    Case 4
                        ' Releasing the surface and clearing the reference stops the per-pass
                        ' frame copy above.
                        XD.StopVideo()
                        AniSurface.Dispose()
                        AniSurface = Nothing
                    Case 5
                        XD.TransitionFont(XDF, "Text Fade.", 10, 10, XDMD.Device.AnimationType.None, XDMD.Device.AnimationType.InstantlyDisappear, XDMD.Device.AnimationSpeed.Normal, 0, XDMD.Device.AnimationType.Anvil, XDMD.Device.AnimationType.InstantlyDisappear, XDMD.Device.AnimationSpeed.Normal)
                    Case 6
                        XD.TransitionFont(XDF, "Zoom.", -18, 0, 32, 32, XDMD.Device.AnimationType.ZoomOut, XDMD.Device.AnimationType.InstantlyDisappear, XDMD.Device.AnimationSpeed.Normal, 0, XDMD.Device.AnimationType.ZoomIn, XDMD.Device.AnimationType.Anvil, XDMD.Device.AnimationSpeed.Normal)
                    Case 7
                        Score += 1

                        ' Pads to six digits. For example, Score 42 becomes "000042".
                        XDF.Draw(10, 10, 15, "Score: " & Microsoft.VisualBasic.Right("0000000000" & Score.ToString, 6))
                        ' Undoing the increment repeats this step for 500 passes. After that,
                        ' Speed and Direction are reset so step 8's ramp starts from 0.
                        If Score < 500 Then SurfaceCount -= 1 Else Speed = 0 : Direction = False : Score = 0

                    Case 8
                        Score += 1
                        XDF.Draw(50, 10, Speed, "XDMD")
                        ' Repeats step 8 for 300 passes, then falls through to the restart.
                        If Score < 300 Then SurfaceCount -= 1 Else Score = 0
                    Case Else
                        Score = 0


                        ' Wraps the sequence back to step 0 on the next increment.
                        SurfaceCount = -1
                End Select
            End If

            XD.RenderWait()

            ' Pumps window messages on every pass so the application keeps responding during the
            ' loop.
            Application.DoEvents()
        End While

        ' Reached only after Escape ends the loop.
        XD.Dispose()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The form stays hidden, so all output goes to the device.
        Me.Visible = False

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

    End Sub
End Class
