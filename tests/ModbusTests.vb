Imports SeltaVel.AdvancedHMI.Drivers.Modbus
Imports SeltaVel.AdvancedHMI.Drivers.ModbusRTU
Imports SeltaVel.AdvancedHMI.Drivers.ModbusTCP

Public Class ModbusTests

    <Fact>
    Public Sub TcpReadAndWriteRequestsComeFromTheAddressText()
        Dim address As New ModbusAddress("40010", 3)
        Dim read As New ModbusTCPPacket(New ModbusTCPHeaderPacket(7, 1), address.ReadFunctionCode, address.GetReadPacket)
        Assert.Equal(New Byte() {0, 7, 0, 0, 0, 6, 1, 3, 0, 9, 0, 3}, read.GetByteStream)

        Dim coil As New ModbusAddress("00005")
        Assert.Equal(New Byte() {5, 0, 4}, coil.GetWritePacket)
        Dim registers As New ModbusAddress("L40001", 2)
        Assert.Equal(New Byte() {&H10, 0, 0, 0, 4, 8}, registers.GetWritePacket)
        Dim coils As New ModbusAddress("00020", 10)
        Assert.Equal(New Byte() {&HF, 0, &H13, 0, &HA, 2}, coils.GetWritePacket)
        Dim frame As New ModbusPDUFrame(coils.WriteFunctionCode, coils, 1, New Byte() {&HCD, 1})
        Assert.Equal(New Byte() {&HF, 0, &H13, 0, &HA, 2, &HCD, 1}, frame.GetByteStream)
    End Sub

    <Fact>
    Public Sub InvalidAddressesAreRefused()
        Assert.Throws(Of PLCDriverException)(Function() New ModbusAddress("4001"))
        Assert.Throws(Of PLCDriverException)(Function() New ModbusAddress("50001"))
        Assert.Throws(Of PLCDriverException)(Function() New ModbusAddress("4000A"))
    End Sub

    <Fact>
    Public Sub RtuRequestCarriesItsCrcAndAReplyParsesBack()
        Dim request As New ModbusRTUFrame(1, New ModbusPDUFrame(3, New ModbusAddress("40001", 10)))
        Assert.Equal(New Byte() {1, 3, 0, 0, 0, &HA, &HC5, &HCD}, request.GetByteStream)

        Dim reply As Byte() = {1, 3, 4, 0, &H2A, 1, 0}
        Dim crc As Integer = Checksum.CalculateCRC16(reply)
        Dim frame As New ModbusRTUFrame(1, reply.Concat({CByte(crc And &HFF), CByte(crc >> 8)}).ToArray)
        Assert.Equal(3, frame.PDU.FunctionCode)
        Assert.Equal(New Byte() {0, &H2A, 1, 0}, frame.GetEncapsulatedData.Take(4))

        ' A receive buffer holds more than the reply: only the given length is parsed.
        Dim buffer(15) As Byte
        reply.CopyTo(buffer, 0)
        Dim received As New ModbusRTUFrame(buffer, 7)
        Assert.Equal(New Byte() {0, &H2A, 1, 0}, received.GetEncapsulatedData)
    End Sub

End Class
