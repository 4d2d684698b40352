''' <summary>
''' CIP message router request: service code, path size in words, path, then the service data.
''' </summary>
Public Class MessageRouterRequest

    Public Property ServiceCode As Byte
    Public Property RequestPath As EPath = New EPath
    Public Property data As New List(Of Byte)

    Public Function GetBytes() As Byte()
        Dim path As Byte() = RequestPath.GetBytes
        Dim bytes As New List(Of Byte)
        bytes.AddRange(New Byte() {ServiceCode, CByte(path.Length \ 2)})
        bytes.AddRange(path)
        bytes.AddRange(data)
        Return bytes.ToArray
    End Function

End Class

''' <summary>
''' CIP message router reply: service code with the reply bit &amp;H80, a reserved byte, the general
''' status, the size of the additional status in words, the additional status words, then data.
''' </summary>
Public Class MessageRouterResponse

    ''' <summary>The request's service code: the reply bit is cleared</summary>
    Public Property ServiceCode As Byte
    Public Property GeneralStatus As Byte
    Public Property AdditionalStatus As New List(Of UInt16)
    Public Property data As New List(Of Byte)
    Public Property OwnerObjectID As Long

    Public Sub New(ByVal reply As Byte())
        If reply.Length < 4 Then
            If reply.Length > 0 Then ServiceCode = reply(0) And CByte(&H7F)
            Return
        End If
        ServiceCode = reply(0) And CByte(&H7F)
        GeneralStatus = reply(2)
        Dim index As Integer = 4
        For i As Integer = 0 To reply(3) - 1
            If index + 1 >= reply.Length Then Exit For
            AdditionalStatus.Add(BitConverter.ToUInt16(reply, index))
            index += 2
        Next
        For i As Integer = index To reply.Length - 1
            data.Add(reply(i))
        Next
    End Sub

End Class
