' Stand-in for the XDMD display library's Font, which can't be had here. It reads a GIF glyph
' strip: one row of the 95 printable ASCII characters, space to "~", each cell the image's
' width / 95 wide and its full height; a pixel that isn't black is lit.
Public Class Font
    Private ReadOnly Owner As Device
    Private ReadOnly CellWidth As Integer
    Private ReadOnly Lit(,) As Boolean

    Public Sub New(ByVal FileName As String, ByVal Device As Device)
        Owner = Device
        Using Strip As New Bitmap(Device.LocalPath(FileName))
            CellWidth = Strip.Width \ 95
            ReDim Lit(Strip.Width - 1, Strip.Height - 1)
            For X As Integer = 0 To Strip.Width - 1
                For Y As Integer = 0 To Strip.Height - 1
                    Lit(X, Y) = (Strip.GetPixel(X, Y).ToArgb() And &HFFFFFF) <> 0
                Next
            Next
        End Using
    End Sub

    ' Brightness runs from 0 (dark) to 15 (full).
    Public Sub Draw(ByVal X As Integer, ByVal Y As Integer, ByVal Brightness As Integer, ByVal Text As String)
        Console.WriteLine("Draw ""{0}"" at {1},{2} brightness {3}", Text, X, Y, Brightness)
        Paint(X, Y, Brightness, Text)
    End Sub

    Friend Sub Paint(ByVal X As Integer, ByVal Y As Integer, ByVal Brightness As Integer, ByVal Text As String)
        Dim Dot As Color = Color.FromArgb(Device.DotColour.R * Brightness \ 15, Device.DotColour.G * Brightness \ 15, Device.DotColour.B * Brightness \ 15)
        For Index As Integer = 0 To Text.Length - 1
            Dim Cell As Integer = AscW(Text(Index)) - 32
            If Cell < 0 OrElse Cell >= 95 Then Continue For
            For CellX As Integer = 0 To CellWidth - 1
                For CellY As Integer = 0 To Lit.GetLength(1) - 1
                    Dim DotX As Integer = X + Index * CellWidth + CellX, DotY As Integer = Y + CellY
                    If Lit(Cell * CellWidth + CellX, CellY) AndAlso DotX >= 0 AndAlso DotX < 128 AndAlso DotY >= 0 AndAlso DotY < 32 Then Owner.Frame.SetPixel(DotX, DotY, Dot)
                Next
            Next
        Next
    End Sub
End Class
