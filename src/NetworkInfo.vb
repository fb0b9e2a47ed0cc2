Imports System.Net.NetworkInformation

Friend Class NetworkInfo

    ''' <summary>
    ''' A blank ID returns a placeholder on IPAddress.Any. Its Status is Up when any network is
    ''' available, not when a given adapter is. An ID that matches nothing returns the
    ''' SetItemDefaults values.
    ''' </summary>
    Public Shared Function GetInterfaceInfo(InterfaceID As String) As DataItems.NetInterface
        Dim NetInt As New DataItems.NetInterface

        Try
            ' If the Interface ID is empty, try to default to whatever is active
            If String.IsNullOrWhiteSpace(InterfaceID) Then
                NetInt.ID = String.Empty
                NetInt.Description = String.Empty
                NetInt.IPAddr = Net.IPAddress.Any
                NetInt.NetType = NetworkInterfaceType.Unknown
                NetInt.Status = OperationalStatus.Down
                NetInt.IsActive = False

                ' Set the status if a network appears active
                If (NetworkInterface.GetIsNetworkAvailable) Then
                    NetInt.Status = OperationalStatus.Up
                End If
            Else
                ' Set the return values to the defaults
                NetInt.SetItemDefaults(InterfaceID)

                'Get the information about all of the network interfaces
                Dim Adapters() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()

                'Get the current values from the network interface selected
                Dim Adapter As NetworkInterface
                For I As Integer = 0 To Adapters.Length - 1
                    Adapter = Adapters(I)
                    ' The match ignores case. Unlike the other lookups here, it does not skip
                    ' loopback or tunnel adapters.
                    If (StrComp(InterfaceID, Adapter.Id, CompareMethod.Text) = 0) Then
                        ' Get the values from the interface
                        NetInt.ID = Adapter.Id
                        NetInt.Description = Adapter.Description
                        NetInt.NetType = Adapter.NetworkInterfaceType
                        NetInt.Status = Adapter.OperationalStatus
                        NetInt.IPAddr = GetInterfaceAddress(Adapter)

                        ' We found it and got the info no need to look for more devices
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return NetInt
    End Function
    ''' <summary>
    ''' Returns Nothing rather than an empty list when enumeration throws, so callers must
    ''' handle both.
    ''' </summary>
    Public Shared Function GetNetInterfaces(ActiveID As String) As List(Of DataItems.NetInterface)
        Dim NetInfo As DataItems.NetInterface
        Dim NetList As List(Of DataItems.NetInterface)

        Try
            ' Create the list of available network interfaces
            NetList = New List(Of DataItems.NetInterface)

            'Get the information about all of the network interfaces
            Dim Adapters() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()

            'Get the current values from the network interface selected
            For Each Adapter As NetworkInterface In Adapters
                If IsValidType(Adapter.NetworkInterfaceType) Then
                    NetInfo = New DataItems.NetInterface
                    NetInfo.ID = Adapter.Id
                    NetInfo.Description = Adapter.Description
                    NetInfo.NetType = Adapter.NetworkInterfaceType
                    NetInfo.Status = Adapter.OperationalStatus
                    NetInfo.IPAddr = GetInterfaceAddress(Adapter)

                    ' Only the adapter whose ID matches ignoring case is marked active. A
                    ' blank ActiveID marks none.
                    If (Not String.IsNullOrWhiteSpace(ActiveID)) Then
                        If (StrComp(ActiveID, NetInfo.ID, CompareMethod.Text) = 0) Then
                            NetInfo.IsActive = True
                        End If
                    End If

                    ' Add the interface to the list
                    NetList.Add(NetInfo)
                End If
            Next
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            NetList = Nothing
        End Try

        Return NetList
    End Function
    ''' <summary>
    ''' True only for a non-loopback, non-tunnel adapter with this ID, compared ignoring case.
    ''' </summary>
    Public Shared Function IsValidInterface(InterfaceID As String) As Boolean
        Dim Result As Boolean

        Try
            ' Lookup the interface ID in the list of interfaces
            Result = False
            If (Not String.IsNullOrWhiteSpace(InterfaceID)) Then
                Dim Adapters() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()
                For Each Adapter As NetworkInterface In Adapters
                    If (IsValidType(Adapter.NetworkInterfaceType)) Then
                        If (StrComp(InterfaceID, Adapter.Id, CompareMethod.Text) = 0) Then
                            Result = True
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Returns the first IPv4 address that is not loopback, or Nothing when the adapter has
    ''' none, as with an IPv6-only adapter.
    ''' </summary>
    Private Shared Function GetInterfaceAddress(NInterface As NetworkInterface) As Net.IPAddress
        Dim InterfaceAddress As Net.IPAddress = Nothing

        Try
            If (NInterface IsNot Nothing) Then
                'Get the IPProperties from the network interface
                Dim Props As IPInterfaceProperties = NInterface.GetIPProperties()

                ' Search for a valid address
                If (Props.UnicastAddresses.Count > 0) Then
                    ' Get the first address that is not a loopback
                    For Each IPInfo In Props.UnicastAddresses
                        If Not (Net.IPAddress.IsLoopback(IPInfo.Address)) Then
                            If (IPInfo.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork) Then
                                ' Found an IPV4 address that is not loopback
                                InterfaceAddress = IPInfo.Address
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return InterfaceAddress
    End Function
    ''' <summary>
    ''' Every type other than loopback and tunnel is accepted, Unknown included.
    ''' </summary>
    Private Shared Function IsValidType(nType As NetworkInterfaceType) As Boolean
        If (nType = NetworkInterfaceType.Loopback) Or (nType = NetworkInterfaceType.Tunnel) Then
            Return False
        Else
            Return True
        End If
    End Function

End Class
