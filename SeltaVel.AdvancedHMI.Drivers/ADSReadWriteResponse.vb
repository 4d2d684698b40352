''' <summary>
''' The ADS data of a ReadWrite or Read reply: the result (bytes 0 to 3), the data length (bytes 4
''' to 7), then the data.
''' </summary>
Public Class ADSReadWriteResponse

    Public Property Result As UInt32
    Public Property EncapsulatedData As New List(Of Byte)

    Public Sub New(ByVal data As List(Of Byte))
        Dim bytes As Byte() = data.ToArray
        If bytes.Length >= 4 Then Result = BitConverter.ToUInt32(bytes, 0)
        If bytes.Length >= 8 Then
            For i As Integer = 8 To Math.Min(8 + CInt(BitConverter.ToUInt32(bytes, 4)), bytes.Length) - 1
                EncapsulatedData.Add(bytes(i))
            Next
        End If
    End Sub

End Class
