''' <summary>
''' Container for one AMS request and the symbols it reads or writes.
''' </summary>
Public Class TwinCATAMSRequest

    Public Property TransactionNumber As UInt16

    Public Property Responded As Boolean

    ''' <summary>
    ''' This is an enumerated long that resides in the Command Index Group of the AMS Request
    ''' </summary>
    ''' <value>Long value</value>
    ''' <returns>Long</returns>
    ''' <remarks>The command index group is used for processing ADS commands
    ''' and is written into the ADS Request Object.  The ADS Communication class
    ''' determines the command to send based on whether or not it is communicating
    ''' with a Beckhoff ADS Router or with the AMS/TCP port 48898 to connect to 
    ''' the virtual AMS router on the Beckhoff TwinCAT Enabled device.</remarks>
    Public Property CommandIndexGroup As Int64

    ''' <summary>
    ''' Holds information about the symbol that is being read or written from the PLC
    ''' </summary>
    ''' <remarks>
    ''' This object includes the value of the symbol, memory indexes, data pack sizes and more.
    ''' </remarks>
    Public Property SymbolInfo As List(Of TcAdsSymbolReadWrite) = New List(Of TcAdsSymbolReadWrite)

    ''' <summary>
    ''' Stores the response data that is returned from the device when the request completes.
    ''' </summary>
    ''' <remarks>This data typically requires parsing and processing according to the specific
    ''' driver and the request that has been made</remarks>
    Public Property Response As Common.PlcComEventArgs

    ''' <summary>
    ''' Leaves TransactionNumber at 0 and SymbolInfo as an empty list.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' The Integer is narrowed to UInt16, so any value outside 0 to 65535 throws OverflowException.
    ''' </summary>
    Sub New(ByVal transactionNumber As Integer)
        Me.TransactionNumber = transactionNumber
    End Sub

End Class
