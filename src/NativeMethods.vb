''' <summary>
''' The user32 calls that let a second start ask the running copy to show itself.
''' </summary>
Friend Class NativeMethods

    Public Shared ReadOnly HWND_BROADCAST As New IntPtr(&HFFFF)

    ''' <summary>
    ''' The show-me message, once RegisterShowMeWindow has registered it.
    ''' </summary>
    Public Shared Property WM_SHOWME As Integer

    Public Shared Sub RegisterShowMeWindow(MessageName As String)
        WM_SHOWME = RegisterWindowMessage(MessageName)
    End Sub

    <DllImport("user32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function RegisterWindowMessage(lpString As String) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function PostMessage(hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

End Class
