Option Explicit On
Option Infer Off
Option Strict On
Imports System.IO
Imports Nortavio.LogWriters

Partial Class Application
    Inherits System.Windows.Application
    Const MAX_LOG_FILE_COUNT As Integer = 10
    Const MAX_LOG_FILE_LENGTH As Long = 2000000

    ''' <summary>
    ''' Held for the life of the process as the single-instance marker.
    ''' </summary>
    Dim m_AppMutex As Threading.Mutex = Nothing
    Dim m_LogFileStream As FileStreamWithBackup = Nothing
    Dim m_LogFileListener As DatedTextTraceListener = Nothing

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup

        Dim Result As Boolean
        Dim mutexCreated As Boolean
        Dim AppPath As String = String.Empty
        Dim LogFilePath As String
        Dim ErrMsg As String = String.Empty
        Dim AppTitle As String = String.Empty

        Try

            Result = True

            ' Get application title
            AppTitle = My.Application.Info.Title

            ' Register the window message used by this application to determine if two processes are trying to
            ' run simultaneously. 
            NativeMethods.RegisterShowMeWindow("WM_NORTAVIO_IP_UTILITY_SHOWME")   ' !!!!!! DON'T CHANGE THIS STRING !!!!!!

            ' Create the application mutex to determine if the application is running more than once.
            If Result Then
                ' The name has no Global\ prefix, so only copies in the same logon session see
                ' each other.
                m_AppMutex = New Threading.Mutex(False, "BravaNixMutex", mutexCreated)
                If mutexCreated = True Then               ' If the application mutex was created OK, then this is the first instance
                    GC.KeepAlive(m_AppMutex)              ' Ensure the garbage collector does not immediately collect this variable
                Else                                      ' If the application mutex has already been created, then another instance is running
                    Result = False                        ' Show another instance of this program cannot be run
                    ' Asks the running copy to show itself. ErrMsg stays empty here, so this copy
                    ' shuts down in Finally without a message box.
                    NativeMethods.PostMessage(NativeMethods.HWND_BROADCAST, NativeMethods.WM_SHOWME, System.IntPtr.Zero, System.IntPtr.Zero)
                End If
            End If

            ' Get the application and log file paths
            If Result Then
                AppPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                AppPath = Path.Combine(AppPath, "Nortavio\BravaNix")
                If Not Directory.Exists(AppPath) Then
                    Directory.CreateDirectory(AppPath)
                End If
            End If

            ' Initialize file logging
            Try
                ' A logging failure is swallowed so the app still starts, just without a log file.
                If Result Then
                    LogFilePath = Path.Combine(AppPath, "BravaNix.log")
                    ' FileShare.Read lets the log be opened for reading while the app writes to
                    ' it.
                    m_LogFileStream = New Nortavio.LogWriters.FileStreamWithBackup(LogFilePath,
                                                                                 MAX_LOG_FILE_LENGTH, MAX_LOG_FILE_COUNT,
                                                                                 FileMode.Append, FileShare.Read)
                    m_LogFileListener = New Nortavio.LogWriters.DatedTextTraceListener(m_LogFileStream)
                    m_LogFileListener.AddBlankLines = True
                    ' Each entry is written through at once, so the log stays complete even if the
                    ' process ends abruptly.
                    Trace.AutoFlush = True
                    ' Clearing first removes the default listener, so trace output goes only to
                    ' the log file.
                    Trace.Listeners.Clear()
                    Trace.Listeners.Add(m_LogFileListener)
                End If
            Catch ex As Exception
            End Try

            ' Create and show the main window
            If Result Then
                Dim win As New MainWindow
                win.InitSizeFromRegistry()
                win.Show()
            End If

        Catch ex As Exception
            Result = False
            Trace.WriteLine(ex.ToString)
            ErrMsg = AppTitle & " could not be initialized." & vbCrLf & vbCrLf & ex.Message
        Finally
            ' Reached both for a second instance and for a startup exception. Only the exception
            ' case sets ErrMsg and shows a message.
            If Not Result Then
                ' Notify user of error
                If Not My.Application Is Nothing Then
                    If Not String.IsNullOrWhiteSpace(ErrMsg) Then
                        MsgBox(ErrMsg, MsgBoxStyle.Critical, AppTitle)
                    End If
                    ' ... and exit the application
                    My.Application.Shutdown()
                End If
            End If
        End Try
    End Sub

    Private Sub Application_Exit(ByVal sender As Object, ByVal e As System.Windows.ExitEventArgs) Handles Me.Exit

        Try
            ReleaseApplication()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Exit may call ReleaseApplication again afterwards. That is harmless because each field is
    ''' set to Nothing once disposed.
    ''' </summary>
    Private Sub Application_SessionEnding(ByVal sender As Object, ByVal e As System.Windows.SessionEndingCancelEventArgs) Handles Me.SessionEnding

        Try
            ReleaseApplication()
            Current.Shutdown()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    Private Sub ReleaseApplication()

        Try
            ' Listeners are removed before disposal so no Trace call reaches a disposed listener.
            ' The listener goes before the stream it writes to, and each step has its own Try so
            ' one failure does not block the other.
            Trace.Listeners.Clear()
            If Not m_LogFileListener Is Nothing Then
                m_LogFileListener.Dispose()
                m_LogFileListener = Nothing
            End If
        Catch ex As Exception
        End Try

        Try
            If Not m_LogFileStream Is Nothing Then
                m_LogFileStream.Dispose()
                m_LogFileStream = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
