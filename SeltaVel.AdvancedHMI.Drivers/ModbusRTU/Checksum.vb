Namespace ModbusRTU
''' <summary>
''' Modbus RTU error check.
''' </summary>
Public Class Checksum

    ''' <summary>
    ''' CRC-16 of Modbus: reflected polynomial &amp;HA001, start &amp;HFFFF. The frame carries it
    ''' low byte first. DF1 uses the same polynomial from a start of 0.
    ''' </summary>
    Public Shared Function CalculateCRC16(ByVal data As Byte(), Optional ByVal start As Integer = &HFFFF) As Integer
        Dim crc As Integer = start
        For Each b As Byte In data
            crc = crc Xor b
            For bit As Integer = 0 To 7
                If (crc And 1) <> 0 Then
                    crc = (crc >> 1) Xor &HA001
                Else
                    crc >>= 1
                End If
            Next
        Next
        Return crc
    End Function

End Class
End Namespace
