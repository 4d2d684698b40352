Imports System.Globalization

Namespace Common

    Public Class CalculationsAndConversions

        ''' <summary>
        ''' Two hex characters to their byte; anything else throws.
        ''' </summary>
        Public Shared Function HexToByte(ByVal hex As String) As Byte
            If hex Is Nothing OrElse hex.Length <> 2 Then Throw New FormatException("Two hex characters expected: " & hex)
            Return Byte.Parse(hex, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' A byte as two upper-case hex characters, e.g. 10 gives "0A".
        ''' </summary>
        Public Shared Function ByteToHex(ByVal value As Byte) As String
            Return value.ToString("X2", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The XOR of the first count bytes, which Host Link sends as its two check characters.
        ''' </summary>
        Public Shared Function FrameCheckSequence(ByVal data As IList(Of Byte), ByVal count As Integer) As Byte
            Dim fcs As Byte
            For i As Integer = 0 To count - 1
                fcs = fcs Xor data(i)
            Next
            Return fcs
        End Function

    End Class
End Namespace
