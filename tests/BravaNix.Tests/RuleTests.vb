''' <summary>
''' The checks that the main window runs on a device's new settings before it sends them.
''' </summary>
Public Class ValidationTests

    <Theory>
    <InlineData("1.0.0.1", False, True)>
    <InlineData("223.255.255.254", False, True)>
    <InlineData("010.001.002.003", False, True)>
    <InlineData("0.1.1.1", False, False)>
    <InlineData("224.1.1.1", False, False)>
    <InlineData("10.1.1.0", False, False)>
    <InlineData("10.1.1.255", False, False)>
    <InlineData("10.256.1.1", False, False)>
    <InlineData("127.0.0.1", False, False)>
    <InlineData("0.0.0.0", True, True)>
    <InlineData("255.255.255.255", True, True)>
    <InlineData("127.1.1.1", True, False)>
    <InlineData("10.1.1", False, False)>
    <InlineData(" 10.1.1.1", False, False)>
    Public Sub IPAddressRanges(Address As String, FullRange As Boolean, Expected As Boolean)
        Assert.Equal(Expected, Validation.ValidIPString(Address, FullRange))
    End Sub

    <Theory>
    <InlineData("255.255.255.0", True)>
    <InlineData("255.255.255.252", True)>
    <InlineData("128.0.0.0", True)>
    <InlineData("255.255.255.254", False)>
    <InlineData("255.255.255.255", False)>
    <InlineData("0.0.0.0", False)>
    <InlineData("255.0.255.0", False)>
    <InlineData("255.255.253.0", False)>
    <InlineData("255.255.255", False)>
    <InlineData("255.255.255.0.0", False)>
    Public Sub SubnetMasksMustBeContiguous(Mask As String, Expected As Boolean)
        Assert.Equal(Expected, Validation.ValidSubnetMask(Mask))
    End Sub

    <Theory>
    <InlineData("", True, "")>
    <InlineData("Lobby-2", True, "")>
    <InlineData("abcdefghijklmnopqrstuvwx", True, "")>
    <InlineData("abcdefghijklmnopqrstuvwxy", False, "The Host Name cannot contain more than 24 characters.")>
    <InlineData("Lobby 2", False, "The Host Name can only contain alphanumeric (a-z, A-Z, 0-9) and hyphen (-) characters.")>
    <InlineData("-Lobby", False, "The Host Name must begin with an alphanumeric character (a-z, A-Z, 0-9).")>
    <InlineData("Lobby-", False, "The Host Name must end with an alphanumeric character (a-z, A-Z, 0-9).")>
    Public Sub HostNameRulesAndMessages(HostName As String, Expected As Boolean, ExpectedMessage As String)
        ' ErrMsg starts as "not set" so the test sees ValidHostName overwrite it, with an empty
        ' string when the name passes. An empty name passes, 24 characters pass and 25 fail.
        Dim ErrMsg As String = "not set"
        Assert.Equal(Expected, Validation.ValidHostName(HostName, ErrMsg))
        Assert.Equal(ExpectedMessage, ErrMsg)
    End Sub

    <Theory>
    <InlineData("192.0.2.10", "192.0.2.1", "255.255.255.0", True)>
    <InlineData("192.0.2.10", "192.0.3.1", "255.255.255.0", False)>
    <InlineData("192.0.2.10", "192.0.3.1", "255.255.0.0", True)>
    <InlineData("192.0.2.130", "192.0.2.1", "255.255.255.128", False)>
    <InlineData("192.0.2.10", "192.0.2.1", "0.0.0.0", False)>
    <InlineData("192.0.2.10", "0.0.0.0", "255.255.255.0", True)>
    <InlineData("192.0.2", "192.0.2.1", "255.255.255.0", False)>
    <InlineData("192.0.010.5", "192.0.10.1", "255.255.255.0", True)>
    Public Sub GatewayInTheSameSubnet(IPAddr As String, Gateway As String, Mask As String, Expected As Boolean)
        Assert.Equal(Expected, Validation.IsSameSubnet(IPAddr, Gateway, Mask))
    End Sub

    <Fact>
    Public Sub FixIPDropsLeadingZerosAndLeavesOtherTextAlone()
        ' Each octet comes back as its number, so "009" becomes "9"; text that is not four octets
        ' comes back as it was.
        Assert.Equal("10.1.0.9", Validation.FixIP("010.001.000.009"))
        Assert.Equal("10.1.2", Validation.FixIP("10.1.2"))
    End Sub

End Class

Public Class DeviceRuleTests

    <Fact>
    Public Sub DeviceIDsAndTypes()
        Assert.True(DeviceInfo.ValidDeviceID("DSR-100"))
        Assert.True(DeviceInfo.ValidDeviceID("DST-200"))
        Assert.False(DeviceInfo.ValidDeviceID("XYZ-300"))
        ' "DS" is shorter than either prefix, so StartsWith matches none.
        Assert.False(DeviceInfo.ValidDeviceID("DS"))

        ' Only a device that reports no type gets the one that its ID names.
        Assert.Equal(1, DeviceInfo.TranslateDeviceType(0, "DSR-100"))
        Assert.Equal(2, DeviceInfo.TranslateDeviceType(0, "DST-200"))
        ' A nonzero type is kept even when the ID's prefix names a different one.
        Assert.Equal(7, DeviceInfo.TranslateDeviceType(7, "DST-200"))
        ' An ID with no known prefix leaves type 0, which IsValidDeviceType rejects below.
        Assert.Equal(0, DeviceInfo.TranslateDeviceType(0, "XYZ-300"))

        Assert.True(DeviceInfo.IsValidDeviceType(2))
        Assert.False(DeviceInfo.IsValidDeviceType(0))
        Assert.False(DeviceInfo.IsValidDeviceType(3))
        ' TypeName looks the code up in DeviceInfo's table, where code 1 sits beside "Receiver".
        Assert.Equal("Receiver", New DataItems.DeviceItem With {.DevType = 1}.TypeName)
    End Sub

    <Fact>
    Public Sub SortedByTypeThenNameWithNothingLast()
        Dim Items As New List(Of DataItems.DeviceItem) From {
            New DataItems.DeviceItem With {.DevType = 2, .DevName = "Alpha"},
            Nothing,
            New DataItems.DeviceItem With {.DevType = 1, .DevName = "zeta"},
            New DataItems.DeviceItem With {.DevType = 1, .DevName = "Beta"},
            New DataItems.DeviceItem With {.DevType = 1, .DevName = " ", .MacNum = "00-1A-2B-3C-4D-05"}}

        Items.Sort(New DeviceItemSorter)

        ' Items sort by type code, then by display name. The item with a blank name sorts by its
        ' MAC, which lands ahead of "Beta" here, and Nothing goes after every item.
        Assert.Equal({"Receiver 00-1A-2B-3C-4D-05", "Receiver Beta", "Receiver zeta", "Transmitter Alpha", Nothing},
                     Items.Select(Function(Item) If(Item Is Nothing, Nothing, Item.TypeName & " " & Item.DisplayName)))
    End Sub

End Class

Public Class MsgQueueTests

    Private Shared Function Message(ParamArray Packet() As Byte) As NetComm.MsgReceived
        Return New NetComm.MsgReceived With {.MsgPacket = Packet}
    End Function

    <Fact>
    Public Sub QueuesOnlyWhileBufferingAndOnlyTheRequiredType()
        Using Queue As New NetComm.MsgQueue
            ' A new queue is not buffering, so even a message of the right shape is refused.
            Assert.False(Queue.AddMsgToQueue(Message(&HA)))

            Queue.BufferData = True
            Queue.RequiredMsgType = &HA
            Assert.False(Queue.AddMsgToQueue(Message(&HE, 1)))
            ' An empty packet has no type byte and is refused.
            Assert.False(Queue.AddMsgToQueue(Message()))
            Assert.True(Queue.AddMsgToQueue(Message(&HA)))

            ' A required type of 0 lets any type in; the count of 2 is the &HA message and this
            ' one.
            Queue.RequiredMsgType = 0
            Assert.True(Queue.AddMsgToQueue(Message(&HE, 1)))
            Assert.Equal(2, Queue.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DrainsInOrderAndSignalsData()
        Using Queue As New NetComm.MsgQueue
            Queue.BufferData = True
            ' With nothing queued the wait runs to its timeout and returns False.
            Assert.False(Queue.WaitForData(50))
            Queue.AddMsgToQueue(Message(1))
            Queue.AddMsgToQueue(Message(2))
            Queue.AddMsgToQueue(Message(3))
            Assert.True(Queue.WaitForData(50))

            Assert.Equal(1, Queue.GetMsgFromQueue().MsgPacket(0))
            ' GetAllMsgsFromQueue returns what is left in order of arrival and empties the queue,
            ' so the next call gives an empty list and GetMsgFromQueue gives Nothing.
            Assert.Equal(New Byte() {2, 3}, Queue.GetAllMsgsFromQueue().Select(Function(Msg) Msg.MsgPacket(0)))
            Assert.Empty(Queue.GetAllMsgsFromQueue())
            Assert.Null(Queue.GetMsgFromQueue())
            ' Once the queue is drained the data signal is off again.
            Assert.False(Queue.WaitForData(50))

            Queue.AddMsgToQueue(Message(4))
            ' ClearQueue returns True here, with one message queued, and leaves the count at 0 and
            ' the signal off.
            Assert.True(Queue.ClearQueue())
            Assert.Equal(0, Queue.Count)
            Assert.False(Queue.WaitForData(50))

            ' Data that arrives during the wait ends it.
            Dim Later As Task = Task.Delay(100).ContinueWith(Sub(Previous) Queue.AddMsgToQueue(Message(5)))
            ' The message added after 100 ms ends the wait long before its 5000 limit.
            Assert.True(Queue.WaitForData(5000))
            Later.Wait()
        End Using
    End Sub

End Class

Public Class NetworkInfoTests

    <Fact>
    Public Sub ListsTheAdaptersButLoopbackAndMarksTheActiveOne()
        ' The test needs a loopback adapter and at least one other; the first non-loopback adapter
        ' plays the active one.
        Dim Adapters() As Net.NetworkInformation.NetworkInterface = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        Dim Loopback As String = Adapters.First(Function(A) A.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Loopback).Id
        Dim Active As String = Adapters.First(Function(A) A.Id <> Loopback).Id

        ' The ID goes in upper case, so the match against the adapter's own ID must ignore case.
        Dim Listed As List(Of DataItems.NetInterface) = NetworkInfo.GetNetInterfaces(Active.ToUpper)

        Assert.DoesNotContain(Listed, Function(Item) Item.ID = Loopback)
        Assert.Equal({Active}, Listed.Where(Function(Item) Item.IsActive).Select(Function(Item) Item.ID))
        ' An empty ID marks no adapter active.
        Assert.DoesNotContain(NetworkInfo.GetNetInterfaces(""), Function(Item) Item.IsActive)
        Assert.True(NetworkInfo.IsValidInterface(Active.ToUpper))
        ' The loopback adapter exists but is not a valid choice.
        Assert.False(NetworkInfo.IsValidInterface(Loopback))
        Assert.False(NetworkInfo.IsValidInterface("no-such-interface"))
        Assert.False(NetworkInfo.IsValidInterface(""))
    End Sub

    <Fact>
    Public Sub BlankIDMeansAnyAddressAndAnUnknownIDHasNone()
        ' A blank ID stands for every interface, given as IPAddress.Any.
        Assert.Equal(Net.IPAddress.Any, NetworkInfo.GetInterfaceInfo("").IPAddr)

        ' An unknown ID comes back with the values SetItemDefaults gives: the ID kept, no address
        ' and status Down.
        Dim Unknown As DataItems.NetInterface = NetworkInfo.GetInterfaceInfo("no-such-interface")
        Assert.Equal("no-such-interface", Unknown.ID)
        Assert.Null(Unknown.IPAddr)
        Assert.Equal(Net.NetworkInformation.OperationalStatus.Down, Unknown.Status)
    End Sub

End Class
