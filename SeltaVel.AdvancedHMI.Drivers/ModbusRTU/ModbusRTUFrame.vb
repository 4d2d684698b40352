' Builds a Modbus RTU frame from a station address and a PDU. GetByteStream lays out the address
' byte, then the PDU's bytes, then a CRC16 over both, low byte first; this is the byte stream the
' data link layer sends and checks. The frame is rebuilt from the current values on every call,
' because RefreshNotNeeded is only ever set to False.
Imports SeltaVel.AdvancedHMI.Drivers.Common
Imports SeltaVel.AdvancedHMI.Drivers.Modbus

Namespace ModbusRTU
''' <summary>
''' Modbus RTU Frame
''' </summary>
Public Class ModbusRTUFrame
    Private RefreshNotNeeded As Boolean
    Private FullPacket As List(Of Byte) = New List(Of Byte)
    Private m_PDU As ModbusPDUFrame
    Private m_StationAddress As Byte
    Public Property PDU As ModbusPDUFrame
        Get
            Return m_PDU
        End Get
        Set(value As ModbusPDUFrame)
            m_PDU = value
            RefreshNotNeeded = False
        End Set
    End Property

    Public Property StationAddress As Byte
        Get
            Return m_StationAddress
        End Get
        Set(value As Byte)
            m_StationAddress = value
            RefreshNotNeeded = False
        End Set
    End Property

    Public Sub New(ByVal stationAddress As Byte, ByVal data() As Byte)
        Me.StationAddress = stationAddress
        m_PDU = New ModbusPDUFrame(data, data.Length, 1)
    End Sub


    Public Sub New(ByVal stationAddress As Byte, ByVal PDU As ModbusPDUFrame)
        Me.StationAddress = stationAddress
        m_PDU = PDU
    End Sub

    ''' <summary>
    ''' The TransactionID set here is what SendRTUFrame uses as the queue's transaction number.
    ''' </summary>
    Public Sub New(ByVal stationAddress As Byte, ByVal PDU As ModbusPDUFrame, ByVal transactionID As Integer)
        MyClass.New(stationAddress, PDU)
        If m_PDU IsNot Nothing Then
            m_PDU.TransactionID = transactionID
        End If
    End Sub

    ''' <summary>
    ''' Leaves the PDU as Nothing, so a PDU must be assigned before GetByteStream is called.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Byte 0 is taken as the station address and the PDU is parsed from offset 1 over the
    ''' first length bytes.
    ''' </summary>
    Public Sub New(ByVal packet() As Byte, ByVal length As Integer)
        m_StationAddress = packet(0)
        m_PDU = New ModbusPDUFrame(packet, length, 1)
    End Sub
    ''' <summary>
    ''' For example, a CRC of 0x1234 is appended as 0x34 then 0x12, matching how the receiver reads
    ''' it back.
    ''' </summary>
    Private Sub RefreshByteStream()
        FullPacket.Clear()
        FullPacket.Add(m_StationAddress)
        FullPacket.AddRange(m_PDU.GetByteStream())
        Dim checksum As Integer = ModbusRTU.Checksum.CalculateCRC16(FullPacket.ToArray)
        FullPacket.Add(CByte(checksum And &HFF))
        FullPacket.Add(CByte((checksum >> 8) And &HFF))
    End Sub

    Public Function GetByteStream() As Byte()
        If Not RefreshNotNeeded Then
            RefreshByteStream()
        End If
        Return FullPacket.ToArray()
    End Function

    Public Function GetEncapsulatedData() As Byte()
        ' Returns only the PDU's encapsulated data, without the address or CRC.
        Return m_PDU.GetEncapsulatedDataArray()
    End Function

End Class
End Namespace
