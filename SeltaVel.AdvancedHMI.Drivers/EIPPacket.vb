''' <summary>
''' EtherNet/IP encapsulation packet, little-endian: command (2), length of the command specific
''' data (2), session handle (4), status (4), sender context (8), options (4), then the command
''' specific data.
''' </summary>
Public Class EIPPacket
    Implements IStreamable

    Public Property Command As UInt16
    Public Property SessionHandle As UInt32
    Public Property Status As UInt32
    ''' <summary>8 bytes that the target returns unchanged in its reply</summary>
    Public Property SenderContext As Byte() = New Byte(7) {}
    Public Property Options As UInt32
    Public Property CommandSpecificData As New List(Of Byte)
    ''' <summary>EIPPriorityQueue sends the lowest value first.</summary>
    Public Property Priority As Integer
    Public Property OwnerObjectID As Long Implements IStreamable.OwnerObjectID
    Public Property TransactionNumber As Integer Implements IStreamable.TransactionNumber

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Parses a received packet.
    ''' </summary>
    Public Sub New(ByVal data As Byte())
        Command = BitConverter.ToUInt16(data, 0)
        SessionHandle = BitConverter.ToUInt32(data, 4)
        Status = BitConverter.ToUInt32(data, 8)
        Array.Copy(data, 12, SenderContext, 0, 8)
        Options = BitConverter.ToUInt32(data, 20)
        For i As Integer = 24 To Math.Min(24 + BitConverter.ToUInt16(data, 2), data.Length) - 1
            CommandSpecificData.Add(data(i))
        Next
    End Sub

    Public Function GetBytes() As Byte() Implements IStreamable.GetBytes
        Dim bytes As New List(Of Byte)
        bytes.AddRange(BitConverter.GetBytes(Command))
        bytes.AddRange(BitConverter.GetBytes(CUShort(CommandSpecificData.Count)))
        bytes.AddRange(BitConverter.GetBytes(SessionHandle))
        bytes.AddRange(BitConverter.GetBytes(Status))
        bytes.AddRange(SenderContext)
        bytes.AddRange(BitConverter.GetBytes(Options))
        bytes.AddRange(CommandSpecificData)
        Return bytes.ToArray
    End Function

End Class
