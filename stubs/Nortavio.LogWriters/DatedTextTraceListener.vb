' Stand-in for Nortavio.LogWriters.DatedTextTraceListener from the maker's logging library, which
' can't be had. It does the work that BravaNix asks of it and no more.

''' <summary>
''' A text trace listener that puts the date and time before each entry and, when AddBlankLines
''' is True, a blank line after it.
''' </summary>
Public Class DatedTextTraceListener
    Inherits TextWriterTraceListener

    Public Property AddBlankLines As Boolean = False

    Public Sub New(LogStream As Stream)
        MyBase.New(LogStream)
    End Sub

    Public Overrides Sub WriteLine(Message As String)
        MyBase.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  " & Message)
        If AddBlankLines Then MyBase.WriteLine(String.Empty)
    End Sub

End Class
