' Stand-in for the network devices that BravaNix configures, a host this machine lacks. It plays
' the devices named on its command line, keeps their state in memory and answers the discover and
' set-properties messages that BravaNix's UDPComm sends.
'
' Usage: DeviceStandIn MAC,IP,MASK,GATEWAY,NAME,DEVICE-ID,TYPE,VERSION [...]
'   one argument a device, e.g. 00-1A-2B-3C-4D-01,192.0.2.21,255.255.255.0,192.0.2.1,Lobby,DSR-100,1,2.05

Module Program

    Const NETWORK_PORT As Integer = 10051
    Const SCAN_PORT As Integer = 67
    Const MULTICAST_ADDR As String = "239.59.1.10"
    Const MSG_ACK As Byte = &HA
    Const MSG_SET_PROPS As Byte = &HE
    Const MSG_DISCOVER As Byte = &HFE
    Const DISCOVER_SIZE As Integer = 300
    Const SET_PROPS_SIZE As Integer = 34

    Class Device
        Public MacNum As String
        Public Mac() As Byte
        Public IPAddr As IPAddress
        Public NetMask As IPAddress
        Public Gateway As IPAddress
        Public Name As String
        Public DeviceID As String
        Public DevType As Byte
        Public VersMajor As Byte
        Public VersMinor As Byte
    End Class

    Sub Main(Args() As String)
        Dim Devices As New List(Of Device)
        For Each Arg As String In Args
            Dim Fields() As String = Arg.Split(","c)
            Dim Version() As String = Fields(7).Split("."c)
            Devices.Add(New Device With {
                .MacNum = Fields(0),
                .Mac = Fields(0).Split("-"c).Select(Function(Part) Convert.ToByte(Part, 16)).ToArray(),
                .IPAddr = IPAddress.Parse(Fields(1)),
                .NetMask = IPAddress.Parse(Fields(2)),
                .Gateway = IPAddress.Parse(Fields(3)),
                .Name = Fields(4),
                .DeviceID = Fields(5),
                .DevType = Byte.Parse(Fields(6)),
                .VersMajor = Byte.Parse(Version(0)),
                .VersMinor = Byte.Parse(Version(1))})
        Next

        Using Client As New UdpClient(New IPEndPoint(IPAddress.Any, NETWORK_PORT))
            Client.JoinMulticastGroup(IPAddress.Parse(MULTICAST_ADDR))
            Console.WriteLine("Playing " & Devices.Count & " devices on UDP port " & NETWORK_PORT)
            Do
                Dim Sender As IPEndPoint = Nothing
                Dim Data() As Byte = Client.Receive(Sender)
                If Data.Length > 0 AndAlso Data(0) = MSG_DISCOVER Then
                    For Each Dev As Device In Devices
                        Client.Send(BuildReply(Dev), DISCOVER_SIZE, New IPEndPoint(Sender.Address, SCAN_PORT))
                    Next
                ElseIf Data.Length >= SET_PROPS_SIZE AndAlso Data(0) = MSG_SET_PROPS Then
                    Dim Dev As Device = Devices.Find(Function(D) D.Mac.SequenceEqual(Data.Skip(1).Take(6)))
                    If Dev IsNot Nothing Then
                        Dev.IPAddr = New IPAddress(Data.Skip(7).Take(4).ToArray())
                        Dev.Gateway = New IPAddress(Data.Skip(11).Take(4).ToArray())
                        Dev.NetMask = New IPAddress(Data.Skip(15).Take(4).ToArray())
                        Dev.Name = Text.Encoding.ASCII.GetString(Data, 19, 15).TrimEnd(" "c)
                        Client.Send({MSG_ACK}, 1, Sender)
                        Console.WriteLine(String.Format("Set {0}: IP {1}, mask {2}, gateway {3}, name '{4}'",
                                                        Dev.MacNum, Dev.IPAddr, Dev.NetMask, Dev.Gateway, Dev.Name))
                    End If
                End If
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' A discover reply from the device's current state: IP 12-15, MAC 28-33, device ID 236-256,
    ''' type 257, version major 258, minor as two digits 259-260, name 261-275, gateway 276-279
    ''' and mask 280-283. Unused bytes stay zero, which also ends the ID and the name.
    ''' </summary>
    Function BuildReply(Dev As Device) As Byte()
        Dim Reply(DISCOVER_SIZE - 1) As Byte
        Dev.IPAddr.GetAddressBytes().CopyTo(Reply, 12)
        Dev.Mac.CopyTo(Reply, 28)
        Text.Encoding.ASCII.GetBytes(Dev.DeviceID).CopyTo(Reply, 236)
        Reply(257) = Dev.DevType
        Reply(258) = Dev.VersMajor
        Reply(259) = Dev.VersMinor \ 10
        Reply(260) = Dev.VersMinor Mod 10
        Text.Encoding.ASCII.GetBytes(Dev.Name).CopyTo(Reply, 261)
        Dev.Gateway.GetAddressBytes().CopyTo(Reply, 276)
        Dev.NetMask.GetAddressBytes().CopyTo(Reply, 280)
        Return Reply
    End Function

End Module
