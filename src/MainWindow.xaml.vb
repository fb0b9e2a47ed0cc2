''' <summary>
''' Lists the devices that a scan finds on the chosen network interface and updates the selected
''' one. A scan or an update runs off the UI thread, with the buttons disabled until it ends.
''' </summary>
Partial Class MainWindow

    ''' <summary>
    ''' Where the window's size and the chosen network interface are kept.
    ''' </summary>
    Const SETTINGS_KEY As String = "HKEY_CURRENT_USER\Software\Nortavio\BravaNix"

    ''' <summary>
    ''' Saved interface ID, read from the registry on load and replaced only when the network dialog
    ''' returns OK. StartWorker passes it to NetworkInfo.GetInterfaceInfo to get the address each
    ''' worker uses.
    ''' </summary>
    Dim m_InterfaceID As String = String.Empty
    ''' <summary>
    ''' One communication object serves both workers. Each DoWork initializes it and destroys it
    ''' after use, and it is disposed on close. The buttons are disabled while a worker runs, so
    ''' only one worker uses it at a time.
    ''' </summary>
    Dim m_Comm As New NetComm.UDPComm
    ''' <summary>
    ''' The listed device that is being changed. It is set on the UI thread before the update worker
    ''' starts and stays unchanged until the device confirms the update.
    ''' </summary>
    Dim m_UpdateDevice As DataItems.DeviceItem
    ''' <summary>
    ''' The new values sent to the device. The completion handler copies them into m_UpdateDevice
    ''' only when the update is confirmed.
    ''' </summary>
    Dim m_UpdateItem As DataItems.DeviceItem
    ''' <summary>
    ''' Both workers call ReportProgress to show their status, which requires WorkerReportsProgress
    ''' to be True. Without it, ReportProgress throws.
    ''' </summary>
    Dim WithEvents m_ScanWorker As New ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True}
    Dim WithEvents m_UpdateWorker As New ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True}

    ''' <summary>
    ''' Reads back the whole-number size that the Closing handler saved. A missing value leaves that
    ''' dimension unchanged, and a failed read or conversion is only traced.
    ''' </summary>
    Public Sub InitSizeFromRegistry()
        Try
            Dim Value As Object = Microsoft.Win32.Registry.GetValue(SETTINGS_KEY, "Width", Nothing)
            If Value IsNot Nothing Then Width = CDbl(Value)
            Value = Microsoft.Win32.Registry.GetValue(SETTINGS_KEY, "Height", Nothing)
            If Value IsNot Nothing Then Height = CDbl(Value)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            m_InterfaceID = CStr(Microsoft.Win32.Registry.GetValue(SETTINGS_KEY, "InterfaceID", String.Empty))
            ' An interface that is gone is dropped. A blank ID means any address.
            If Not NetworkInfo.IsValidInterface(m_InterfaceID) Then m_InterfaceID = String.Empty
            ShowInterface()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub MainWindow_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        Try
            ' The window handle exists only from SourceInitialized onward. That is when the hook
            ' can be added so WndProc sees the show-me message.
            Interop.HwndSource.FromHwnd(New Interop.WindowInteropHelper(Me).Handle).AddHook(AddressOf WndProc)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' A second start posts the show-me message: the running copy shows itself.
    ''' </summary>
    Private Function WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        ' Other messages leave handled False, so normal processing continues. The returned zero
        ' only matters for the handled message.
        If msg = NativeMethods.WM_SHOWME Then
            If WindowState = WindowState.Minimized Then WindowState = WindowState.Normal
            Activate()
            handled = True
        End If
        Return IntPtr.Zero
    End Function

    Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            ' CInt rounds the size to a whole number, so 812.6 is stored as 813.
            ' InitSizeFromRegistry reads it back with CDbl.
            Microsoft.Win32.Registry.SetValue(SETTINGS_KEY, "Width", CInt(Width))
            Microsoft.Win32.Registry.SetValue(SETTINGS_KEY, "Height", CInt(Height))
            m_Comm.Dispose()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub cmdNetwork_Click(sender As Object, e As RoutedEventArgs) Handles cmdNetwork.Click
        Try
            Dim NetWin As New NetworkWindow
            NetWin.Owner = Me
            ' The dialog starts from the current ID. Only an OK result saves the new ID and
            ' refreshes the interface text; a cancel keeps the old one.
            NetWin.CurrentID = m_InterfaceID
            If NetWin.ShowDialog() = True Then
                m_InterfaceID = NetWin.EnteredID
                Microsoft.Win32.Registry.SetValue(SETTINGS_KEY, "InterfaceID", m_InterfaceID)
                ShowInterface()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub cmdScan_Click(sender As Object, e As RoutedEventArgs) Handles cmdScan.Click
        Try
            ' StartWorker disables the buttons before it starts the worker. If looking up the
            ' address or starting the worker throws, the Catch enables them again.
            StartWorker(m_ScanWorker)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            SetBusy(False)
        End Try
    End Sub

    Private Sub ScanWorker_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles m_ScanWorker.DoWork
        ' ReportProgress on the worker thread raises ProgressChanged on the UI thread, where
        ' Worker_ProgressChanged shows the text.
        m_ScanWorker.ReportProgress(0, New StatusInfo("Scanning for devices..."))
        ' The argument is the interface address from StartWorker. The flag is True here and False
        ' for updates.
        m_Comm.Initialize(CType(e.Argument, Net.IPAddress), True)
        e.Result = m_Comm.ScanForDevices()
        m_Comm.DestroyComm()
    End Sub

    Private Sub ScanWorker_RunWorkerCompleted(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs) Handles m_ScanWorker.RunWorkerCompleted
        Try
            ' If DoWork threw, reading e.Result raises an exception. The Catch then reports a
            ' failed scan, and Finally still enables the buttons.
            Dim Results As NetComm.ScanResults = e.Result
            Dim Count As Integer = 0
            ' When Items is Nothing, the list gets Nothing as its source and is cleared, and the
            ' count stays 0.
            If Results.Items IsNot Nothing Then
                Results.Items.Sort(New DeviceItemSorter)
                Count = Results.Items.Count
            End If
            lvDevices.ItemsSource = Results.Items
            ' Either error flag turns the message red, but the devices found are still listed and
            ' counted.
            If Results.ScanErrors Or Results.InitErrors Then
                ShowStatus(New StatusInfo("The scan ran with errors. Devices found: " & Count, Colors.Red))
            Else
                ShowStatus(New StatusInfo("Devices found: " & Count))
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            ShowStatus(New StatusInfo("The scan failed.", Colors.Red))
        Finally
            SetBusy(False)
        End Try
    End Sub

    Private Sub lvDevices_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvDevices.SelectionChanged
        Try
            ' Nothing when the selection is cleared, for example after a new scan replaces the
            ' items. The text boxes then keep their last values.
            Dim Device As DataItems.DeviceItem = lvDevices.SelectedItem
            If Device IsNot Nothing Then
                txtName.Text = Device.DevName
                txtIPAddr.Text = Device.IPAddr
                txtNetMask.Text = Device.NetMask
                txtGateway.Text = Device.Gateway
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub cmdUpdate_Click(sender As Object, e As RoutedEventArgs) Handles cmdUpdate.Click
        Try
            Dim Device As DataItems.DeviceItem = lvDevices.SelectedItem
            Dim ErrMsg As String = String.Empty
            ' Checks run in order, and only the first failure is reported.
            If Device Is Nothing Then
                MsgBox("Please select the device that should be updated.", MsgBoxStyle.Exclamation, "Device Required")
            ElseIf Not Validation.ValidHostName(txtName.Text, ErrMsg) Then
                MsgBox(ErrMsg, MsgBoxStyle.Exclamation, "Invalid Name")
            ElseIf Not Validation.ValidIPString(txtIPAddr.Text) Then
                MsgBox("Please enter a valid IP address.", MsgBoxStyle.Exclamation, "Invalid IP Address")
            ElseIf Not Validation.ValidSubnetMask(txtNetMask.Text) Then
                MsgBox("Please enter a valid subnet mask.", MsgBoxStyle.Exclamation, "Invalid Subnet Mask")
            ElseIf Validation.IsDefinedAddress(txtGateway.Text) AndAlso
                   Not (Validation.ValidIPString(txtGateway.Text) AndAlso Validation.IsSameSubnet(txtIPAddr.Text, txtGateway.Text, txtNetMask.Text)) Then
                MsgBox("Please enter a valid gateway in the device's subnet.", MsgBoxStyle.Exclamation, "Invalid Gateway")
            Else
                m_UpdateDevice = Device
                ' A separate item holds the new values so the listed entry stays as it was unless
                ' the device confirms. The MAC number and type come from the selected device.
                m_UpdateItem = New DataItems.DeviceItem
                m_UpdateItem.MacNum = Device.MacNum
                m_UpdateItem.DevType = Device.DevType
                m_UpdateItem.DevName = txtName.Text
                m_UpdateItem.IPAddr = Validation.FixIP(txtIPAddr.Text)
                m_UpdateItem.NetMask = Validation.FixIP(txtNetMask.Text)
                ' The device takes 0.0.0.0 for no gateway.
                If Validation.IsDefinedAddress(txtGateway.Text) Then
                    m_UpdateItem.Gateway = Validation.FixIP(txtGateway.Text)
                Else
                    m_UpdateItem.Gateway = "0.0.0.0"
                End If
                StartWorker(m_UpdateWorker)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            SetBusy(False)
        End Try
    End Sub

    Private Sub UpdateWorker_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles m_UpdateWorker.DoWork
        m_UpdateWorker.ReportProgress(0, New StatusInfo("Updating the device..."))
        m_Comm.Initialize(CType(e.Argument, Net.IPAddress), False)
        ' The device's current address is passed alongside the new settings, since m_UpdateDevice
        ' still holds the old values at this point.
        e.Result = m_Comm.UpdateDevice(m_UpdateItem, m_UpdateDevice.IPAddr)
        m_Comm.DestroyComm()
    End Sub

    Private Sub UpdateWorker_RunWorkerCompleted(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs) Handles m_UpdateWorker.RunWorkerCompleted
        Try
            ' If DoWork threw, reading e.Result raises an exception and the Catch reports a failed
            ' update.
            If CBool(e.Result) Then
                m_UpdateDevice.DevName = m_UpdateItem.DevName
                m_UpdateDevice.IPAddr = m_UpdateItem.IPAddr
                m_UpdateDevice.NetMask = m_UpdateItem.NetMask
                m_UpdateDevice.Gateway = m_UpdateItem.Gateway
                ' Redraws the rows so the edited entry shows its new values.
                lvDevices.Items.Refresh()
                ShowStatus(New StatusInfo(m_UpdateDevice.DisplayName & " was updated."))
            Else
                ShowStatus(New StatusInfo("The device did not confirm the update.", Colors.Red))
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            ShowStatus(New StatusInfo("The update failed.", Colors.Red))
        Finally
            SetBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a scan or an update on the chosen interface's address, with the buttons disabled
    ''' until it ends.
    ''' </summary>
    Private Sub StartWorker(Worker As ComponentModel.BackgroundWorker)
        SetBusy(True)
        ' The interface address is looked up at start. DoWork casts it from e.Argument to
        ' IPAddress.
        Worker.RunWorkerAsync(NetworkInfo.GetInterfaceInfo(m_InterfaceID).IPAddr)
    End Sub

    Private Sub Worker_ProgressChanged(sender As Object, e As ComponentModel.ProgressChangedEventArgs) Handles m_ScanWorker.ProgressChanged, m_UpdateWorker.ProgressChanged
        ' UserState is the StatusInfo given to ReportProgress. The percentage is ignored.
        ShowStatus(e.UserState)
    End Sub

    Private Sub ShowInterface()
        Dim NetInt As DataItems.NetInterface = NetworkInfo.GetInterfaceInfo(m_InterfaceID)
        txtInterface.Text = String.Format("{0} {1}", NetInt.Description, NetInt.IPAddr).Trim
    End Sub

    Private Sub ShowStatus(Info As StatusInfo)
        txtStatus.Text = Info.StatusMsg
        ' A new brush is made from the color each time. The color is black unless the StatusInfo
        ' sets another.
        txtStatus.Foreground = New SolidColorBrush(Info.ForeColor)
    End Sub

    ''' <summary>
    ''' All three buttons are switched together, so no second scan, update or interface change can
    ''' start while a worker runs.
    ''' </summary>
    Private Sub SetBusy(Busy As Boolean)
        cmdNetwork.IsEnabled = Not Busy
        cmdScan.IsEnabled = Not Busy
        cmdUpdate.IsEnabled = Not Busy
    End Sub

End Class
''' <summary>
''' Defaults are an empty message and black text when the constructor does not supply them.
''' </summary>
Friend Class StatusInfo
    ''' <summary>
    ''' The initializers give the defaults. The constructors write the auto-property backing fields
    ''' _StatusMsg and _ForeColor directly.
    ''' </summary>
    Public Property StatusMsg As String = ""
    Public Property ForeColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black

    ''' <summary>
    ''' Keeps both defaults: an empty message in black.
    ''' </summary>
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
