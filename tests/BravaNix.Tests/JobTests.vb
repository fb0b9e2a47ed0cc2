' Scan and update share the stand-in's devices and its ports, and the log test hooks Trace for
' the whole process: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Scan and update through the program's own classes, in the order the main window calls them,
''' against the device stand-in that tests/run.sh starts in its own network namespace.
''' </summary>
Public Class DeviceJobTests

    ''' <summary>
    ''' The address of the interface that tests/run.sh names, never one of this machine's own.
    ''' </summary>
    Private Shared Function TestInterfaceAddress() As Net.IPAddress
        Dim InterfaceID As String = Environment.GetEnvironmentVariable("BRAVANIX_TEST_INTERFACE")
        Assert.False(String.IsNullOrEmpty(InterfaceID),
                     "BRAVANIX_TEST_INTERFACE is not set: run tests/run.sh, which scans only inside its own network namespaces.")
        Dim Address As Net.IPAddress = NetworkInfo.GetInterfaceInfo(InterfaceID).IPAddr
        Assert.NotNull(Address)
        Return Address
    End Function

    Private Shared Function Scan(Address As Net.IPAddress) As NetComm.ScanResults
        Using Comm As New NetComm.UDPComm
            Assert.True(Comm.Initialize(Address, True))
            Dim Results As NetComm.ScanResults = Comm.ScanForDevices()
            Comm.DestroyComm()
            Results.Items.Sort(New DeviceItemSorter)
            Return Results
        End Using
    End Function

    Private Shared Function Update(Address As Net.IPAddress, Item As DataItems.DeviceItem, CurrentIP As String) As Boolean
        Using Comm As New NetComm.UDPComm
            Assert.True(Comm.Initialize(Address, False))
            Dim Result As Boolean = Comm.UpdateDevice(Item, CurrentIP)
            Comm.DestroyComm()
            Return Result
        End Using
    End Function

    Private Shared Function Describe(Item As DataItems.DeviceItem) As String
        Return String.Join("|", Item.TypeName, Item.DisplayName, Item.IPAddr, Item.NetMask, Item.Gateway,
                           Item.MacNum, Item.VersMajor & "." & Item.VersMinor)
    End Function

    <Fact>
    Public Sub ScanListsEachKnownDeviceOnceSorted()
        Dim Results As NetComm.ScanResults = Scan(TestInterfaceAddress())

        Assert.False(Results.ScanErrors)
        ' The DST device reports type 0; the XYZ device's ID names no type and is left out.
        Assert.Equal({"Receiver|Lobby|192.0.2.21|255.255.255.0|192.0.2.1|00-1A-2B-3C-4D-01|2.5",
                      "Transmitter|Stage|192.0.2.22|255.255.255.0|192.0.2.1|00-1A-2B-3C-4D-02|1.12"},
                     Results.Items.Select(AddressOf Describe))
    End Sub

    <Fact>
    Public Sub UpdateSetsTheDeviceAndANewScanShowsIt()
        Dim Address As Net.IPAddress = TestInterfaceAddress()
        Dim Device As DataItems.DeviceItem = Scan(Address).Items.Single(Function(Item) Item.DevName = "Stage")
        Dim Changed As New DataItems.DeviceItem With {.MacNum = Device.MacNum, .DevType = Device.DevType,
            .IPAddr = "192.0.2.42", .NetMask = "255.255.0.0", .Gateway = "192.0.2.254", .DevName = "Backstage"}
        Try
            Assert.True(Update(Address, Changed, Device.IPAddr))

            Assert.Equal("Transmitter|Backstage|192.0.2.42|255.255.0.0|192.0.2.254|00-1A-2B-3C-4D-02|1.12",
                         Describe(Scan(Address).Items.Single(Function(Item) Item.MacNum = Device.MacNum)))
        Finally
            ' Back as the data file has it, for the scan test.
            Update(Address, Device, Changed.IPAddr)
        End Try
    End Sub

    <Fact>
    Public Sub UpdateOfAnUnknownOrMalformedMacFails()
        Dim Address As Net.IPAddress = TestInterfaceAddress()
        Dim Item As New DataItems.DeviceItem With {.MacNum = "00-1A-2B-3C-4D-99",
            .IPAddr = "192.0.2.50", .NetMask = "255.255.255.0", .Gateway = "192.0.2.1", .DevName = "Nobody"}

        Assert.False(Update(Address, Item, Item.IPAddr))

        Item.MacNum = "00-1A-2B-3C-4D"
        Assert.False(Update(Address, Item, Item.IPAddr))
    End Sub

End Class

Public Class LogJobTests

    ''' <summary>
    ''' The log as Application_Startup opens it, with a small maximum length: ArpControl's failing
    ''' Iphlpapi call on this machine traces each time.
    ''' </summary>
    <Fact>
    Public Sub TraceLinesGoToTheDatedLogWithNumberedBackups()
        Dim Folder As String = Directory.CreateTempSubdirectory().FullName
        Dim LogPath As String = Path.Combine(Folder, "BravaNix.log")
        Using LogStream As New Nortavio.LogWriters.FileStreamWithBackup(LogPath, 600, 2, FileMode.Append, FileShare.Read),
              Listener As New Nortavio.LogWriters.DatedTextTraceListener(LogStream)
            Listener.AddBlankLines = True
            Trace.AutoFlush = True
            Trace.Listeners.Add(Listener)
            Try
                For Count As Integer = 1 To 4
                    NetComm.ArpControl.ClearARPTable()
                Next
            Finally
                Trace.Listeners.Remove(Listener)
            End Try
        End Using

        Dim LogText As String = File.ReadAllText(LogPath)
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}  .*Iphlpapi", LogText)
        Assert.EndsWith(Environment.NewLine & Environment.NewLine, LogText)
        Assert.True(File.Exists(Path.Combine(Folder, "BravaNix.1.log")))
        Assert.True(File.Exists(Path.Combine(Folder, "BravaNix.2.log")))
        Assert.False(File.Exists(Path.Combine(Folder, "BravaNix.3.log")))
        Directory.Delete(Folder, True)
    End Sub

End Class
