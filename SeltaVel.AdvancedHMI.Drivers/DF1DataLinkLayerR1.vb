Imports SeltaVel.AdvancedHMI.Drivers.Common
Imports System.Threading
Imports System.IO

''' <summary>
''' Queues command packets, sends them one at a time on a background thread, waits for a reply
''' with the same transaction number, and retries or raises ComError when a send fails.
''' </summary>
Public Class DF1DataLinkLayerR1
    Implements IDisposable

    ''' <summary>Occurs with a data buffer has been received and parsed<para>If you use your data asynchronously, typically the data is passed back in a different thread. In this case, it is important that you synchronize with the calling thread to avoid any unexpected crashes.</para></summary>
    Public Event DataReceived As EventHandler(Of PlcComEventArgs)

    ''' <summary>Occurs when an error has occured with processing a com message.<para>This could be a failed write due to invalid address selection.</para></summary>
    Public Event ComError As EventHandler(Of PlcComErrorEventArgs)

#Region "Properties"

    Dim disposed As Boolean

    ''' <summary>Serial BaudRate</summary>
    Public Property BaudRate() As Integer
        Get
            Return TransportLayer.BaudRate
        End Get
        Set(value As Integer)
            TransportLayer.BaudRate = value
        End Set
    End Property

    ''' <summary>The Comm Port address</summary>
    Public Property ComPort() As String
        Get
            Return TransportLayer.ComPort
        End Get
        Set(value As String)
            TransportLayer.ComPort = value
        End Set
    End Property

    ''' <summary>Parity legal values None=0, Odd=1, Even=2, Mark=3, Space=4</summary>
    Public Property Parity() As System.IO.Ports.Parity
        Get
            Return TransportLayer.Parity
        End Get
        Set(value As System.IO.Ports.Parity)
            TransportLayer.Parity = value
        End Set
    End Property

    ''' <summary>Checksum type, Crc or Bcc</summary>
    Public Property ChecksumType() As DF1Transport.ChecksumOptions
        Get
            Return TransportLayer.ChecksumType
        End Get
        Set(value As DF1Transport.ChecksumOptions)
            TransportLayer.ChecksumType = value
        End Set
    End Property

    Private m_SourceNode As Integer
    ''' <summary>Source or our node address</summary>
    Public Property SourceNode() As Integer
        Get
            Return m_SourceNode
        End Get
        Set(value As Integer)
            m_SourceNode = value
        End Set
    End Property

    Private m_TargetNode As Integer
    ''' <summary>Target node address</summary>
    Public Property TargetNode() As Integer
        Get
            Return m_TargetNode
        End Get
        Set(value As Integer)
            m_TargetNode = value
        End Set
    End Property

    Private m_ConnectionCount As Integer
    ''' <summary>Used for handles and triggers when on during the connection process to see if we can make a connection</summary>
    Public Property ConnectionCount() As Integer
        Get
            Return m_ConnectionCount
        End Get
        Set(value As Integer)
            m_ConnectionCount = value
        End Set
    End Property

#End Region

#Region "Member Variables"

    ''' <summary>Wait SleepDelay ms between each byte being written to the serial port</summary>
    Private SleepDelay As Integer
    ''' <summary>Flag to tell of the current TNS matching response has been made</summary>
    Protected Responded(255) As Boolean
    ''' <summary>TNS of the message currently being send</summary>
    Private CurrentTNS As Integer
    ''' <summary>Object ID of the sender of the message currently being processed in the que</summary>
    Dim CurrentOwnerObjectID As Int64

    ''' <summary>Lock on the send que to prevent double entrys</summary>
    Private SendLock As New Object
    ''' <summary>Tickcount of the last response from the PLC</summary>
    Private LastResponseTick As Integer

    ''' <summary>A negative acknowledgement has been received from the plc</summary>
    Private NotAcknowledged As Boolean
    ''' <summary>An acknowledgement has been received from the plc</summary>
    Private Acknowledged As Boolean
    ''' <summary>The number of times to attempt to send a message if it is not acknowledged.</summary>
    Private MaxSendRetries As Integer = 2


    ''' <summary>The tickcount maximum to wait</summary>
    Private MaxTicks As Integer = 100

    ''' <summary>The que of items to send</summary>
    Private SendQue As New Queue(Of SendQuePacket)

    ''' <summary>Next Transaction Number</summary>
    Private NextTransactionNumber As Integer
    Private TNSLock As New Object

#End Region

#Region "New & Init"

    ''' <summary>
    ''' The handlers are attached here so that replies, ACKs and NAKs arriving for the first
    ''' send are already seen.
    ''' </summary>
    Public Sub New()
        TransportLayer = New DF1Transport
        AddHandler TransportLayer.DataReceived, AddressOf Transport_DataReceived
        AddHandler TransportLayer.NotAcknowledged, AddressOf PacketNotAcknowledged
        AddHandler TransportLayer.Acknowledged, AddressOf PacketAcknowledged
    End Sub

    ''' <summary>Flag, Signal thread to stop and stop the thread so the process will close properly</summary>
    Private StopThread As Boolean

    ''' <summary>Flag to indicate whether the thread has been started or not</summary>
    Private ThreadStarted As Boolean

    ''' <summary>Send Que Processor Thread</summary>
    Private SendQueueThread As New System.Threading.Thread(AddressOf SendQueProcessor)

    ''' <summary>Number of times this send has been retried after a failure.</summary>
    Private SendRetries As Integer

    ''' <summary>Tick count of the last time a write occured.</summary>
    Private LastWriteTick As Integer

    ''' <summary>Maximum number of times to retry this send</summary>
    Private MaxRetries As Integer = 2

    ''' <summary>Maximum time in ticks before we should consider it failed.</summary>
    Private MaxTimeOut As Integer = 100

    Private CloseSync As New Object

    ''' <summary>Dispose and dereference all objects</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>Close all links and dispose and deref all vars</summary>
    ''' <param name="disposing">Is true if this object is being disposed</param>
    Public Sub Dispose(disposing As Boolean)
        If disposing Then

            ' The send thread checks StopThread on each pass and clears ThreadStarted when it
            ' exits; the wait below gives it up to 500 x 10 ms = 5 s.
            StopThread = True
            disposed = True

            'Wait for thread to finish
            If SendQueueThread IsNot Nothing Then
                Dim i As Integer
                While i < 500 And ThreadStarted
                    i += 1
                    System.Threading.Thread.Sleep(10)
                End While
            End If

            System.Threading.Thread.Sleep(100)
            SendQueueThread = Nothing
            CloseCom()
            RemoveHandler TransportLayer.DataReceived, AddressOf Transport_DataReceived
            RemoveHandler TransportLayer.NotAcknowledged, AddressOf PacketNotAcknowledged

            TransportLayer.Dispose()
        End If
    End Sub

#End Region

#Region "COM"

    ''' <summary>The serial port protocol handler to use</summary>
    Private TransportLayer As DF1Transport

    ''' <summary>Handles the actual com recieved data event and parses it out to the specific packet it is responding to</summary>
    Private Sub Transport_DataReceived(sender As Object, e As Df1ComEventArgs)

        'Process the buffer and raise the event
        If e.StateObject.data.Length > 3 Then
            ' Responded is indexed by the low byte of the transaction number, so 9321 (&H2469)
            ' and 9577 (&H2569) share slot 105.
            Dim TNSIndex As Integer = e.StateObject.TransactionNumber And &HFF
            Responded(TNSIndex) = True

            Dim args As PlcComEventArgs
            ' The owner is taken from the packet currently at the head of the queue, not from
            ' the reply. CUShort throws for transaction numbers outside 0..65535.
            args = New PlcComEventArgs(e.StateObject.data, "", CUShort(e.StateObject.TransactionNumber), CurrentOwnerObjectID)
            onDataReceived(args)
        End If
    End Sub

    ''' <summary>Raises the Data Recieved Event</summary>
    ''' <param name="e">Com event args</param>
    Protected Overridable Sub onDataReceived(ByVal e As PlcComEventArgs)
        RaiseEvent DataReceived(Me, e)
    End Sub

    ''' <summary>Tries various baud rates and checksums to try to find out what the open line is communicating at</summary>
    ''' <returns>Returns 0 for success and a err code for a failure</returns>
    ''' <remarks>This code needs brush up but it works good and has been tested with real plc hardware.</remarks>
    Public Function DetectComSettings() As Integer
        ' Tries every baud rate and parity pair in the order listed. After an ENQ handshake
        ' succeeds, it tries a read with each checksum type. It stops as soon as one read is
        ' answered and returns 0 after the waits below are restored.
        Dim BaudRates As Integer() = {38400, 19200, 9600, 2400, 1200}
        Dim BaudIndex As Integer = 0
        Dim Parities As System.IO.Ports.Parity() = {IO.Ports.Parity.None, IO.Ports.Parity.Even}
        Dim ChecksumTypes As DF1Transport.ChecksumOptions() = {DF1Transport.ChecksumOptions.Crc, DF1Transport.ChecksumOptions.Bcc}
        Dim returncode As Integer = -1

        ' With MaxTimeOut = 0 and MaxRetries = 0, the send thread does not wait. Each probe is
        ' sent once, dequeued at once and reported through ComError with code -20. The reply
        ' is detected by the polling loop below instead.
        MaxTicks = 10
        MaxRetries = 0
        MaxTimeOut = 0


        'Use a random TNS for this
        Dim TNS As Byte = CByte(&H10 + (Environment.TickCount And &HF))

        While BaudIndex < BaudRates.Length And returncode <> 0
            Dim ParityIndex As Integer = 0
            While ParityIndex < Parities.Length And returncode <> 0
                ' The checksum is reset to the first option before each ENQ, so the handshake
                ' always runs with Crc.
                Dim ChecksumIndex As Integer = 0
                CloseCom()
                Me.BaudRate = BaudRates(BaudIndex)
                Me.Parity = Parities(ParityIndex)
                ChecksumType = ChecksumTypes(ChecksumIndex)
                returncode = SendENQ()

                If returncode = 0 Then
                    'Increase wait time
                    MaxTicks = 25

                    'handshake works now try a read operation
                    returncode = 99
                    While ChecksumIndex < ChecksumTypes.Length And returncode <> 0
                        ChecksumType = ChecksumTypes(ChecksumIndex)
                        TNS += CByte(1)
                        Responded(TNS) = False
                        Dim data As Byte() = {&H6, 0, TNS, &HFF, 0, &H41}
                        ' The packet is queued with transaction number 0, so the send thread
                        ' watches slot 0. Slot TNS is set only by Transport_DataReceived when
                        ' the reply arrives.
                        returncode = SendData(data, 0, 1)
                        Dim loops As Integer = 0
                        While Responded(TNS) = False And loops < MaxTicks
                            Thread.Sleep(20)
                            loops += 1
                        End While
                        If Responded(TNS) Then
                            returncode = 0
                            Exit While
                        End If
                        returncode = 99
                        MaxTicks += 1
                        ChecksumIndex += 1
                    End While
                End If
                ParityIndex += 1
            End While
            BaudIndex += 1
        End While

        ' These restore the normal waits: 100 x 10 ms, or about 1 s, per send, and up to 2
        ' sends per packet.
        MaxTimeOut = 100
        MaxTicks = 100
        If returncode <> 0 Then
            'Try to set the baudrate back to the default of 19.2K so our enq test every first access attempt
            'works.
            Me.BaudRate = 0
        End If
        MaxRetries = 2
        Return returncode
    End Function

#End Region


#Region "Que & Send"

    ''' <summary>Load the next transaction number. It us up to max tns in size and resets back to 1 with wrap around</summary>
    ''' <param name="max">Max value allowed for a transaction number</param>
    ''' <returns>The next transaction number that is allowed</returns>
    Public Function GetNextTransactionNumber(max As Integer) As Integer
        ' TNSLock is always taken before SendLock. SendData takes only SendLock, so the two
        ' cannot be taken in the opposite order.
        SyncLock TNSLock
            If NextTransactionNumber = 0 Then
                Dim r As New Random
                ' The first value is a random number in 9320..9446. Later calls add 1. Any max
                ' below 9320 sends the first call straight to 1.
                NextTransactionNumber = r.Next(127) + 9320
            Else
                NextTransactionNumber += 1
            End If


            If NextTransactionNumber > max Then
                NextTransactionNumber = 1
            End If

            Dim Found As Boolean
            While True
                SyncLock SendLock
                    ' Skips any number still held by a queued packet, so two packets in the
                    ' queue never share a number given out here.
                    For Each sp As SendQuePacket In SendQue
                        If sp.TransactionNumber = NextTransactionNumber Then
                            Found = True
                        End If
                    Next
                    If Found Then
                        NextTransactionNumber += 1
                        If NextTransactionNumber > max Then
                            NextTransactionNumber = 1
                        End If
                        Found = False
                    Else
                        Exit While
                    End If
                End SyncLock
            End While
            Return NextTransactionNumber
        End SyncLock
    End Function

    ''' <summary>Read the current send que and find out if the passed transaction number is already in the que</summary>
    ''' <param name="transactionNumber">Tag to findout if already in the que or not</param>
    ''' <param name="ownerObjectID">Object calling the code </param>
    ''' <returns>true if it is already in the que</returns>
    Public Function IsInQue(transactionNumber As Integer, ownerObjectID As Int64) As Boolean
        SyncLock SendLock
            Try
                For Each spq As SendQuePacket In SendQue
                    ' A match needs both the transaction number and the owner. The same number
                    ' from another owner does not count.
                    If spq.TransactionNumber = transactionNumber And spq.OwnerObjectID = ownerObjectID Then
                        Return True
                    End If
                Next
                Return False
            Catch ex As Exception
            End Try
        End SyncLock
    End Function

    ''' <summary>Sends data out the serial port</summary>
    ''' <param name="data">Data to send</param>
    ''' <param name="TNS">Transaction number of the packet</param>
    ''' <param name="OwnerObjectID">Handle of the object sending the packet</param>
    ''' <returns>The transaction number of the queued packet</returns>
    Public Function SendData(data As Byte(), TNS As Integer, OwnerObjectID As Int64) As Integer
        ' Nothing or an empty array is not queued, and the function returns 0.
        If data IsNot Nothing AndAlso data.Length > 0 Then
            'Push the data onto the que
            SyncLock SendLock
                Dim packet As New SendQuePacket
                packet.Data = data
                packet.OwnerObjectID = OwnerObjectID
                packet.TransactionNumber = TNS
                SendQue.Enqueue(packet)

                'Start the thread if it is not alive.
                If Not ThreadStarted And Not StopThread Then
                    Dim i As Integer
                    While i < 100 And Not ThreadStarted
                        Try
                            ' A Thread object cannot be started again after it ends, so a new
                            ' one is created when the old one is not alive.
                            If SendQueueThread Is Nothing OrElse Not SendQueueThread.IsAlive Then
                                SendQueueThread = New System.Threading.Thread(AddressOf SendQueProcessor)
                                SendQueueThread.Name = "SendQueProcessor"
                                ' A background thread does not keep the process running after
                                ' the main threads end.
                                SendQueueThread.IsBackground = True
                            End If
                            If Not SendQueueThread.IsAlive And Not ThreadStarted Then
                                SendQueueThread.Start()
                            End If

                        Catch ex As System.Threading.ThreadStateException
                            Using s As New StreamWriter("DriverErrorLog.log", True)
                                s.WriteLine("DLLSendData-" & ex.Message)
                                s.Close()
                            End Using
                        End Try

                        Thread.Sleep(100)
                        i += 1
                    End While
                End If

                Return packet.TransactionNumber
            End SyncLock
        End If
    End Function

    ''' <summary>This sub processes the send que on its own thread</summary>
    ''' <remarks></remarks>
    Private Sub SendQueProcessor()
        ' The packet stays at the head of the queue (Peek) until it succeeds or runs out of
        ' retries, so a retry resends the same bytes.
        ThreadStarted = True
        Dim currentPacket As SendQuePacket = Nothing
        While Not StopThread
            Try
                'Wait for an item to arrive in the send queue
                If SendQue.Count > 0 Then
                    SyncLock SendLock
                        currentPacket = SendQue.Peek()
                    End SyncLock
                    Dim data As Byte() = currentPacket.Data

                    If Not data Is Nothing Then
                        ' The slot is cleared before sending, so a reply left from an earlier
                        ' packet in the same slot does not end this wait.
                        Responded(currentPacket.TransactionNumber And &HFF) = False
                        ' PacketNotAcknowledged and Transport_DataReceived read CurrentTNS and
                        ' CurrentOwnerObjectID to tie events to the packet in flight.
                        CurrentTNS = currentPacket.TransactionNumber
                        CurrentOwnerObjectID = currentPacket.OwnerObjectID
                        'Send it
                        LastWriteTick = Environment.TickCount

                        'If we have had a sucessful response in the last 10 ms wait for the PLC to catchup.
                        If LastWriteTick - LastResponseTick <= 10 Then
                            Thread.Sleep(5)
                        End If

                        'Reset our acknowledgement flags
                        NotAcknowledged = False
                        Acknowledged = False

                        TransportLayer.SendPCCCPacket(data, m_TargetNode, m_SourceNode)

                        'Wait for response or do we always just fall through
                        Dim loops As Integer = 0
                        ' The wait ends on reply data or a NAK, since both set Responded, or
                        ' after MaxTimeOut x 10 ms.
                        While loops < MaxTimeOut And Responded(currentPacket.TransactionNumber And &HFF) = False
                            Thread.Sleep(10)
                            loops += 1
                        End While
                        'Otherwise dequeue
                        If NotAcknowledged Or loops >= MaxTimeOut Then
                            'Will only retry based upon maxRetries
                            SendRetries += 1
                            ' With MaxRetries = 2, a packet is sent at most twice before it is
                            ' dropped and ComError is raised: -5 for a NAK, -20 for no
                            ' response.
                            If SendRetries >= MaxRetries Then
                                SendRetries = 0
                                SyncLock SendLock
                                    SendQue.Dequeue()
                                End SyncLock
                                If NotAcknowledged Then
                                    RaiseEvent ComError(Me, New PlcComErrorEventArgs(-5, "Message send failure (NAKd)", CUShort(CurrentTNS), CurrentOwnerObjectID))
                                Else
                                    RaiseEvent ComError(Me, New PlcComErrorEventArgs(-20, "No Response from PLC", CUShort(CurrentTNS), CurrentOwnerObjectID))
                                End If

                                ' A NAK sets Responded, so this extra 200 ms pause follows
                                ' only a timeout.
                                If Not Responded(currentPacket.TransactionNumber And &HFF) Then
                                    Thread.Sleep(200)
                                End If
                            End If
                            'Debug Log File
                            Using s As New StreamWriter(".\DF1DriverErrorLog.log", True)
                                s.WriteLine(Date.Now & " - NAK=" & NotAcknowledged & ". i=" & loops & ". SendRetries=" & SendRetries & ". TNS=" & CurrentTNS)
                                s.Close()
                            End Using
                        Else
                            SendRetries = 0
                            'Process responses
                            SyncLock SendLock
                                SendQue.Dequeue()
                            End SyncLock
                        End If
                    Else
                        'Just Pop this packet off and return it
                        Try
                            SyncLock SendLock
                                SendQue.Dequeue()
                            End SyncLock
                        Catch ex As Exception
                            'someone else got to the que first
                        End Try
                    End If
                Else
                    'No packets in the que
                    Thread.Sleep(10)
                End If

            Catch ex As Exception
                Using s As New StreamWriter(".\DF1DriverErrorLog.log", True)
                    s.WriteLine(Date.Now & " - SendQueProcessor-" & ex.Message & ". SendQueCount=" & SendQue.Count)
                    s.Close()
                End Using
                ' The packet in flight is dropped after an exception if it still heads the queue,
                ' so the same packet cannot fail again on every pass.
                SyncLock SendLock
                    If SendQue.Count > 0 AndAlso SendQue.Peek() Is currentPacket Then SendQue.Dequeue()
                End SyncLock
            End Try
        End While
        ' StopThread is cleared on exit, so a later SendData can start a new send thread after
        ' CloseCom.
        ThreadStarted = False
        StopThread = False
    End Sub

    ''' <summary>
    ''' Marks the in-flight slot as answered, so the send loop stops waiting and counts the
    ''' attempt as failed.
    ''' </summary>
    Private Sub PacketNotAcknowledged(sender As Object, e As EventArgs)
        NotAcknowledged = True
        Responded(CurrentTNS And &HFF) = True
    End Sub

    ''' <summary>
    ''' Only reply data or a NAK ends the send wait. An ACK alone does not.
    ''' </summary>
    Private Sub PacketAcknowledged(sender As Object, e As EventArgs)
        Acknowledged = True
    End Sub

    ''' <summary>Close the current serial connection</summary>
    Public Sub CloseCom()
        'Signal our thread to stop
        If ThreadStarted Then
            StopThread = True
        End If

        SyncLock CloseSync
            TransportLayer.CloseConnection()
        End SyncLock

    End Sub

    ''' <summary>Sends an ENQ through the transport layer</summary>
    ''' <returns>The result code from the transport layer</returns>
    ''' <remarks></remarks>
    Public Function SendENQ() As Integer
        Return TransportLayer.SendENQ()
    End Function

#End Region

End Class
