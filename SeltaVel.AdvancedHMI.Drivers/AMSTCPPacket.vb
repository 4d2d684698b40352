''' <summary>
''' AMS/TCP packet, little-endian: the AMS/TCP header (2 zero bytes and the 4-byte length of all
''' that follows), the 32-byte AMS header (target net ID and port, source net ID and port, command
''' ID, state flags, data length, error code, invoke ID), then the ADS data.
''' </summary>
Public Class AMSTCPPacket
    Implements IStreamable

    Private m_TargetNetID As Byte()
    Private m_TargetPort As UInt16
    Private m_SourceNetID As Byte()
    Private m_SourcePort As UInt16

    Public Property CommandId As UInt16
    Public Property EncapsulatedData As New List(Of Byte)
    Public Property OwnerObjectID As Long Implements IStreamable.OwnerObjectID
    ''' <summary>The AMS invoke ID</summary>
    Public Property TransactionNumber As Integer Implements IStreamable.TransactionNumber

    ''' <summary>
    ''' A request from the source to the target.
    ''' </summary>
    Public Sub New(ByVal targetNetID As String, ByVal targetPort As Integer, ByVal sourceNetID As String, ByVal sourcePort As Integer)
        m_TargetNetID = ADSUtilities.ParseAMSAddress(targetNetID)
        m_TargetPort = CUShort(targetPort)
        m_SourceNetID = ADSUtilities.ParseAMSAddress(sourceNetID)
        m_SourcePort = CUShort(sourcePort)
    End Sub

    ''' <summary>
    ''' Parses the first length bytes of a received packet.
    ''' </summary>
    Public Sub New(ByVal data As Byte(), ByVal length As Integer)
        CommandId = BitConverter.ToUInt16(data, 22)
        Dim dataLength As Integer = BitConverter.ToInt32(data, 26)
        TransactionNumber = BitConverter.ToInt32(data, 34)
        For i As Integer = 38 To Math.Min(38 + dataLength, length) - 1
            EncapsulatedData.Add(data(i))
        Next
    End Sub

    Public Function GetBytes() As Byte() Implements IStreamable.GetBytes
        Dim bytes As New List(Of Byte)
        bytes.AddRange(New Byte() {0, 0})
        bytes.AddRange(BitConverter.GetBytes(CUInt(32 + EncapsulatedData.Count)))
        bytes.AddRange(m_TargetNetID)
        bytes.AddRange(BitConverter.GetBytes(m_TargetPort))
        bytes.AddRange(m_SourceNetID)
        bytes.AddRange(BitConverter.GetBytes(m_SourcePort))
        bytes.AddRange(BitConverter.GetBytes(CommandId))
        ' State flags 4: an ADS request.
        bytes.AddRange(BitConverter.GetBytes(4US))
        bytes.AddRange(BitConverter.GetBytes(CUInt(EncapsulatedData.Count)))
        bytes.AddRange(BitConverter.GetBytes(0UI))
        bytes.AddRange(BitConverter.GetBytes(TransactionNumber))
        bytes.AddRange(EncapsulatedData)
        Return bytes.ToArray
    End Function

End Class
