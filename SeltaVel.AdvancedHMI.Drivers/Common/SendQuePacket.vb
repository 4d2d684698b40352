Namespace Common

    ''' <summary>
    ''' One queued message of the serial send queues.
    ''' </summary>
    Public Class SendQuePacket
        Public Property Data As Byte()
        Public Property OwnerObjectID As Long
        Public Property TransactionNumber As Integer
    End Class
End Namespace
