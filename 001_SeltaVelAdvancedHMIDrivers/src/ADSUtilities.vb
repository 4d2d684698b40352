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
        Return parts.Select(Function(p) Byte.Parse(p, Globalization.CultureInfo.InvariantCulture)).ToArray
    End Function

End Class
