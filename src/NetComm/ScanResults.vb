' Holds the outcome of a scan: two error flags, plus a device list that stays Nothing unless
' parsing ran.
Namespace NetComm
    Friend Class ScanResults

#Region " Properties "

        Public Property ScanErrors As Boolean = False
        Public Property InitErrors As Boolean = False
        Public Property Items As List(Of DataItems.DeviceItem) = Nothing

#End Region

    End Class
End Namespace
