' Stand-in for the XDMD display library's Surface, which can't be had here: an image that
' transitions draw into the device's frame.
Public Class Surface
    Friend ReadOnly Image As Bitmap

    Public Sub New(ByVal FileName As String, ByVal Device As Device)
        Image = New Bitmap(Device.LocalPath(FileName))
    End Sub

    Public Sub New(ByVal Width As Integer, ByVal Height As Integer, ByVal Device As Device)
        Image = New Bitmap(Width, Height)
    End Sub

    Public ReadOnly Property Width As Integer
        Get
            Return Image.Width
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return Image.Height
        End Get
    End Property

    Public Sub Dispose()
        Image.Dispose()
    End Sub
End Class
