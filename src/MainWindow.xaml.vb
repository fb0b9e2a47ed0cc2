''' <summary>
''' Defaults are an empty message and black text when the constructor does not supply them.
''' </summary>
Friend Class StatusInfo
    Public Property StatusMsg As String = ""
    Public Property ForeColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black

    Public Sub New()

    End Sub

    Public Sub New(ByVal msgStr As String)
        _StatusMsg = msgStr
    End Sub

    Public Sub New(ByVal msgStr As String, ColorVal As System.Windows.Media.Color)
        _StatusMsg = msgStr
        _ForeColor = ColorVal
    End Sub
End Class
