Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace NetComm
''' <summary>
''' A wrapper to manage a UDP connection.
''' </summary>
Friend Class NetClient
    Implements IDisposable

    'TTL value for multicast messages.
    Const DEF_TTL As Integer = 32
    ''' <summary>
    ''' Compared with SocketException.ErrorCode in SendPacket. A matching send error is not traced.
    ''' </summary>
    Const UNREACHABLE_HOST As Integer = 10065

    'I/O control code to suppress the ICMP port unreachable message.
    Const SIO_UDP_CONNRESET As Integer = -1744830452

    'Class values.
    Private _TTL As Integer
    Private _LocalIP As IPAddress
    Private _MultiAddress As String
    Private _NetworkPort As Integer
    Private _MessageQueue As MsgQueue
    Private _InitErrors As Boolean

    'Private objects.
    Private _Stopped As Boolean
    Private _Disposed As Boolean
    Private _Client As UdpClient
    Private _ReceiveThread As Thread

    ''' <summary>
    ''' Gets or sets the multicast TTL.
    ''' </summary>
    Public Property TTL As Integer
        Get
            Return _TTL
        End Get
        Set(value As Integer)
            _TTL = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the IPAddress Interface to use.
    ''' </summary>
    Public Property LocalIP As IPAddress
        Get
            Return _LocalIP
        End Get
        Set(value As IPAddress)
            _LocalIP = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Multicast IP address.
    ''' </summary>
    Public Property MultiAddress As String
        Get
            Return _MultiAddress
        End Get
        Set(value As String)
            _MultiAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the NetworkPort to use.
    ''' </summary>
    Public Property NetworkPort As Integer
        Get
            Return _NetworkPort
        End Get
        Set(value As Integer)
            _NetworkPort = value
        End Set
    End Property

    ''' <summary>
    ''' Read queue for received datagrams.
    ''' </summary>
    Public Property MessageQueue As MsgQueue
        Get
            Return _MessageQueue
        End Get
        Set(value As MsgQueue)
            _MessageQueue = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the state of non-fatal init errors.
    ''' </summary>
    Public ReadOnly Property InitErrors As Boolean
        Get
            Return _InitErrors
        End Get
    End Property


    ''' <summary>
    ''' Initialize class members.
    ''' </summary>
    Public Sub New()
        'Initialize class globals.
        Try
            _TTL = DEF_TTL
            _LocalIP = IPAddress.Any
            _MultiAddress = String.Empty
            ' This sets the port to 0. Binding to port 0 lets the system choose a free local port.
            _NetworkPort = Nothing
            _MessageQueue = Nothing
            _InitErrors = False

            _Stopped = False
            _Disposed = False
            _Client = Nothing
            _ReceiveThread = Nothing

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the resources used by this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not _Disposed Then
                _Disposed = True
                CloseClient()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Returns true if a message queue is being used to read messages.
    ''' </summary>
    Public ReadOnly Property CanReceive As Boolean
        Get
            ' The receive thread is started only in StartClient, so MessageQueue must be set
            ' before that call.
            If _MessageQueue Is Nothing Then Return False Else Return True
        End Get
    End Property

    ''' <summary>
    ''' Gets if this client is setup to send and receive multicasts.
    ''' </summary>
    Public ReadOnly Property UseMulticast As Boolean
        Get
            ' Any non-blank value turns multicast on. If it does not parse, BuildMulticastEndpoint
            ' returns Nothing and the StartClient join sets InitErrors.
            If String.IsNullOrWhiteSpace(_MultiAddress) Then Return False Else Return True
        End Get
    End Property


    ''' <summary>
    ''' Builds a new broadcast IPEndPoint.
    ''' </summary>
    Public Function BuildBroadcastEndpoint() As IPEndPoint

        Try

            Return BuildIPEndpoint(IPAddress.Broadcast)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a new IPEndPoint.
    ''' </summary>
    ''' <returns>Returns a new IPEndPoint if a valid IPAddress parameter is provided.
    ''' Returns nothing if an error occurs.</returns>
    Public Function BuildIPEndpoint(ByVal IPAddr As IPAddress) As IPEndPoint

        Dim objResult As IPEndPoint = Nothing

        Try

            If Not IPAddr Is Nothing Then
                ' The port is captured now, so later NetworkPort changes do not affect endpoints
                ' already built.
                objResult = New IPEndPoint(IPAddr, _NetworkPort)
            End If

            Return objResult

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a new IPEndPoint.
    ''' </summary>
    Public Function BuildIPEndpoint(ByVal IPAddr As String) As IPEndPoint

        Dim objIPAddress As IPAddress = Nothing
        Dim objResult As IPEndPoint = Nothing

        Try

            If Not String.IsNullOrWhiteSpace(IPAddr) Then

                If IPAddress.TryParse(IPAddr, objIPAddress) Then
                    objResult = BuildIPEndpoint(objIPAddress)
                End If

            End If

            Return objResult

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a new multicast IPEndPoint if the Multicast address is valid.
    ''' </summary>
    Public Function BuildMulticastEndpoint() As IPEndPoint

        Dim objIPAddress As IPAddress = Nothing
        Dim objResult As IPEndPoint = Nothing

        Try

            If UseMulticast AndAlso IPAddress.TryParse(_MultiAddress, objIPAddress) Then
                objResult = BuildIPEndpoint(objIPAddress)
            End If

            Return objResult

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stops and releases all resources for the server.
    ''' </summary>
    Public Sub CloseClient()

        ' _Stopped is set first, so the receive loop exits and does not queue from a socket being
        ' closed.
        Try

            'Stop receipt of data packets.
            _Stopped = True

            'Drop multicast membership.
            If Not _Client Is Nothing AndAlso UseMulticast AndAlso CanReceive Then
                _Client.DropMulticastGroup(IPAddress.Parse(_MultiAddress))
                Thread.Sleep(20)
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try


        ' Closing the socket ends a blocking Receive with a SocketException, letting the thread
        ' see _Stopped before Join times out.
        Try
            If Not _Client Is Nothing Then _Client.Close()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        ' Each step has its own Try so one failure does not stop the remaining cleanup.
        Try

            If Not _ReceiveThread Is Nothing Then

                If _ReceiveThread.IsAlive Then
                    'Give the thread time to exit before forcing an abort.
                    If Not _ReceiveThread.Join(1000) Then _ReceiveThread.Abort()
                End If

                _ReceiveThread = Nothing

            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Try
            _Client = Nothing
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Receive packets on a watch thread.
    ''' </summary>
    Private Sub ReceivePackets()

        Dim bytPacket() As Byte
        Dim objMsgReceived As MsgReceived = Nothing
        Dim SourceIPEndPoint As IPEndPoint = Nothing

        Try

            ' Each pass reads one datagram. With no queue or BufferData False, it is read and
            ' dropped. A Receive SocketException leaves bytPacket Nothing, so nothing is queued
            ' that pass.
            While (Not _Stopped)

                'Mark the last packet as processed.
                bytPacket = Nothing

                'Wait on a packet.
                'port unreachable errors will cause socket exceptions in the .NET framework for UDP.
                'This is by design and controlled internally since .NET 2.0, 
                'creating code noise which we can ignore.

                Try
                    'Attempt to receive a packet.
                    bytPacket = _Client.Receive(SourceIPEndPoint)
                Catch ex As System.Net.Sockets.SocketException
                    'Suppress errors when shutting down during a blocking Receive().
                    If Not _Stopped Then Thread.Sleep(1)
                End Try

                'Stop buffering if not ready.
                'But always allow the pipeline to empty.
                If bytPacket IsNot Nothing And Not _MessageQueue Is Nothing AndAlso (Not _Stopped And _MessageQueue.BufferData) Then

                    'Check for a valid packet.
                    If _MessageQueue.IsValidPacket(bytPacket) Then

                        'Create a received message.
                        objMsgReceived = New MsgReceived
                        ' The stored message holds its own copy of the received bytes.
                        objMsgReceived.MsgPacket = bytPacket.Clone
                        objMsgReceived.MsgSource = SourceIPEndPoint
                        objMsgReceived.MsgDateTime = DateTime.Now

                        'Enqueue a valid packet.
                        If Not _Stopped Then _MessageQueue.AddMsgToQueue(objMsgReceived)

                    End If

                End If

            End While

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Setup a new server process with a UDP client.
    ''' </summary>
    Public Function StartClient() As Boolean

        Dim bytInValue() As Byte = New Byte(3) {}
        Dim bytOutValue() As Byte = New Byte(3) {}
        Dim Result As Boolean = True
        Dim multiAddress As IPAddress

        ' Does nothing and returns True while a client or receive thread already exists. Call
        ' CloseClient first to restart with new settings.
        If _Client Is Nothing And _ReceiveThread Is Nothing Then

            Try

                _InitErrors = False

                'Configure the socket object for broadcast mode.
                If _LocalIP Is Nothing Then _LocalIP = IPAddress.Any
                ' A Nothing LocalIP is replaced by Any so the bind always has an address.
                _Client = New UdpClient(New IPEndPoint(_LocalIP, _NetworkPort))

                'Set the new option on the socket to suppress the needless ICMP port unreachable messages.
                Try
                    ' A failure here is only traced, and startup continues without the option.
                    _Client.Client.IOControl(SIO_UDP_CONNRESET, bytInValue, bytOutValue)
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                End Try


                If UseMulticast Then

                    'Set the multicast membership.
                    Try
                        ' Only a receiving client joins the group, but the TTL is set for sending
                        ' either way. Join or TTL failures set InitErrors yet StartClient still
                        ' returns True.
                        If CanReceive Then
                            multiAddress = IPAddress.Parse(_MultiAddress)
                            _Client.JoinMulticastGroup(multiAddress, _LocalIP)
                        End If
                    Catch ex As Exception
                        _InitErrors = True
                    End Try


                    'Set multicast TTL.
                    Try
                        _Client.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastTimeToLive, _TTL)
                    Catch ex As Exception
                        _InitErrors = True
                    End Try

                End If

                'Start receive thread.
                _Stopped = False

                'Only start receiving if a MessageQueue is provided.
                If CanReceive Then
                    ' _Stopped was cleared just above, so a client restarted after CloseClient
                    ' enters its receive loop.
                    _ReceiveThread = New Thread(AddressOf ReceivePackets)
                    _ReceiveThread.Start()
                End If

            Catch ex As SocketException
                'Don't log ip addresses that aren't available (they may be going away).
                Result = False
                ' Unavailable addresses still return False and run cleanup, just without a trace.
                If ex.SocketErrorCode <> SocketError.AddressNotAvailable Then
                    Trace.WriteLine(ex.ToString)
                End If

            Catch ex As Exception
                Result = False
                Trace.WriteLine(ex.ToString)
            Finally
                'Clean up if the client failed to start.
                If Not Result Then
                    ' Cleanup leaves _Client and _ReceiveThread Nothing, so a later StartClient
                    ' can try again.
                    CloseClient()
                    _InitErrors = True
                End If
            End Try

        End If

        Return Result

    End Function


    ''' <summary>
    ''' Sends a packet to a remote device.
    ''' </summary>
    Public Function SendPacket(ByVal Packet() As Byte, ByVal RemoteIPEndPoint As IPEndPoint) As Boolean

        Dim Result As Boolean = False

        Try

            ' Needs a started client, an endpoint and a non-empty packet. Otherwise False is
            ' returned and nothing is sent.
            If ((Not Packet Is Nothing) And (Not RemoteIPEndPoint Is Nothing) AndAlso Not _Client Is Nothing) AndAlso Packet.Length > 0 Then

                'Send the packet.
                _Client.Send(Packet, Packet.Length, RemoteIPEndPoint)
                ' True means the packet was handed to the socket. UDP gives no confirmation of
                ' delivery.
                Result = True

            End If

        Catch ex As SocketException
            'Suppress network unreachable errors.
            If ex.ErrorCode <> UNREACHABLE_HOST Then
                ' Every socket error returns False. Only the tracing differs.
                Trace.WriteLine(ex.ToString)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return Result


    End Function

End Class
End Namespace
