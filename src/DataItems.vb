Namespace DataItems

    ''' <summary>
    ''' A network interface as NetworkInfo reports it.
    ''' </summary>
    Public Class NetInterface
        Public Property ID As String
        Public Property Description As String
        Public Property IPAddr As Net.IPAddress
        Public Property NetType As Net.NetworkInformation.NetworkInterfaceType
        Public Property Status As Net.NetworkInformation.OperationalStatus
        Public Property IsActive As Boolean

        ''' <summary>
        ''' The values for an interface ID that matches no adapter: the ID kept, no address.
        ''' </summary>
        Public Sub SetItemDefaults(InterfaceID As String)
            ID = InterfaceID
            Description = String.Empty
            IPAddr = Nothing
            NetType = Net.NetworkInformation.NetworkInterfaceType.Unknown
            Status = Net.NetworkInformation.OperationalStatus.Down
            IsActive = False
        End Sub
    End Class

    ''' <summary>
    ''' A device found by a scan, or the new settings for one.
    ''' </summary>
    Public Class DeviceItem
        Public Property MacNum As String
        Public Property DevType As Integer
        Public Property IPAddr As String
        Public Property Gateway As String
        Public Property NetMask As String
        Public Property VersMajor As Integer
        Public Property VersMinor As Integer
        Public Property DevName As String

        Public ReadOnly Property TypeName As String
            Get
                Return DeviceInfo.GetTypeName(DevType)
            End Get
        End Property

        ''' <summary>
        ''' The device's name, or its MAC when the name is blank.
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                If String.IsNullOrWhiteSpace(DevName) Then Return MacNum
                Return DevName
            End Get
        End Property
    End Class

End Namespace
