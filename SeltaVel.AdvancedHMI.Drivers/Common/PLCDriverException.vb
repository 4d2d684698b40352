Namespace Common

    ''' <summary>
    ''' Raised by the drivers; ErrorCode carries the driver's or the device's error number.
    ''' </summary>
    Public Class PLCDriverException
        Inherits Exception

        Public ReadOnly Property ErrorCode As Integer

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal errorCode As Integer, ByVal message As String)
            MyBase.New(message)
            Me.ErrorCode = errorCode
        End Sub

    End Class

    Public Enum PLCDriverError As Integer
        Success = 0
    End Enum
End Namespace
