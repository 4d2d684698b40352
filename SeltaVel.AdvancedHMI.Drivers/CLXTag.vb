''' <summary>
''' Plain holder pairing a tag name with its type code, element count, instance and bit number.
''' </summary>
Public Class CLXTag
    Public Property TagName As String
    Public Property AbbreviatedType As UInt32
    Public Property ArrayElements As UInt16
    Public Property Instance As UInt16
    Public Property BitNumber As Integer
End Class
