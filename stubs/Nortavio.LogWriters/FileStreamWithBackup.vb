' Stand-in for Nortavio.LogWriters.FileStreamWithBackup from the maker's logging library, which
' can't be had. It does the work that BravaNix asks of it and no more.

''' <summary>
''' A write-only file stream that moves the file to a numbered backup beside it (name.1.ext,
''' name.2.ext, ...) when a write would take it past the maximum length, keeping at most the given
''' number of backups, and then goes on in a new file. What is written between two flushes (one
''' trace entry, with Trace.AutoFlush) goes to the file as one write, so no entry is split.
''' </summary>
Public Class FileStreamWithBackup
    Inherits Stream

    Private ReadOnly m_Path As String
    Private ReadOnly m_MaxLength As Long
    Private ReadOnly m_MaxCount As Integer
    Private ReadOnly m_Mode As FileMode
    Private ReadOnly m_Share As FileShare
    Private m_File As FileStream
    Private ReadOnly m_Pending As New MemoryStream

    Public Sub New(FilePath As String, MaxLength As Long, MaxCount As Integer, Mode As FileMode, Share As FileShare)
        m_Path = FilePath
        m_MaxLength = MaxLength
        m_MaxCount = MaxCount
        m_Mode = Mode
        m_Share = Share
        m_File = New FileStream(m_Path, m_Mode, FileAccess.Write, m_Share)
    End Sub

    Public Overrides Sub Write(Buffer() As Byte, Offset As Integer, Count As Integer)
        m_Pending.Write(Buffer, Offset, Count)
    End Sub

    Public Overrides Sub Flush()
        If m_Pending.Length = 0 Then Return
        If m_File.Length > 0 AndAlso m_File.Length + m_Pending.Length > m_MaxLength Then
            MoveToBackup()
        End If
        m_Pending.WriteTo(m_File)
        m_Pending.SetLength(0)
        m_File.Flush()
    End Sub

    ''' <summary>
    ''' Shifts each backup up by one, dropping the oldest, moves the file to backup 1 and opens a
    ''' new file.
    ''' </summary>
    Private Sub MoveToBackup()
        m_File.Dispose()
        If m_MaxCount > 0 Then
            File.Delete(BackupPath(m_MaxCount))
            For Number As Integer = m_MaxCount - 1 To 1 Step -1
                If File.Exists(BackupPath(Number)) Then File.Move(BackupPath(Number), BackupPath(Number + 1))
            Next
            File.Move(m_Path, BackupPath(1))
        Else
            File.Delete(m_Path)
        End If
        m_File = New FileStream(m_Path, m_Mode, FileAccess.Write, m_Share)
    End Sub

    Private Function BackupPath(Number As Integer) As String
        Return Path.Combine(Path.GetDirectoryName(Path.GetFullPath(m_Path)),
                            Path.GetFileNameWithoutExtension(m_Path) & "." & Number & Path.GetExtension(m_Path))
    End Function

    Protected Overrides Sub Dispose(Disposing As Boolean)
        If Disposing Then
            Flush()
            m_File.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean = False
    Public Overrides ReadOnly Property CanSeek As Boolean = False

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return m_File.CanWrite
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Return m_File.Length + m_Pending.Length
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return Length
        End Get
        Set(value As Long)
            Throw New NotSupportedException()
        End Set
    End Property

    Public Overrides Function Read(Buffer() As Byte, Offset As Integer, Count As Integer) As Integer
        Throw New NotSupportedException()
    End Function

    Public Overrides Function Seek(Offset As Long, Origin As SeekOrigin) As Long
        Throw New NotSupportedException()
    End Function

    Public Overrides Sub SetLength(Value As Long)
        Throw New NotSupportedException()
    End Sub

End Class
