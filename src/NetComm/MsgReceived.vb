Imports System.Net

Namespace NetComm
''' <summary>
''' Hold data about a message received from network comm.
''' </summary>
Friend Class MsgReceived

    ''' <summary>
    ''' Create a new instance of a received message.
    ''' </summary>
    Public Sub New()
        MsgPacket = Nothing
        MsgSource = Nothing
        ' MinValue marks a receive time never set. ReceivePackets fills it with local
        ' DateTime.Now.
        MsgDateTime = DateTime.MinValue
    End Sub

    ''' <summary>
    ''' Gets or sets the message packet data.
    ''' </summary>
    Property MsgPacket As Byte()

    ''' <summary>
    ''' Gets or sets the IPEndPoint source of the message.
    ''' </summary>
    Property MsgSource As IPEndPoint

    ''' <summary>
    ''' Gets or sets the date and time the message was received.
    ''' </summary>
    Property MsgDateTime As DateTime

End Class
End Namespace
