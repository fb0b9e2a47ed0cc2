' Discovers and reconfigures networked devices over UDP, sending through one NetClient and
' collecting replies in a shared MsgQueue. Initialize must run first: it builds the queue and a
' main client on NETWORK_PORT, and in scan mode also a second client on SCAN_PORT, which then
' feeds the queue in place of the main one. ScanForDevices sends a one-byte discover request by
' broadcast and multicast, buffers the replies, then parses them into DeviceItem records.
' UpdateDevice builds a fixed 34-byte properties packet and hands it to SendMessageToDevice, which
' tries each endpoint until an ACK arrives. DestroyComm tears everything down and clears
' m_Initialized, so the next Initialize rebuilds it.
Namespace NetComm
    Friend Class UDPComm
        Implements IDisposable

#Region " Constants "

        ''' <summary>
        ''' The scan loop runs Math.Max of these two counts; with both at 3, each of three rounds
        ''' sends one broadcast and one multicast discover, six sends in all.
        ''' </summary>
        Private Const BROAD_SCAN_COUNT As Integer = 3
        Private Const MULTI_SCAN_COUNT As Integer = 3
        ''' <summary>
        ''' Both are handed to WaitForIdleMsg after every successful discover send; how they limit
        ''' the wait is decided inside MsgQueue.
        ''' </summary>
        Private Const IDLE_TIMEOUT As Integer = 500
        Private Const ABS_TIMEOUT As Integer = 1000
        ''' <summary>
        ''' Default wait for an ACK per endpoint in SendMessageToDevice, also used there when a
        ''' caller passes a timeout of zero or less.
        ''' </summary>
        Private Const ACK_TIMEOUT As Integer = 1000
        ''' <summary>
        ''' A received packet counts as an acknowledgement only when its byte 0 equals this value.
        ''' </summary>
        Private Const MSG_ACK As Byte = &HA
        Private Const MSG_SET_IP As Byte = &HC
        Private Const MSG_SET_NAME As Byte = &HD
        Private Const MSG_SET_PROPS As Byte = &HE
        Private Const MSG_DISCOVER As Byte = &HFE
        ''' <summary>
        ''' Port of the scan-only client, opened only when Initialize runs with ForScan True; the
        ''' main client always uses NETWORK_PORT.
        ''' </summary>
        Private Const SCAN_PORT As Integer = 67
        Private Const NETWORK_PORT As Integer = 10051
        ''' <summary>
        ''' Set as MultiAddress on both clients; the main client's BuildMulticastEndpoint supplies
        ''' the multicast destination for scans and updates.
        ''' </summary>
        Private Const MULTICAST_ADDR As String = "239.59.1.10"
        ''' <summary>
        ''' Minimum length of a discover reply; ProcessScanPackets reads fixed offsets up to 283, so
        ''' shorter packets are skipped rather than indexed.
        ''' </summary>
        Private Const DISCOVER_SIZE As Integer = 300
        ''' <summary>
        ''' A MAC string must split on hyphens into exactly this many two-character parts, or
        ''' UpdateDevice sends nothing.
        ''' </summary>
        Private Const NUM_MAC_SEGMENTS As Integer = 6

#End Region

#Region " Variables "

        ''' <summary>
        ''' Guards Dispose so it calls DestroyComm only once; DestroyComm itself can still be called
        ''' directly any number of times.
        ''' </summary>
        Private m_Disposed As Boolean = False
        ''' <summary>
        ''' Set only when Initialize finishes without failure and cleared by DestroyComm;
        ''' ScanForDevices and UpdateDevice check it before touching the clients or queue.
        ''' </summary>
        Private m_Initialized As Boolean = False
        ''' <summary>
        ''' Shared by whichever client receives and by the send routines; BufferData is switched on
        ''' only while a scan or an ACK wait is in progress.
        ''' </summary>
        Private m_MsgQueue As MsgQueue
        ''' <summary>
        ''' Sends every outgoing packet and builds the broadcast, multicast and unicast endpoints;
        ''' it is given the queue only when Initialize ran with ForScan False.
        ''' </summary>
        Private m_MainClient As NetClient
        ''' <summary>
        ''' Exists only after Initialize with ForScan True, and in that case is the client wired to
        ''' m_MsgQueue.
        ''' </summary>
        Private m_ScanClient As NetClient

#End Region

#Region " Properties "

        ''' <summary>
        ''' True when a client started but reported its own InitErrors, or when Initialize failed
        ''' outright; reset at the start of each real Initialize attempt.
        ''' </summary>
        Public ReadOnly Property InitErrors As Boolean = False

#End Region

        ''' <summary>
        ''' Teardown errors are only traced, so Dispose does not throw.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If (Not m_Disposed) Then
                    ' Marked before teardown so a second Dispose skips DestroyComm even if the
                    ' first call threw part way.
                    m_Disposed = True

                    ' Delete any existing component.
                    DestroyComm()
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        ''' <summary>
        ''' Each member is checked for Nothing and reset to Nothing after disposal, so repeated
        ''' calls do no harm; Initialize also calls this whenever setup fails.
        ''' </summary>
        Public Sub DestroyComm()
            Try
                If m_MsgQueue IsNot Nothing Then
                    ' Buffering is turned off first so the queue stops collecting while the
                    ' sockets that feed it are shut down.
                    m_MsgQueue.BufferData = False
                End If

                ' Stop any sockets
                If m_ScanClient IsNot Nothing Then
                    ' Both sockets are disposed before the queue they write into, so no client is
                    ' left holding a disposed queue.
                    m_ScanClient.Dispose()
                    m_ScanClient = Nothing
                End If
                If m_MainClient IsNot Nothing Then
                    m_MainClient.Dispose()
                    m_MainClient = Nothing
                End If

                ' Delete the message queue
                If m_MsgQueue IsNot Nothing Then
                    m_MsgQueue.Dispose()
                    m_MsgQueue = Nothing
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                ' In Finally so even a failing teardown leaves the object uninitialized and lets
                ' the next Initialize rebuild every part.
                m_Initialized = False
            End Try
        End Sub
        ''' <summary>
        ''' Normal-mode overload: ForScan False, so replies arrive through the main client and no
        ''' scan client is created.
        ''' </summary>
        Public Function Initialize(LocalIP As Net.IPAddress) As Boolean
            Dim Result As Boolean

            Try
                Result = Initialize(LocalIP, False)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            ' Stays False if the inner call throws.
            Return Result
        End Function
        ''' <summary>
        ''' Returns True at once when already initialized, without looking at ForScan, so switching
        ''' between scan and normal mode needs DestroyComm first. Result starts True and each setup
        ''' step below runs only while it is still True.
        ''' </summary>
        Public Function Initialize(LocalIP As Net.IPAddress, ForScan As Boolean) As Boolean
            Dim LocalClientIP As Net.IPAddress
            Dim Result As Boolean = True

            If Not m_Initialized Then
                Try
                    _InitErrors = False
                    ' Nothing falls back to IPAddress.Any as the local address for both clients.
                    If LocalIP Is Nothing Then
                        LocalClientIP = Net.IPAddress.Any
                    Else
                        LocalClientIP = LocalIP
                    End If

                    ' Create the message Queue if needed
                    If (m_MsgQueue Is Nothing) Then
                        ' Created only when missing; after DestroyComm it is Nothing, so each
                        ' fresh setup gets a new queue.
                        m_MsgQueue = New MsgQueue
                    End If

                    ' Create the main client socket if possible
                    If ((m_MainClient Is Nothing And Result)) Then
                        ' Open the socket to receive data from this device
                        m_MainClient = New NetClient
                        m_MainClient.LocalIP = LocalClientIP
                        m_MainClient.MultiAddress = MULTICAST_ADDR
                        m_MainClient.NetworkPort = NETWORK_PORT
                        ' In scan mode the main client only sends and the scan client receives, so
                        ' in either mode exactly one client delivers into the queue.
                        If Not ForScan Then
                            m_MainClient.MessageQueue = m_MsgQueue
                        End If

                        ' Start the client
                        If Not m_MainClient.StartClient() Then
                            ' A client that fails to start aborts setup; the Finally block then
                            ' tears down whatever was created.
                            Result = False
                        ElseIf m_MainClient.InitErrors Then
                            ' A client that starts but reports InitErrors still counts as success;
                            ' only the warning flag is raised.
                            _InitErrors = True
                        End If
                    End If

                    ' Create the scan client socket if needed and possible
                    If ((ForScan) AndAlso (m_ScanClient Is Nothing And Result)) Then
                        ' Open the socket to receive data from this device
                        m_ScanClient = New NetClient
                        m_ScanClient.LocalIP = LocalClientIP
                        m_ScanClient.MultiAddress = MULTICAST_ADDR
                        m_ScanClient.NetworkPort = SCAN_PORT
                        ' The scan client is always wired to the shared queue, making it the
                        ' receiver for discover replies.
                        m_ScanClient.MessageQueue = m_MsgQueue

                        ' Start the client
                        If Not m_ScanClient.StartClient() Then
                            Result = False
                        ElseIf m_ScanClient.InitErrors Then
                            _InitErrors = True
                        End If
                    End If

                Catch ex As Exception
                    Result = False
                    Trace.WriteLine(ex.ToString)
                Finally
                    ' Success marks the object initialized; any failure, including an exception,
                    ' destroys the partial setup and raises InitErrors, so the caller sees False
                    ' and nothing from the attempt remains.
                    If Result Then
                        m_Initialized = True
                    Else
                        DestroyComm()
                        _InitErrors = True
                    End If
                End Try
            End If

            Return Result
        End Function
        ''' <summary>
        ''' Always returns a ScanResults object; Items is filled whenever the object was
        ''' initialized, even if some sends failed.
        ''' </summary>
        Public Function ScanForDevices() As ScanResults
            Dim I As Integer
            Dim Result As Boolean
            Dim Packet(0) As Byte
            Dim BroadAddress As Net.IPEndPoint
            Dim MulticastAddress As Net.IPEndPoint
            Dim ScanResult As New ScanResults

            Try
                Result = True

                ' Check if initialized
                If Not m_Initialized Then
                    ' Not initialized: both flags are set and Items stays Nothing.
                    ScanResult.ScanErrors = True
                    ScanResult.InitErrors = True
                Else
                    ' Copies the initialization warning so callers see it alongside the scan
                    ' outcome.
                    ScanResult.InitErrors = Me.InitErrors

                    ' Clear the ARP table
                    ArpControl.ClearARPTable()

                    ' Build addresses to use
                    BroadAddress = m_MainClient.BuildBroadcastEndpoint()
                    ' Either endpoint may be Nothing; each send to a missing endpoint marks the
                    ' scan as failed, but the other kind of send still runs every round.
                    MulticastAddress = m_MainClient.BuildMulticastEndpoint()

                    ' Build the message
                    Packet(0) = MSG_DISCOVER
                    ' Buffering starts before the first send so replies arriving during the waits
                    ' are kept for ProcessScanPackets.
                    m_MsgQueue.BufferData = True

                    ' With both counts at 3 the loop runs three rounds, each a broadcast then a
                    ' multicast; if one count were smaller, that kind of send would stop after its
                    ' count while the other continued.
                    For I = 1 To Math.Max(BROAD_SCAN_COUNT, MULTI_SCAN_COUNT)
                        ' Send the scan via broadcast
                        If I <= BROAD_SCAN_COUNT Then
                            If BroadAddress Is Nothing Then
                                Result = False
                            ElseIf Not m_MainClient.SendPacket(Packet, BroadAddress) Then
                                Result = False
                            Else
                                ' Waits after each successful send so replies can collect before
                                ' the next send.
                                m_MsgQueue.WaitForIdleMsg(IDLE_TIMEOUT, ABS_TIMEOUT)
                            End If
                        End If

                        ' Send the scan via multicast
                        If I <= MULTI_SCAN_COUNT Then
                            If MulticastAddress Is Nothing Then
                                Result = False
                            ElseIf Not m_MainClient.SendPacket(Packet, MulticastAddress) Then
                                Result = False
                            Else
                                m_MsgQueue.WaitForIdleMsg(IDLE_TIMEOUT, ABS_TIMEOUT)
                            End If
                        End If
                    Next

                    ' Remove any other packets to process them
                    m_MsgQueue.BufferData = False
                    ' Buffering ends before the collected replies are drained and parsed;
                    ' duplicate replies from the repeated sends are merged there by MAC.
                    ScanResult.Items = ProcessScanPackets()
                End If
            Catch ex As Exception
                Result = False
                Trace.WriteLine(ex.ToString)
            Finally
                ' Any failed send or exception sets ScanErrors, but devices already parsed are
                ' still returned in Items.
                If Not Result Then
                    ScanResult.ScanErrors = True
                End If
            End Try

            Return ScanResult
        End Function
        ''' <summary>
        ''' Sends one MSG_SET_PROPS packet and returns True only when an ACK comes back. MAC, IP,
        ''' gateway and mask must all parse, while the name is optional; if any required field
        ''' fails, or the object is not initialized, nothing is sent and the result is False.
        ''' </summary>
        Public Function UpdateDevice(DevItem As DataItems.DeviceItem, CurrentIP As String) As Boolean
            Dim I As Integer
            Dim TempHex As String
            Dim Text As String
            Dim Index As Integer
            Dim Length As Integer
            Dim Result As Boolean
            Dim SettingMAC As Boolean
            Dim SettingIP As Boolean
            Dim SettingGate As Boolean
            Dim SettingMask As Boolean
            Dim AddrBytes As Byte()
            Dim TempAddress As Net.IPAddress
            ' Indices 0 to 33: byte 0 type, 1-6 MAC, 7-10 IP, 11-14 gateway, 15-18 mask, 19-33
            ' name.
            Dim Packet(33) As Byte
            Dim Endpoint As Net.IPEndPoint
            Dim Endpoints As List(Of Net.IPEndPoint)

            Try
                If m_Initialized Then
                    ' Build the message
                    Packet(0) = MSG_SET_PROPS

                    ' Get the max index
                    Index = Packet.GetUpperBound(0)

                    ' Add the MAC ID
                    Dim MacParts() As String = Split(DevItem.MacNum, "-")
                    If MacParts IsNot Nothing Then
                        If MacParts.Length = NUM_MAC_SEGMENTS Then
                            For I = 1 To NUM_MAC_SEGMENTS
                                TempHex = MacParts(I - 1)
                                If (TempHex.Length <> 2) Then
                                    Exit For
                                Else
                                    Packet(I) = CByte(Val("&H" & TempHex))
                                End If

                                If I = NUM_MAC_SEGMENTS Then
                                    SettingMAC = True
                                End If
                            Next
                        End If
                    End If

                    ' Add the IP address
                    If (Validation.ValidIPSyntax(DevItem.IPAddr)) Then
                        ' The syntax check and TryParse must both succeed before any bytes are
                        ' copied.
                        TempAddress = Nothing
                        If Net.IPAddress.TryParse(DevItem.IPAddr, TempAddress) Then
                            AddrBytes = TempAddress.GetAddressBytes
                            ' An upper bound of 3 means four bytes, so only IPv4 is accepted; an
                            ' IPv6 address parses but is rejected here.
                            If AddrBytes.GetUpperBound(0) = 3 Then
                                SettingIP = True
                                Array.Copy(AddrBytes, 0, Packet, 7, 4)
                            End If
                        End If
                    End If

                    ' Add the gateway Address
                    If (Validation.ValidIPSyntax(DevItem.Gateway)) Then
                        TempAddress = Nothing
                        If Net.IPAddress.TryParse(DevItem.Gateway, TempAddress) Then
                            AddrBytes = TempAddress.GetAddressBytes
                            If AddrBytes.GetUpperBound(0) = 3 Then
                                SettingGate = True
                                ' Gateway goes to offsets 11-14 under the same four-byte rule.
                                Array.Copy(AddrBytes, 0, Packet, 11, 4)
                            End If
                        End If
                    End If

                    ' Add the subnet mask
                    If (Validation.ValidIPSyntax(DevItem.NetMask)) Then
                        TempAddress = Nothing
                        If Net.IPAddress.TryParse(DevItem.NetMask, TempAddress) Then
                            AddrBytes = TempAddress.GetAddressBytes
                            If AddrBytes.GetUpperBound(0) = 3 Then
                                SettingMask = True
                                ' Mask goes to offsets 15-18 under the same four-byte rule.
                                Array.Copy(AddrBytes, 0, Packet, 15, 4)
                            End If
                        End If
                    End If

                    ' Clear the name characters
                    For I = 19 To 33
                        ' Pre-fills all 15 name bytes with spaces, so a short or blank name is
                        ' space padded rather than left as zeros.
                        Packet(I) = 32
                    Next

                    ' Add the new name
                    If Not String.IsNullOrWhiteSpace(DevItem.DevName) Then
                        Text = DevItem.DevName
                        Length = Text.Length
                        If Length > 0 Then
                            For I = 1 To Length
                                ' No need to copy if it will not fit
                                If I + 18 > Index Then
                                    Exit For
                                End If

                                ' Each character is stored as one byte from AscW; a character
                                ' above 255 makes CByte throw, and the outer Catch then returns
                                ' False without sending.
                                Packet(I + 18) = CByte(AscW(Mid(Text, I, 1)))
                            Next
                        End If
                    End If

                    ' Send the command if all changes can be made
                    If (SettingMAC) And (SettingIP) And (SettingMask) And (SettingGate) Then
                        ' Build up the possible endpoints
                        Endpoints = New List(Of Net.IPEndPoint)

                        ' First, try for via multicast address
                        Endpoint = m_MainClient.BuildMulticastEndpoint()
                        ' Endpoints are tried in this order, multicast, broadcast, then the
                        ' device's current unicast address, and sending stops at the first one
                        ' that is acknowledged.
                        If Endpoint IsNot Nothing Then
                            Endpoints.Add(Endpoint)
                        End If

                        ' Second, add the broadcast address
                        Endpoint = m_MainClient.BuildBroadcastEndpoint()
                        If Endpoint IsNot Nothing Then
                            Endpoints.Add(Endpoint)
                        End If

                        ' Add the current IP to the endpoints
                        Endpoint = m_MainClient.BuildIPEndpoint(CurrentIP)
                        If Endpoint IsNot Nothing Then
                            Endpoints.Add(Endpoint)
                        End If

                        ' Send the message and wait for an ACK
                        If (SendMessageToDevice(Packet, Endpoints, True, ACK_TIMEOUT)) Then
                            ' When the address changed, the ARP table is cleared, as
                            ' ScanForDevices also does before each scan.
                            Result = True
                            If DevItem.IPAddr <> CurrentIP Then
                                ArpControl.ClearARPTable()
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return Result
        End Function
        ''' <summary>
        ''' Turns buffered replies into DeviceItem records, keeping only the first accepted reply
        ''' per MAC, since the repeated discover sends can bring several replies from one device.
        ''' Returns an empty list rather than Nothing when nothing qualifies.
        ''' </summary>
        Private Function ProcessScanPackets() As List(Of DataItems.DeviceItem)
            Dim I As Integer
            Dim NextHex As String
            Dim MacAddress As String
            Dim MsgBytes As Byte()
            Dim DevType As Integer
            Dim DevItem As DataItems.DeviceItem
            Dim DeviceList As New List(Of DataItems.DeviceItem)
            Dim ScannedDevices As HashSet(Of String)
            Dim DeviceMsg As MsgReceived
            Dim ValidMessages As List(Of MsgReceived)
            Dim ScanSB As Text.StringBuilder

            Try
                ScanSB = New Text.StringBuilder(50)

                ' Create the hash set for the DSRs found
                ScannedDevices = New HashSet(Of String)

                ' Get the bytes from the message to see if they are 
                ValidMessages = m_MsgQueue.GetAllMsgsFromQueue()
                If ValidMessages IsNot Nothing Then
                    For Each DeviceMsg In ValidMessages
                        ' Each message has its own Try, so one malformed reply is traced and
                        ' skipped without losing the rest.
                        Try
                            ' Pare down the message feom the queue if it is a complete packet
                            MsgBytes = DeviceMsg.MsgPacket
                            ' Replies shorter than DISCOVER_SIZE are skipped, so every fixed
                            ' offset read below, up to 283, is within bounds.
                            If ((MsgBytes IsNot Nothing) AndAlso (MsgBytes.Length >= DISCOVER_SIZE)) Then
                                ' Get the MAC address
                                ScanSB.Clear()
                                ' Bytes 28-33 form the MAC as six hyphen-joined hex pairs; X2
                                ' keeps leading zeros, so byte value 10 gives "0A".
                                For I = 28 To 33
                                    NextHex = MsgBytes(I).ToString("X2")
                                    ScanSB.Append(NextHex)

                                    ' Add a hyphen if needed
                                    If (I <> 33) Then
                                        ScanSB.Append("-")
                                    End If
                                Next I
                                MacAddress = ScanSB.ToString.ToUpper

                                ' The MAC is added to the set only after a reply passes every
                                ' check, so a later valid reply from the same MAC can still be
                                ' used if an earlier one was rejected.
                                If Not ScannedDevices.Contains(MacAddress) Then
                                    ' Get the device id ascii characters until a null is encountered
                                    ScanSB.Clear()
                                    ' Device ID is read from up to 21 bytes, 236-256, stopping at
                                    ' the first zero byte, then uppercased and trimmed before
                                    ' validation.
                                    For I = 236 To 256
                                        If MsgBytes(I) = 0 Then Exit For
                                        ScanSB.Append(ChrW(MsgBytes(I)))
                                    Next
                                    Dim DevID As String = Trim(ScanSB.ToString.ToUpper)

                                    ' Only continue if the Device ID is valid
                                    If (DeviceInfo.ValidDeviceID(DevID)) Then
                                        ' Get the DevType if it is a valid number
                                        DevType = MsgBytes(257)
                                        ' The raw type byte 257 is translated using the device ID
                                        ' first, so the validity check sees the translated value.
                                        DevType = DeviceInfo.TranslateDeviceType(DevType, DevID)

                                        ' Only continue if the device type is valid
                                        If (DeviceInfo.IsValidDeviceType(DevType)) Then
                                            ' Create the device item
                                            DevItem = New DataItems.DeviceItem
                                            DevItem.MacNum = MacAddress
                                            DevItem.DevType = DevType

                                            ' Set the IP Address
                                            DevItem.IPAddr = String.Format("{0}.{1}.{2}.{3}",
                                                                            MsgBytes(12), MsgBytes(13),
                                                                            MsgBytes(14), MsgBytes(15))

                                            ' Set the Gateway
                                            DevItem.Gateway = String.Format("{0}.{1}.{2}.{3}",
                                                                            MsgBytes(276), MsgBytes(277),
                                                                            MsgBytes(278), MsgBytes(279))

                                            ' Set the Netmask
                                            DevItem.NetMask = String.Format("{0}.{1}.{2}.{3}",
                                                                            MsgBytes(280), MsgBytes(281),
                                                                            MsgBytes(282), MsgBytes(283))

                                            ' Set the Version Info
                                            DevItem.VersMajor = MsgBytes(258)
                                            ' Minor version combines two bytes as tens and units:
                                            ' bytes 1 and 5 give 15.
                                            DevItem.VersMinor = (MsgBytes(259) * 10) + MsgBytes(260)

                                            ' Get the name characters until a null is encountered
                                            ScanSB.Clear()
                                            ' Name bytes 261-275 give at most 15 characters, the
                                            ' same width as the name field UpdateDevice writes.
                                            For I = 261 To 275
                                                If MsgBytes(I) = 0 Then Exit For
                                                ScanSB.Append(ChrW(MsgBytes(I)))
                                            Next
                                            DevItem.DevName = Trim(ScanSB.ToString)

                                            ' Add the device to the list
                                            DeviceList.Add(DevItem)
                                            ScannedDevices.Add(MacAddress)
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            Trace.WriteLine(ex.ToString)
                        End Try
                    Next
                End If

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return DeviceList
        End Function
        ''' <summary>
        ''' Clears the queue, sends to each endpoint in order and, when WaitForACK is True, waits up
        ''' to TimeoutVal ms per endpoint for a reply starting with MSG_ACK, stopping at the first.
        ''' With WaitForACK False it returns True after any successful send but still sends to every
        ''' endpoint.
        ''' </summary>
        Private Function SendMessageToDevice(MessageToSend As Byte(), DestEndpoints As List(Of Net.IPEndPoint),
                                             WaitForACK As Boolean, TimeoutVal As Integer) As Boolean

            Dim RemainingWait As Integer
            Dim Result As Boolean
            Dim Finished As Boolean
            Dim MessageBytes As Byte()
            Dim ReceivedMessage As MsgReceived
            Dim Destination As Net.IPEndPoint
            Dim StpWch As Stopwatch

            Try
                Result = False
                If (MessageToSend.Length > 0) And (m_MainClient IsNot Nothing) And (DestEndpoints IsNot Nothing) Then
                    ' A zero or negative timeout falls back to ACK_TIMEOUT.
                    TimeoutVal = CInt(IIf(TimeoutVal > 0, TimeoutVal, ACK_TIMEOUT))
                    ' Clearing the queue next means a reply left over from an earlier exchange
                    ' cannot be taken as this message's ACK.
                    StpWch = New Stopwatch

                    ' Remove any waiting messages
                    m_MsgQueue.ClearQueue()

                    ' Set the Ack as the required message type
                    m_MsgQueue.RequiredMsgType = MSG_ACK
                    ' RequiredMsgType is set before buffering starts; any non-ACK packet that
                    ' still reaches the loop below is read and discarded.
                    m_MsgQueue.BufferData = True

                    ' Send the message to each endpoint
                    For Each Destination In DestEndpoints
                        ' Only continue if the packet is set up
                        If Destination IsNot Nothing Then
                            ' Send the broadcast
                            If m_MainClient.SendPacket(MessageToSend, Destination) Then
                                ' Only continue if we want to wait for the ACK
                                If Not WaitForACK Then
                                    ' No wait is made in this mode, so reaching the next endpoint
                                    ' does not depend on any reply.
                                    Result = True
                                Else
                                    ' Get the initial values for the timeout and wait
                                    RemainingWait = TimeoutVal
                                    Finished = False
                                    ' The stopwatch restarts per endpoint, so each destination
                                    ' gets the full TimeoutVal.
                                    StpWch.Restart()

                                    ' Keep waiting until a timeout occurs or the correct response is received
                                    While Not Finished
                                        ' Ends the wait for this endpoint once the time is used
                                        ' up, leaving Result False unless an ACK was already seen.
                                        If RemainingWait <= 0 Then
                                            Finished = True
                                        Else
                                            ' Blocks for at most the remaining time; a message
                                            ' that is not an ACK is consumed and dropped, and the
                                            ' wait resumes.
                                            If m_MsgQueue.WaitForData(RemainingWait) Then
                                                If m_MsgQueue.Count > 0 Then
                                                    ReceivedMessage = m_MsgQueue.GetMsgFromQueue()
                                                    If ReceivedMessage IsNot Nothing Then
                                                        MessageBytes = ReceivedMessage.MsgPacket
                                                        If (MessageBytes IsNot Nothing) Then
                                                            If (MessageBytes.Length > 0) Then
                                                                If MessageBytes(0) = MSG_ACK Then
                                                                    Finished = True
                                                                    Result = True
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' Set up the next timeout value
                                        If Not Finished Then
                                            ' Recomputed from the stopwatch rather than
                                            ' decremented: with TimeoutVal 1000 and a non-ACK
                                            ' after 300 ms, the next wait is 700 ms; at zero or
                                            ' below the loop ends on the next pass.
                                            RemainingWait = CInt((TimeoutVal - StpWch.ElapsedMilliseconds))
                                        End If
                                    End While

                                    ' Stop the stopwatch
                                    StpWch.Stop()
                                End If
                            End If
                        End If

                        ' Check if finished
                        If WaitForACK And Result Then Exit For
                    Next

                    ' Remove any other packets to process them
                    m_MsgQueue.BufferData = False
                End If
            Catch ex As Exception
                ' Exceptions are traced and leave Result as it was, so a failure before any ACK
                ' returns False.
                Trace.WriteLine(ex.ToString)
            End Try

            Return Result
        End Function

    End Class
End Namespace
