''' <summary>
''' The device types this utility knows: each a code, a name and the prefix of the device ID that
''' such a device reports.
''' </summary>
Friend Class DeviceInfo

    Private Shared ReadOnly TypeCodes() As Integer = {1, 2}
    Private Shared ReadOnly TypeNames() As String = {"Receiver", "Transmitter"}
    Private Shared ReadOnly IDPrefixes() As String = {"DSR", "DST"}

    Public Shared Function ValidDeviceID(DevID As String) As Boolean
        Return IndexOfDeviceID(DevID) >= 0
    End Function

    ''' <summary>
    ''' A device that reports type 0 gets the type that its ID's prefix names; any other type is
    ''' kept as it is.
    ''' </summary>
    Public Shared Function TranslateDeviceType(DevType As Integer, DevID As String) As Integer
        Dim Index As Integer = IndexOfDeviceID(DevID)
        If DevType = 0 AndAlso Index >= 0 Then Return TypeCodes(Index)
        Return DevType
    End Function

    Public Shared Function IsValidDeviceType(DevType As Integer) As Boolean
        Return Array.IndexOf(TypeCodes, DevType) >= 0
    End Function

    ''' <summary>
    ''' Empty for a type code that the table lacks.
    ''' </summary>
    Public Shared Function GetTypeName(DevType As Integer) As String
        Dim Index As Integer = Array.IndexOf(TypeCodes, DevType)
        If Index < 0 Then Return String.Empty
        Return TypeNames(Index)
    End Function

    Private Shared Function IndexOfDeviceID(DevID As String) As Integer
        For Index As Integer = 0 To IDPrefixes.Length - 1
            If DevID.StartsWith(IDPrefixes(Index), StringComparison.OrdinalIgnoreCase) Then Return Index
        Next
        Return -1
    End Function

End Class
