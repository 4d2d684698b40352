' Moves Modbus RTU frames between callers and one serial port. SendData or SendRTUFrame queues a
' packet, and a background thread started on demand opens the port, writes the head of the queue
' and waits for the reply. It dequeues the packet after a success or after two failed tries.
' Replies arrive on the serial port's DataReceived event and are assembled byte by byte into a
' shared buffer under LockObject, then checked against their CRC and passed on as DataReceived or
' ComError events tagged with the current transaction number and owner. The sender and receiver
' coordinate through the ResponseReceived and ChecksumFailed flags, while ThreadStarted and
' StopThread govern the thread's life. BaudRate must be set before the first send, because opening
' the port fails while it is 0.
Imports System.IO.Ports
Imports SeltaVel.AdvancedHMI.Drivers.Common

Imports System.Threading
Imports System.Collections.Concurrent

Namespace ModbusRTU
''' <summary>
''' This class handles the serial driver layer for Modbus RTU protocol and provides STA for instance of serial port.
''' </summary>
Public Class ModbusRTUDataLinkLayer
    Implements IDisposable

    ''' <summary>
    ''' Set by Dispose; after that, SendData throws instead of queuing.
    ''' </summary>
    Private disposed As Boolean

    Public Event DataReceived As EventHandler(Of PlcComEventArgs)
    Public Event ComError As EventHandler(Of PlcComEventArgs)
    Public Event ConnectionEstablished As EventHandler
    ''' <summary>
    ''' Guards ReceivedDataPacket, which the receive handler appends to and the send thread clears
    ''' before each write.
    ''' </summary>
    Private LockObject As Object = New Object
    ''' <summary>
    ''' Serializes SendData and IsInQue; SendData can hold it for up to 10 seconds while waiting for
    ''' the send thread to start.
    ''' </summary>
    Private SendLock As Object = New Object
    ''' <summary>
    ''' Declared WithEvents so the DataReceived and ErrorReceived handlers follow whatever port
    ''' object is assigned, including the new one OpenCom creates after CloseCom set the field to
    ''' Nothing.
    ''' </summary>
    Private WithEvents SerialPort As New SerialPort

    ''' <summary>
    ''' Set by the receive handler once a complete reply or an exception reply is seen; the send
    ''' thread clears it before each write and polls it.
    ''' </summary>
    Private ResponseReceived As Boolean
    ''' <summary>
    ''' Set when a complete reply's CRC does not match; it ends the send thread's wait and counts as
    ''' a failed try.
    ''' </summary>
    Private ChecksumFailed As Boolean
    ''' <summary>
    ''' Poll interval in milliseconds for the reply wait: one character time rounded up, computed in
    ''' OpenCom.
    ''' </summary>
    Private SleepTime As Integer
    ''' <summary>
    ''' Transaction number and owner of the packet being sent, copied into every event raised for
    ''' its reply.
    ''' </summary>
    Private CurrentTransactionID As Integer
    Private CurrentOwnerObjectID As Int64

    Private m_BaudRate As Integer
    ''' <summary>
    ''' BAUD Rate of serial port.  This is recalculated in the OpenCom.
    ''' </summary>
    Public Property BaudRate As Integer
        Get
            Return m_BaudRate
        End Get
        Set(ByVal value As Integer)
            ' A changed rate closes the port so the next OpenCom applies it; a value of 0 makes
            ' OpenCom throw.
            If value <> m_BaudRate Then
                CloseCom()
            End If
            m_BaudRate = value
        End Set
    End Property

    Private m_PortName As String = "COM1"
    ''' <summary>
    ''' Port Name for connecting PLC
    ''' </summary>
    Public Property PortName As String
        Get
            Return m_PortName
        End Get
        Set(ByVal value As String)
            ' Changing the name closes the port, but Parity, DataBits and StopBits do not, so
            ' those take effect only the next time the port is opened.
            If value <> m_PortName Then
                CloseCom()
            End If
            m_PortName = value
        End Set
    End Property

    Private m_Parity As Parity = Parity.Even
    ''' <summary>
    ''' Modbus RTU Parity.  Default based on standard is Parity.Even
    ''' </summary>
    Public Property Parity As Parity
        Get
            Return m_Parity
        End Get
        Set(ByVal value As Parity)
            m_Parity = value
        End Set
    End Property

    Private m_DataBits As Integer = 8
    ''' <summary>
    ''' Number of Data Bits.  The default is 8, which RTU frames need; 7 or 8 are the possible
    ''' </summary>
    Public Property DataBits As Integer
        Get
            Return m_DataBits
        End Get
        Set(ByVal value As Integer)
            m_DataBits = value
        End Set
    End Property


    Private m_StopBits As StopBits = StopBits.Two
    Public Property StopBits As StopBits
        Get
            Return m_StopBits
        End Get
        Set(ByVal value As StopBits)
            m_StopBits = value
        End Set
    End Property

    Private m_MyNode As Integer
    Public Property MyNode As Integer
        Get
            Return m_MyNode
        End Get
        Set(ByVal value As Integer)
            m_MyNode = value
        End Set
    End Property

    Private m_StationAddress As Byte
    Public Property StationAddress As Byte
        Get
            Return m_StationAddress
        End Get
        Set(ByVal value As Byte)
            m_StationAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Includes the packet currently being sent, since it stays in the queue until it is finished.
    ''' </summary>
    Public ReadOnly Property SendQueDepth As Integer
        Get
            Return SendQue.Count
        End Get
    End Property

    Private m_ConnectionCount As Integer

    Public Property ConnectionCount As Integer
        Get
            Return m_ConnectionCount
        End Get
        Set(ByVal value As Integer)
            m_ConnectionCount = value
        End Set
    End Property

    ''' <summary>
    ''' Bytes of the reply being assembled; the send thread clears it just before each request is
    ''' written.
    ''' </summary>
    Private ReceivedDataPacket As New List(Of Byte)
    ''' <summary>
    ''' Ticks of the last byte arrival, used to keep the silent gap before the next write.
    ''' </summary>
    Private LastResponseTick As Int64
    Private OpenSync As New Object

    ''' <summary>
    ''' Construct new layer.
    ''' </summary>
    Public Sub New()
        ' Outside a base path containing "Visual Studio", construction fails unless both control
        ' DLLs sit in the application's base directory.
        If AppDomain.CurrentDomain.BaseDirectory.IndexOf("Visual Studio") < 0 Then 'Only raise the error if we aren't in development mode
            Dim Dir As String = AppDomain.CurrentDomain.BaseDirectory
            If Not (IO.File.Exists(Dir & "AdvancedHMIControls.dll") AndAlso
                    IO.File.Exists(Dir & "SeltaVel.AdvancedHMI.Controls.dll")) Then
                Dim Part As String = "com"
                Throw New Exception("In" & Part & "plete Solution. " & AppDomain.CurrentDomain.BaseDirectory)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Constructor for com layer
    ''' </summary>
    ''' <param name="portname">String.  Port name for the DataLinkLayer to load.</param>
    Public Sub New(ByVal portname As String)
        Me.New()
        Me.PortName = portname
    End Sub

    ''' <summary>
    ''' Dispose of current resources
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Any exception from the cleanup is swallowed.
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)
        Dim timeout As Integer
        If disposing Then
            ' Asks the send thread to leave its loop, then waits up to 500 times 10 ms (5 seconds)
            ' for it to clear ThreadStarted before closing the port.
            StopThread = True
            disposed = True
            If SendQueueThread IsNot Nothing Then
                Do While timeout < 500 And ThreadStarted
                    timeout += 1
                    Thread.Sleep(10)
                Loop
            End If
            Thread.Sleep(100)
            SendQueueThread = Nothing
            CloseCom()
        End If

    End Sub

    Private Sub SerialPort_DataReceived(sender As Object, e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort.DataReceived
        Dim ExpectedPacketLength As Integer
        Dim ChecksumActual As Integer
        ' The send thread polls the flags set here without taking this lock, and the event
        ' handlers raised below run on the serial port's event thread while the lock is held.
        SyncLock LockObject
            Dim bytesToRead As Integer = SerialPort.BytesToRead()
            Dim buffer(bytesToRead - 1) As Byte
            bytesToRead = SerialPort.Read(buffer, 0, bytesToRead)
            LastResponseTick = DateTime.Now.Ticks
            For count As Integer = 0 To bytesToRead - 1
                ReceivedDataPacket.Add(buffer(count))

                'Test for exception code or 
                If ReceivedDataPacket.Count >= 4 Then

                    ' Codes below 128 are normal replies; a set high bit marks an exception reply.
                    If ReceivedDataPacket(1) < 128 Then
                        'Standard read code, calculate the length of the complete message
                        Select Case ReceivedDataPacket(1) And &H7F
                            Case 1, 2, 3, 4, 12, 17, 20, 21, 23
                                ' Byte 2 is the data byte count, to which are added the address,
                                ' function code, count byte and two CRC bytes; reading two holding
                                ' registers gives a count of 4 and a 9-byte frame.
                                ExpectedPacketLength = ReceivedDataPacket(2) + 5
                            Case 5, 6, 11, 15, 16
                                ' These replies have a fixed length of 8 bytes whatever their
                                ' content.
                                ExpectedPacketLength = 8
                            Case 7
                                ExpectedPacketLength = 5
                            Case 22
                                ExpectedPacketLength = 10
                            Case Else
                                ExpectedPacketLength = ReceivedDataPacket(2) + 5
                        End Select
                        ' Once enough bytes are in, the CRC is read low byte first from the last
                        ' two bytes and compared with one computed over everything before them.
                        If ReceivedDataPacket.Count >= ExpectedPacketLength Then
                            ChecksumActual = ReceivedDataPacket(ReceivedDataPacket.Count - 2) + ReceivedDataPacket(ReceivedDataPacket.Count - 1) * 256
                            Dim tempList(0 To ReceivedDataPacket.Count - 3) As Byte
                            ReceivedDataPacket.CopyTo(0, tempList, 0, tempList.Length)
                            ' Set even on a CRC mismatch so the send thread stops waiting;
                            ' ChecksumFailed, set just after on a mismatch, then marks the try as
                            ' failed.
                            ResponseReceived = True
                            Dim checksumCalc As Integer = Checksum.CalculateCRC16(tempList)
                            If checksumCalc = ChecksumActual Then
                                ' Only the frame without its two CRC bytes is passed on.
                                ProcessReceivedData(tempList)
                            Else
                                ChecksumFailed = True
                            End If
                        End If
                    ElseIf ReceivedDataPacket.Count = 4 Then
                        ' Exception replies are reported once, when the first 4 bytes are in,
                        ' without waiting for the CRC bytes.
                        OnComError(New PlcComEventArgs(ReceivedDataPacket(2), ModbusUtilities.DecodeMessage(ReceivedDataPacket(2)) & " - " & ReceivedDataPacket(2), CType(CurrentTransactionID, UInt16), CurrentOwnerObjectID))
                        ' Clearing the wait this way makes the send thread treat the exception
                        ' reply as a completed exchange and dequeue the packet.
                        ResponseReceived = True
                    End If


                End If

            Next
        End SyncLock
    End Sub

    Private Sub ProcessReceivedData(ByVal data() As Byte)
        ' Chooses between a data event and an error event by the function code's high bit and the
        ' ChecksumFailed flag; error events carry the function code itself, or -99 for a bad CRC.
        If data(1) < 128 And Not ChecksumFailed Then
            Dim args As New PlcComEventArgs(data, "", CType(CurrentTransactionID, UInt16), CurrentOwnerObjectID)
            OnDataReceived(args)
        Else
            If Not ChecksumFailed Then
                OnComError(New PlcComEventArgs(data(1), "Modbus Error Code " & data(1), CType(CurrentTransactionID, UInt16), CurrentOwnerObjectID))
                ResponseReceived = True
            Else
                OnComError(New PlcComEventArgs(-99, "Bad Checksum", CType(CurrentTransactionID, UInt16), CurrentOwnerObjectID))
                ResponseReceived = True
            End If
        End If
    End Sub

    Protected Overridable Sub OnDataReceived(ByVal e As PlcComEventArgs)
        RaiseEvent DataReceived(Me, e)
    End Sub

    Protected Overridable Sub OnComError(ByVal e As PlcComEventArgs)
        RaiseEvent ComError(Me, e)
    End Sub
    Protected Overridable Sub OnConnectionEstablished(ByVal e As EventArgs)
        RaiseEvent ConnectionEstablished(Me, e)
    End Sub

    Private Sub SerialPort_ErrorReceived(sender As Object, e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles SerialPort.ErrorReceived
        ' Only framing errors discard pending input; bytes already collected in ReceivedDataPacket
        ' stay until the next write clears them.
        If e.EventType = SerialError.Frame Then ' This control character gets sent by some ethernet converters.
            SerialPort.DiscardInBuffer()
        End If
    End Sub

    ''' <summary>
    ''' Open Comport
    ''' </summary>
    ''' <returns>Integer.  0 if O.K.  Throws an exception if the port cannot be opened.</returns>
    Public Function OpenCom() As Integer
        ' OpenSync keeps two threads from configuring and opening the port at the same time.
        SyncLock OpenSync
            If SerialPort Is Nothing Then
                ' Recreates the port after CloseCom set it to Nothing; assigning the WithEvents
                ' field rewires the handlers.
                SerialPort = New SerialPort
            End If
            If Not SerialPort.IsOpen Then
                If m_BaudRate > 0 Then
                    Try
                        SerialPort.BaudRate = m_BaudRate
                        SerialPort.PortName = m_PortName
                        SerialPort.Parity = Me.m_Parity
                        SerialPort.DataBits = Me.m_DataBits
                        SerialPort.StopBits = Me.m_StopBits
                        ' Raises DataReceived as soon as a single byte is available, so frames are
                        ' assembled incrementally.
                        SerialPort.ReceivedBytesThreshold = 1
                        ' Computes 3.5 character times in 100-ns ticks, counting a start bit, the
                        ' data bits, the StopBits enum's numeric value and one more bit. At 9600
                        ' baud with 8 data bits and StopBits.Two: 3.5 × 12 / 9600 = 4.375 ms =
                        ' 43750 ticks.
                        InterPacketDelay = (3.5 * (1.0 + m_DataBits + Me.m_StopBits + 1.0) / m_BaudRate) * 1000 * 10000
                        ' Dividing by 35000 turns the delay back into one character time in
                        ' milliseconds, rounded up: 43750 / 35000 = 1.25, so 2 ms.
                        SleepTime = Math.Ceiling(InterPacketDelay / 35000)
                        SerialPort.Open()
                    Catch ex As Exception
                        If SerialPort.IsOpen Then
                            SerialPort.Close()
                        End If
                        ' Any failure is rethrown as a PLCDriverException naming the port.
                        Throw New PLCDriverException("Failed To Open " & SerialPort.PortName & ". " & ex.Message)
                    End Try
                Else
                    Throw New Exception("Baud Rate Connot be 0")
                End If
                ' Drops bytes received before any request was sent.
                SerialPort.DiscardInBuffer()
            End If
            ' Raised on every call, even when the port was already open.
            OnConnectionEstablished(EventArgs.Empty)
            Return 0
        End SyncLock
    End Function


    ''' <summary>
    ''' Packets stay here while in flight; the send thread peeks and dequeues only when done, so
    ''' GetNextTransactionNumber and IsInQue also see the packet being sent.
    ''' </summary>
    Private SendQue As New ConcurrentQueue(Of SendQuePacket)
    Private NextTransactionNumber As Integer
    Private GetNumberLock As New Object
    ''' <summary>
    ''' SendData replaces this with a fresh thread whenever it is Nothing or not alive.
    ''' </summary>
    Private SendQueueThread As Thread = New Threading.Thread(AddressOf SendQueProcessor)
    Private CloseSync As New Object
    ''' <summary>
    ''' Get the next unused transaction number less that Max.
    ''' </summary>
    Public Function GetNextTransactionNumber(ByVal max As Integer) As Integer
        Dim TransactionNumberInUse As Boolean
        SyncLock GetNumberLock
            Do
                ' Steps forward, wrapping to 0 after max, and skips any number a queued packet
                ' still holds; with max 255, the candidate after 255 is 0.
                NextTransactionNumber += 1
                If NextTransactionNumber > max Then
                    NextTransactionNumber = 0
                End If
                TransactionNumberInUse = False
                For Each Packet As SendQuePacket In SendQue
                    If Packet.TransactionNumber = NextTransactionNumber Then
                        TransactionNumberInUse = True
                        Exit For
                    End If
                Next

            Loop While TransactionNumberInUse
        End SyncLock
        Return NextTransactionNumber
    End Function

    Public Function IsInQue(ByVal transactionNumber As Integer, ByVal ownerObjectID As Long) As Boolean
        SyncLock SendLock
            Try
                ' Both transaction number and owner must match, so the same number queued by
                ' another owner does not count.
                For Each Packet As SendQuePacket In SendQue
                    If Packet.TransactionNumber = transactionNumber And Packet.OwnerObjectID = ownerObjectID Then
                        Return True
                    End If
                Next
                Return False
            Catch ex As Exception
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Send packets formed as an RTU frame
    ''' </summary>
    ''' <param name="RTUPacket"></param>
    ''' <param name="ownerObjectID"></param>
    Public Function SendRTUFrame(ByVal RTUPacket As ModbusRTUFrame, ByVal ownerObjectID As Int64) As Integer
        Dim sData As New SendQuePacket
        ' The queue's transaction number comes from the PDU's TransactionID, so replies and errors
        ' for this frame are tagged with it.
        sData.Data = RTUPacket.GetByteStream()
        sData.OwnerObjectID = ownerObjectID
        sData.TransactionNumber = RTUPacket.PDU.TransactionID
        Return SendData(sData)
    End Function

    ''' <summary>
    ''' Generic function to put data in the que(s) to get it transmitted to the host/serial port.
    ''' </summary>
    ''' <param name="packet">SendQuePacket</param>
    Public Function SendData(ByVal packet As SendQuePacket) As Integer
        Dim timeout As Integer
        If disposed Then
            Throw New PLCDriverException("ModbusRTU DLL is disposed")
        End If
        ' Null or empty data is not queued, and the function then returns 0.
        If packet.Data IsNot Nothing AndAlso packet.Data.Length > 0 Then
            SyncLock SendLock
                SendQue.Enqueue(packet)
                ' Starts the send thread only when none is running and no stop is pending, then
                ' waits up to 100 × 100 ms (10 seconds) for it to set ThreadStarted.
                If Not ThreadStarted And Not StopThread Then
                    Do While timeout < 100 And Not ThreadStarted And Not StopThread 'Wait up to 10 seconds for the thread to start
                        Try
                            If Me.SendQueueThread Is Nothing OrElse Not Me.SendQueueThread.IsAlive Then
                                SendQueueThread = New Thread(AddressOf SendQueProcessor)
                                SendQueueThread.Name = "SendQueProcessor"
                                SendQueueThread.IsBackground = True
                            End If
                            If Not SendQueueThread.IsAlive() And Not ThreadStarted Then
                                SendQueueThread.Start()
                            End If
                        Catch ex As Threading.ThreadStateException
                            ' A relative path, so the log lands in the current working directory.
                            Using sw As New IO.StreamWriter("DriverErrorLog.log", True)
                                sw.WriteLine("DLLSendData-" & ex.Message) ' If SendQueueThread is not valid, it should be in an error condition but it is still running
                                sw.Close()
                            End Using
                        End Try
                        Thread.Sleep(100)
                        timeout += 1
                    Loop
                End If
                ' Returns the caller's own TransactionNumber, not a newly assigned one.
                Return packet.TransactionNumber
            End SyncLock
        End If
    End Function


    ''' <summary>
    ''' Counts failed tries of the head packet; reaching 2 drops the packet with an error and resets
    ''' the count.
    ''' </summary>
    Private SendRetries As Integer
    ''' <summary>
    ''' Minimum quiet time in ticks between the last received byte and the next write, set in
    ''' OpenCom.
    ''' </summary>
    Private InterPacketDelay As Int64
    Private LastWriteTick As Int64
    Private ElapsedTime As Int64
    ''' <summary>
    ''' Set by the send thread as it starts and cleared when it exits; SendData and Dispose wait on
    ''' it.
    ''' </summary>
    Private ThreadStarted As Boolean
    ''' <summary>
    ''' Process messages in the send que.  This function actually sends the data.
    ''' </summary>
    Private Sub SendQueProcessor()
        Dim SendLoopCounter As Integer
        Dim timeout As Integer
        ' Set first so that SendData's start-up wait ends even if opening the port fails below.
        ThreadStarted = True
        Dim currentPacket As SendQuePacket = Nothing
        If SerialPort Is Nothing OrElse Not SerialPort.IsOpen Then
            Dim ReturnCode As Integer
            Try
                ' A failed open reports an error tagged with the head packet and ends the thread;
                ' the packet stays queued until the next SendData starts a thread again.
                ReturnCode = OpenCom()
            Catch ex As Exception
                Dim ComError As New PlcComEventArgs(-1, ex.Message)
                If SendQue.Count > 0 Then
                    Dim Que As SendQuePacket = Nothing
                    SendQue.TryPeek(Que)
                    ComError = New PlcComEventArgs(-1, ex.Message, CType(Que.TransactionNumber, UInt16), Que.OwnerObjectID)
                Else
                    ComError = New PlcComEventArgs(-1, ex.Message)
                End If
                OnComError(ComError)
                ' Both flags are cleared, so the next SendData starts a new thread.
                ThreadStarted = False
                StopThread = False
                Exit Sub
            End Try

            If ReturnCode <> 0 Then
                CloseCom()
                ThreadStarted = False
                StopThread = False
                Exit Sub
            End If
        End If

        Do While Not StopThread
            Try
                If SendQue.Count > 0 Then
                    ' Peeks rather than dequeues, so the packet stays queued until its reply
                    ' arrives or its final failure is reported.
                    SendQue.TryPeek(currentPacket)
                    If currentPacket IsNot Nothing AndAlso currentPacket.Data IsNot Nothing Then
                        CurrentTransactionID = currentPacket.TransactionNumber
                        CurrentOwnerObjectID = currentPacket.OwnerObjectID
                        LastWriteTick = DateTime.Now.Ticks
                        ElapsedTime = LastWriteTick - LastResponseTick

                        ' Sleeps out the rest of the gap since the last received byte; with 43750
                        ' ticks needed and 10000 elapsed, it waits ceil(33750 / 10000) = 4 ms.
                        If ElapsedTime < InterPacketDelay Then
                            System.Threading.Thread.Sleep(Math.Ceiling((InterPacketDelay - ElapsedTime) / TimeSpan.TicksPerMillisecond))
                        End If
                        ' Cleared before writing so the reply is assembled from an empty buffer
                        ' and the flags reflect only this request. The receive thread appends
                        ' under the same lock.
                        SyncLock LockObject
                            ReceivedDataPacket.Clear()
                        End SyncLock
                        ChecksumFailed = False
                        ResponseReceived = False
                        SerialPort.Write(currentPacket.Data, 0, currentPacket.Data.Length)
                        SendLoopCounter = 0
                        ' Waits up to 1500 polls for the first reply byte; once any byte appears,
                        ' the count restarts with a limit of 600 for the rest. With a SleepTime of
                        ' 2, that is at least about 3 s and 1.2 s.
                        timeout = 1500
                        Do While SendLoopCounter < timeout And (Not ResponseReceived And Not ChecksumFailed)
                            Thread.Sleep(SleepTime)
                            If timeout = 1500 AndAlso ReceivedDataPacket.Count > 0 Then
                                SendLoopCounter = 0
                                timeout = 600
                            End If
                            SendLoopCounter += 1
                        Loop
                        ' A missing reply, bad CRC or timeout leaves the packet queued for one
                        ' more write; the second failure drops it and reports -5 for a bad CRC or
                        ' -20 for no reply.
                        If Not ResponseReceived Or ChecksumFailed Or SendLoopCounter >= timeout Then
                            SendRetries += 1
                            If SendRetries >= 2 Then
                                SendRetries = 0
                                SendQue.TryDequeue(currentPacket)
                                If ChecksumFailed Then
                                    OnComError(New PlcComEventArgs(-5, "Message send failure", CType(CurrentTransactionID, UInt16), CurrentOwnerObjectID))

                                Else
                                    OnComError(New PlcComEventArgs(-20, "No Response from PLC", CType(CurrentTransactionID, UInt16), CurrentOwnerObjectID))
                                End If
                            End If
                        Else
                            ' Success clears the retry count and removes the packet.
                            SendRetries = 0
                            SendQue.TryDequeue(currentPacket)
                        End If
                    Else
                        ' A head packet without data is dropped without being sent.
                        SendQue.TryDequeue(currentPacket)
                    End If
                Else
                    ' Idles 5 ms between checks while the queue is empty.
                    Thread.Sleep(5)
                End If

            Catch ex As InvalidOperationException
                ' When the port is closed or gone, up to 100 queued packets are discarded without
                ' events and the port is reopened.
                If SerialPort Is Nothing OrElse Not SerialPort.IsOpen Then
                    Dim Counter As Integer
                    Try
                        Do Until SendQue.IsEmpty Or Counter >= 100
                            SendQue.TryDequeue(currentPacket)
                            Counter += 1
                        Loop
                        OpenCom()
                    Catch ex2 As Exception
                        OnComError(New PlcComEventArgs(0, ex2.Message))
                    End Try
                End If
            Catch ex As Exception
                ' Any other error is logged and the head packet is dropped, so one packet cannot
                ' stall the queue.
                Using sw As New IO.StreamWriter("DriverErrorLog.log", True)
                    sw.WriteLine("SendQueProcessor-" & ex.Message)
                    sw.Close()
                End Using
                SendQue.TryDequeue(currentPacket)
            End Try
        Loop
        ' Clearing both flags lets the next SendData start a fresh thread.
        ThreadStarted = False 'This should not be needed but the ThreadStarted flag still seems to lock up on occasion.  It needs to be researched further
        StopThread = False
    End Sub

    Private StopThread As Boolean
    Public Sub CloseCom()
        ' StopThread is raised only while a thread is running, so a stale stop request cannot
        ' block the next thread from starting.
        If ThreadStarted Then
            StopThread = True
        End If
        SyncLock CloseSync
            ' The port object is disposed and set to Nothing; OpenCom creates a new one on the
            ' next open.
            If SerialPort IsNot Nothing AndAlso SerialPort.IsOpen Then
                SerialPort.DiscardInBuffer()
                SerialPort.Close()
                SerialPort.Dispose()
                SerialPort = Nothing
            End If
        End SyncLock
    End Sub

End Class
End Namespace
