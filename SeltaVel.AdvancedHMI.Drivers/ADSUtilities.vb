''' <summary>
''' Helpers for AMS addressing.
''' </summary>
Public Class ADSUtilities

    ''' <summary>
    ''' "a.b.c.d.e.f" gives its six bytes; anything else throws.
    ''' </summary>
    Public Shared Function ParseAMSAddress(ByVal netID As String) As Byte()
        Dim parts As String() = netID.Split("."c)
        If parts.Length <> 6 Then Throw New FormatException("An AMS net ID has six parts: " & netID)
        Dim bytes(5) As Byte
        For i As Integer = 0 To 5
            bytes(i) = Byte.Parse(parts(i), Globalization.CultureInfo.InvariantCulture)
        Next
        Return bytes
    End Function

End Class
