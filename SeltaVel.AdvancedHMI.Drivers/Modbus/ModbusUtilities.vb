''' <summary>
''' Texts of the Modbus exception codes.
''' </summary>
Public Class ModbusUtilities

    ''' <summary>
    ''' Returns the text for a Modbus exception code, matching the value exactly with no masking, so
    ''' the caller must pass the bare code.
    ''' </summary>
    Public Shared Function DecodeMessage(ByVal code As Integer) As String
        Select Case code
            Case 1
                Return "Illegal function"
            Case 2
                Return "Illegal data address"
            Case 3
                Return "Illegal data value"
            Case 4
                Return "Slave device failure"
            Case 5
                Return "Acknowledge, processing a long command"
            Case 6
                Return "Slave device busy"
            Case 7
                Return "Negative acknowledge"
            Case 8
                Return "Memory parity error"
            ' There is no case for 9, so code 9 gets the default text.
            Case 10
                Return "Gateway path unavailable"
            Case 11
                Return "Gateway target device failed to respond"
            ' Zero, 9, negative values and anything above 11 return this generic text instead of
            ' throwing.
            Case Else
                Return "Unknown Modbus exception code"
        End Select
    End Function

End Class
