Namespace Common

    ''' <summary>
    ''' Carries a reply's bytes, or an error, to the caller together with the transaction number
    ''' and the owner of the request. The error forms leave RawData an empty array.
    ''' </summary>
    Public Class PlcComEventArgs
        Inherits EventArgs

        Public Property RawData As Byte() = New Byte() {}
        Public Property ErrorId As Integer
        Public Property ErrorMessage As String = ""
        Public ReadOnly Property TransactionNumber As Integer
        Public ReadOnly Property OwnerObjectID As Long

        Public Sub New(ByVal rawData As Byte(), ByVal plcAddress As String, ByVal transactionNumber As UInt16, ByVal ownerObjectID As Long)
            Me.RawData = rawData
            Me.TransactionNumber = transactionNumber
            Me.OwnerObjectID = ownerObjectID
        End Sub

        Public Sub New(ByVal rawData As Byte(), ByVal plcAddress As String, ByVal transactionNumber As UInt16)
            Me.New(rawData, plcAddress, transactionNumber, 0)
        End Sub

        Public Sub New(ByVal errorId As Integer, ByVal errorMessage As String)
            Me.New(errorId, errorMessage, 0, 0)
        End Sub

        Public Sub New(ByVal errorId As Integer, ByVal errorMessage As String, ByVal transactionNumber As UInt16)
            Me.New(errorId, errorMessage, transactionNumber, 0)
        End Sub

        Public Sub New(ByVal errorId As Integer, ByVal errorMessage As String, ByVal transactionNumber As UInt16, ByVal ownerObjectID As Long)
            Me.ErrorId = errorId
            Me.ErrorMessage = errorMessage
            Me.TransactionNumber = transactionNumber
            Me.OwnerObjectID = ownerObjectID
        End Sub

    End Class

    ''' <summary>
    ''' The error form raised through ComError by the DF1 layer.
    ''' </summary>
    Public Class PlcComErrorEventArgs
        Inherits PlcComEventArgs

        Public Sub New(ByVal errorId As Integer, ByVal errorMessage As String, ByVal transactionNumber As UInt16, ByVal ownerObjectID As Long)
            MyBase.New(errorId, errorMessage, transactionNumber, ownerObjectID)
        End Sub

    End Class
End Namespace
