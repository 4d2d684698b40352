''' <summary>
''' Implementers turn themselves into bytes and carry an owner ID and a transaction number.
''' </summary>
Public Interface IStreamable
    Property OwnerObjectID() As Int64
    Property TransactionNumber() As Int32

    Function GetBytes() As Byte()

End Interface
