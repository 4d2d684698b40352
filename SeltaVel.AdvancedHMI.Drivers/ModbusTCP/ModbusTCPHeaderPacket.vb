' Holds the seven-byte Modbus TCP header (transaction number, protocol identifier, length, unit
' ID) and serializes it high byte first. Every property setter clears RefreshNotNeeded.
' GetByteStream rebuilds the cached list only while that flag is clear, so repeated calls with no
' changes reuse the same bytes.
Namespace ModbusTCP
    Public Class ModbusTCPHeaderPacket
        Private RefreshNotNeeded As Boolean
        Private FullPacket As List(Of Byte)

#Region "Packet Fields"
        Private m_TransactionNumber As UInt16
        Private m_Length As UInt16
        Private m_UnitID As Byte

        Public Property TransactionNumber() As UInt16
            Get
                Return m_TransactionNumber
            End Get
            Set(ByVal value As UInt16)
                m_TransactionNumber = value
                RefreshNotNeeded = False
            End Set
        End Property

        Public Property Length() As UInt16
            Get
                Return m_Length
            End Get
            Set(ByVal value As UInt16)
                m_Length = value
                RefreshNotNeeded = False
            End Set
        End Property

        Public Property UnitID() As Byte
            Get
                Return m_UnitID
            End Get
            Set(ByVal value As Byte)
                m_UnitID = value
                RefreshNotNeeded = False
            End Set
        End Property
#End Region

        Public Sub New(ByVal transactionNumber As UInt16, ByVal unitId As Byte)
            FullPacket = New List(Of Byte)
            Me.UnitID = unitId
            Me.TransactionNumber = transactionNumber
        End Sub

        ''' <summary>
        ''' Reads a received header from fixed offsets: transaction from bytes 0-1, length from
        ''' bytes 4-5 and unit ID from byte 6, high byte first. Bytes 2-3 are skipped, and the array
        ''' needs at least seven bytes, so 1, 2 yields transaction 258.
        ''' </summary>
        Public Sub New(ByVal packet As Byte())
            FullPacket = New List(Of Byte)
            m_TransactionNumber = CUShort(packet(0) * 256) + packet(1)
            m_Length = CUShort(packet(4) * 256) + packet(5)
            Me.UnitID = packet(6)
        End Sub

        Private Sub RefreshByteStream()
            FullPacket.Clear()
            FullPacket.Add(m_TransactionNumber >> 8)
            FullPacket.Add(CByte(m_TransactionNumber And 255))
            ' The protocol identifier is always written as two zero bytes.
            FullPacket.Add(0)
            FullPacket.Add(0)
            FullPacket.Add(m_Length >> 8)
            FullPacket.Add(CByte(m_Length And 255))
            FullPacket.Add(m_UnitID)
            RefreshNotNeeded = True
        End Sub

        Public Function GetByteStream() As Byte()
            If RefreshNotNeeded = False Then
                RefreshByteStream()
            End If
            Return FullPacket.ToArray
        End Function
    End Class
End Namespace
