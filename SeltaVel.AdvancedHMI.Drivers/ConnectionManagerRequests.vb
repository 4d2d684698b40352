''' <summary>
''' Unconnected Send (service &amp;H52 of the connection manager): priority/tick time, time-out ticks,
''' the embedded message's length and bytes, a pad byte when that length is odd, the route path's
''' size in words, a reserved byte and the route path.
''' </summary>
Public Class UnconnectedSendServiceRequest

    Public Property PriorityTimeTick As Byte
    Public Property TimeOutTicks As Byte
    Public Property EmbeddedMessageRequest As MessageRouterRequest
    Public Property RoutePath As EPath

    Public Function GetBytes() As Byte()
        Dim message As Byte() = EmbeddedMessageRequest.GetBytes
        Dim route As Byte() = RoutePath.GetBytes
        Dim bytes As New List(Of Byte)
        bytes.AddRange(New Byte() {PriorityTimeTick, TimeOutTicks})
        bytes.AddRange(BitConverter.GetBytes(CUShort(message.Length)))
        bytes.AddRange(message)
        If message.Length Mod 2 = 1 Then bytes.Add(0)
        bytes.Add(CByte(route.Length \ 2))
        bytes.Add(0)
        bytes.AddRange(route)
        Return bytes.ToArray
    End Function

End Class

''' <summary>
''' Forward Open request data (service &amp;H54 of the connection manager).
''' </summary>
Public Class ForwardOpenRequest

    Public Property PriorityTimeTick As Byte
    Public Property TimeOutTicks As Byte
    Public Property OtoTConnectionID As UInt32
    Public Property TtoOConnectionID As UInt32
    Public Property ConnectionSerialNumber As UInt16
    Public Property OriginatorVendorID As UInt16
    Public Property OriginatorSerialNumber As UInt32
    Public Property ConnectionTimeOutMultiplier As Byte
    Public Property OtoTRequestedPacketImterval As UInt32
    Public Property OtoTParameters As UInt16
    Public Property TtoORequestedPacketImterval As UInt32
    Public Property TtoOParameters As UInt16
    Public Property TransportClassAndTrigger As Byte
    Public Property ConnectionPath As EPath

    Public Function GetBytes() As Byte()
        Dim path As Byte() = ConnectionPath.GetBytes
        Dim bytes As New List(Of Byte)
        bytes.AddRange(New Byte() {PriorityTimeTick, TimeOutTicks})
        bytes.AddRange(BitConverter.GetBytes(OtoTConnectionID))
        bytes.AddRange(BitConverter.GetBytes(TtoOConnectionID))
        bytes.AddRange(BitConverter.GetBytes(ConnectionSerialNumber))
        bytes.AddRange(BitConverter.GetBytes(OriginatorVendorID))
        bytes.AddRange(BitConverter.GetBytes(OriginatorSerialNumber))
        ' The multiplier is followed by three reserved bytes.
        bytes.AddRange(New Byte() {ConnectionTimeOutMultiplier, 0, 0, 0})
        bytes.AddRange(BitConverter.GetBytes(OtoTRequestedPacketImterval))
        bytes.AddRange(BitConverter.GetBytes(OtoTParameters))
        bytes.AddRange(BitConverter.GetBytes(TtoORequestedPacketImterval))
        bytes.AddRange(BitConverter.GetBytes(TtoOParameters))
        bytes.Add(TransportClassAndTrigger)
        bytes.Add(CByte(path.Length \ 2))
        bytes.AddRange(path)
        Return bytes.ToArray
    End Function

End Class

''' <summary>
''' Forward Close request data (service &amp;H4E of the connection manager).
''' </summary>
Public Class ForwardCloseRequest

    Public Property PriorityTimeTick As Byte
    Public Property TimeOutTicks As Byte
    Public Property ConnectionSerialNumber As UInt16
    Public Property OriginatorVendorID As UInt16
    Public Property OriginatorSerialNumber As UInt32
    Public Property ConnectionPath As EPath

    Public Function GetBytes() As Byte()
        Dim path As Byte() = ConnectionPath.GetBytes
        Dim bytes As New List(Of Byte)
        bytes.AddRange(New Byte() {PriorityTimeTick, TimeOutTicks})
        bytes.AddRange(BitConverter.GetBytes(ConnectionSerialNumber))
        bytes.AddRange(BitConverter.GetBytes(OriginatorVendorID))
        bytes.AddRange(BitConverter.GetBytes(OriginatorSerialNumber))
        bytes.Add(CByte(path.Length \ 2))
        bytes.Add(0)
        bytes.AddRange(path)
        Return bytes.ToArray
    End Function

End Class
