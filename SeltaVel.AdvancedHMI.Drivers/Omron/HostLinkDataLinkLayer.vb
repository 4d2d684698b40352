' Drives a serial link to a PLC. Callers queue frames with SendData or SendFinsFrame, and a
' background thread started on the first queued frame opens the port and writes each frame in
' turn. The serial DataReceived handler collects reply bytes from '@' to a carriage return, checks
' the two-character checksum, and raises DataReceived or ComError. The sending and receiving
' threads coordinate through shared flags: NotReady stays set until a complete valid reply
' arrives, DelimiterReceived and ChecksumFailed acknowledge each chunk, and ResponseWaitTicks
' counts 15 ms waits that the receiver zeroes on partial replies. Changing PortName or BaudRate
' closes the port so the next send reopens it with the new values.
#Region "ChangeLog"
#End Region

Option Strict On
Imports System
Imports System.IO.Ports
Imports System.Threading
Imports SeltaVel.AdvancedHMI.Drivers.Common

Namespace Omron
    Public Class HostLinkDataLinkLayer
        Implements IDisposable

#Region "Decoding Layer events"
        ' Define an event to signal the arrival of a new packet.
        Public Event DataReceived As EventHandler(Of PlcComEventArgs)
        ''' <summary>
        ''' Raised with the reply's end code for a nonzero end code, or with -1 (checksum failures),
        ''' -2 (no response) or -3 (reopen failure) from the send thread, or 0 for malformed
        ''' packets.
        ''' </summary>
        Public Event ComError As EventHandler(Of PlcComEventArgs)
        ''' <summary>
        ''' Raised after each intermediate or final chunk of a split frame is written, before its
        ''' acknowledgement is awaited.
        ''' </summary>
        Public Event PartialPacketSent As EventHandler
        ''' <summary>
        ''' Raised after an intermediate reply chunk is stored and a carriage return is sent back to
        ''' request the next chunk.
        ''' </summary>
        Public Event PartialPacketReceived As EventHandler
#End Region

#Region "Com Port Routines"
        Private WithEvents SerialPort As SerialPort
        ''' <summary>
        ''' Its callback clears NotReady and pauses itself; the receive path pauses it when a packet
        ''' closes, and its presence gates the reply wait in SendQueProcessor.
        ''' </summary>
        Private WithEvents InterPacketDelay As New RestartableTimer(AddressOf InterPacketDelay_Elapsed)
        ''' <summary>
        ''' Copied from the frame being sent so that replies without the FA header can be tagged
        ''' with the request that caused them.
        ''' </summary>
        Private ActiveTNS As UInt16
        Private ActiveObjectID As Long

        ''' <summary>
        ''' Set by any carriage return byte, even outside a packet; the chunked send loop treats it
        ''' as acknowledgement of the chunk just written.
        ''' </summary>
        Private DelimiterReceived As Boolean

        Public Sub New()
#Region "Version Check for AdvancedHMI"
            Dim DriverPath As String
            ' When the base directory path does not contain the checked text, both control
            ' assemblies must sit in that directory or construction fails.
            If AppDomain.CurrentDomain.BaseDirectory.IndexOf("Visual Studio") < 0 Then
                DriverPath = AppDomain.CurrentDomain.BaseDirectory
                If Not (System.IO.File.Exists(DriverPath & "AdvancedHMIControls.dll") _
                    AndAlso System.IO.File.Exists(DriverPath & "SeltaVel.AdvancedHMI.Controls.dll")) Then
                    Dim Incomplete As String = "com"
                    ' The message names the base directory so the missing assemblies can be
                    ' located.
                    Throw New System.Exception("In" & Incomplete & "plete Solution. " & AppDomain.CurrentDomain.BaseDirectory)
                End If
            End If
#End Region
        End Sub
        Public Sub New(ByVal portname As String)
            ' Chaining to the parameterless constructor makes the assembly check run before the
            ' port name is stored.
            Me.New()
            Me.PortName = portname
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                ' Dispose of the managed and unmanaged resources used.
                Dispose(True)

                ' Tell the CLR that Dispose was called and object finalization is not necessary.
                GC.SuppressFinalize(Me)
            Catch ex As Exception
                ' Dispose failures are appended to a log file in the current working directory
                ' rather than thrown to the caller.
                Dim Writer As New System.IO.StreamWriter("DriverErrorLog.log", True)
                Writer.WriteLine("DLLDispose-" & ex.Message)
                Writer.Close()
            End Try
        End Sub

        Public Sub Dispose(ByVal disposing As Boolean)
            ' Are we explicitly disposing this object?
            If disposing Then
                ' StopThread ends the send loop; the wait below gives the thread up to 100 × 5 ms
                ' = 0.5 s to clear ThreadStarted before the port is closed under it.
                StopThread = True
                If SendQueueThread IsNot Nothing Then
                    Dim Count As Integer
                    Do While Count < 100 And ThreadStarted
                        Count += 1
                        System.Threading.Thread.Sleep(5)
                    Loop
                End If
                CloseCom()
                System.Threading.Thread.Sleep(100)
                SendQueueThread = Nothing
            End If
        End Sub

        Private m_BaudRate As Integer
        Public Property BaudRate() As Integer
            Get
                Return Me.m_BaudRate
            End Get
            Set(ByVal value As Integer)
                ' Closing an open port on a changed rate makes the next send thread reopen it
                ' through OpenCom with the new value; a rate of 0 makes OpenCom throw.
                If value <> m_BaudRate Then Me.CloseCom()
                Me.m_BaudRate = value
            End Set
        End Property

        Private m_PortName As String = "COM1"
        Public Property PortName() As String
            Get
                Return m_PortName
            End Get
            Set(ByVal value As String)
                ' A changed name closes the port in the same way, so the new name takes effect at
                ' the next OpenCom.
                If value <> Me.m_PortName Then Me.CloseCom()
                Me.m_PortName = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike BaudRate and PortName, setting Parity, DataBits or StopBits leaves an open port
        ''' as it is; these values reach the port only at the next OpenCom. Defaults are even
        ''' parity, 7 data bits and two stop bits.
        ''' </summary>
        Private m_Parity As Parity = Parity.Even
        Public Property Parity() As Parity
            Get
                Return m_Parity
            End Get
            Set(ByVal value As Parity)
                Me.m_Parity = value
            End Set
        End Property

        Private m_DataBits As Integer = 7
        Public Property DataBits() As Integer
            Get
                Return m_DataBits
            End Get
            Set(ByVal value As Integer)
                Me.m_DataBits = value
            End Set
        End Property

        Private m_StopBits As StopBits = IO.Ports.StopBits.Two
        Public Property StopBits() As StopBits
            Get
                Return m_StopBits
            End Get
            Set(ByVal value As StopBits)
                Me.m_StopBits = value
            End Set
        End Property

        Private m_MyNode As Integer
        Public Property MyNode() As Integer
            Get
                Return m_MyNode
            End Get
            Set(ByVal value As Integer)
                m_MyNode = value
            End Set
        End Property

        ''' <summary>
        ''' Passed as the first argument of every HostLinkFrame built by SendFinsFrame.
        ''' </summary>
        Private m_UnitNumber As Byte
        Public Property UnitNumber() As Byte
            Get
                Return m_UnitNumber
            End Get
            Set(ByVal value As Byte)
                m_UnitNumber = value
            End Set
        End Property

        ''' <summary>
        ''' Includes the frame currently being sent, because SendQueProcessor peeks at the head and
        ''' dequeues it only after success or abandonment.
        ''' </summary>
        Public ReadOnly Property SendQueDepth() As Integer
            Get
                Return Me.SendQue.Count
            End Get
        End Property

        ''' <summary>
        ''' Holds the byte before the current one so a carriage return preceded by '*' can be
        ''' recognized as the end of a final chunk.
        ''' </summary>
        Private LastByte As Byte
        Private PacketStarted As Boolean
        Private PacketEnded As Boolean
        Private b As Byte
        Private TerminatorPosition As Integer
        Private CheckSumPosition As Integer
        ''' <summary>
        ''' ReceivedDataPacket accumulates the bodies of all chunks of one reply; CurrentDataPacket
        ''' holds only the bytes since the last '@'.
        ''' </summary>
        Private ReceivedDataPacket As New List(Of Byte)
        Private CurrentDataPacket As New List(Of Byte)
        Private LockObject As New Object
        Private NotReady As Boolean
        Private ChecksumFailed As Boolean
        ''' <summary>
        ''' ReceivedBytesThreshold is 1, so this may run for as little as one byte; packet state
        ''' lives in fields so a packet can span many calls.
        ''' </summary>
        Private Sub SerialPort_DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs) Handles SerialPort.DataReceived
            Dim BytesReceived As Integer = SerialPort.BytesToRead
            Dim RxBytes(BytesReceived - 1) As Byte
            BytesReceived = SerialPort.Read(RxBytes, 0, BytesReceived)

            For Count As Integer = 0 To BytesReceived - 1
                b = RxBytes(Count)

                ' Every '@' starts a new packet and discards anything assembled so far, including
                ' earlier chunks of a multi-part reply.
                If b = Asc("@") Then
                    PacketStarted = True
                    CurrentDataPacket.Clear()
                    ReceivedDataPacket.Clear()
                End If

                If PacketStarted Then
                    CurrentDataPacket.Add(b)
                End If

                If b = 13 Then DelimiterReceived = True
                ' A final chunk ends with checksum, '*' and carriage return, an intermediate one
                ' with checksum and carriage return. For a 10-byte final chunk the checksum sits
                ' at indices 6 and 7, '*' at 8 and the carriage return at 9, so 10 - 4 = 6.
                If PacketStarted AndAlso b = 13 Then
                    If LastByte = Asc("*") Then
                        CheckSumPosition = CurrentDataPacket.Count - 4
                    Else
                        CheckSumPosition = CurrentDataPacket.Count - 3
                    End If

                    ' The 33 microsecond transmit time can be too short for 
                    ' some slower computers (Compaq Armada) so a timer may
                    ' be needed to insure relay from the Enable to Transmit signal.
                    If InterPacketDelay IsNot Nothing Then
                        InterPacketDelay.Pause()
                    End If

                    ProcessReceivedData()
                    ' Zeroing b stops the closing carriage return from becoming LastByte and
                    ' affecting the next packet.
                    b = 0
                End If

                LastByte = b

            Next

        End Sub

        ''' <summary>
        ''' Called once per carriage return inside a packet; CheckSumPosition must already point at
        ''' the first of the two checksum characters.
        ''' </summary>
        Private Sub ProcessReceivedData()
            ' At least one byte must precede the checksum and both checksum characters must exist,
            ' or the index reads below would fall outside the packet.
            If CheckSumPosition < 1 OrElse CheckSumPosition + 1 >= CurrentDataPacket.Count Then
                Me.OnComError(New PlcComEventArgs(0, "Invalid Host Link Packet Received"))
                Return
            End If

            Dim CheckSumText As String = ChrW(CurrentDataPacket.Item(CheckSumPosition)) _
                & ChrW(CurrentDataPacket.Item(CheckSumPosition + 1))

            Dim ActualCheckSum As UInt16
            Try
                ActualCheckSum = CalculationsAndConversions.HexToByte(CheckSumText)
            Catch ex As Exception
                Me.OnComError(New PlcComEventArgs(0, "Invalid checksum character"))
                Return
            End Try

            ' The expected value is computed from the packet bytes before CheckSumPosition and
            ' compared with the hex pair the PLC sent.
            Dim ExpectedCheckSum As Integer = CalculationsAndConversions.FrameCheckSequence(CurrentDataPacket, CheckSumPosition)
            If ActualCheckSum = ExpectedCheckSum Then
                ' Packets of 9 bytes or fewer pass the checksum but are still reported as invalid.
                If CurrentDataPacket.Count > 9 Then
                    ' '*' second from the end marks the last chunk; that chunk is appended whole,
                    ' with its checksum, '*' and carriage return.
                    If CurrentDataPacket.Item(CurrentDataPacket.Count - 2) = Asc("*") Then
                        ' end of packet received
                        ReceivedDataPacket.AddRange(CurrentDataPacket)
                        CurrentDataPacket.Clear()
                        PacketStarted = False
                        NotReady = False
                    Else
                        ' Partial packet received
                        ResponseWaitTicks = 0 ' reset response timeout if partial packet received.
                        ' remove checksum and '*' delimiter
                        CurrentDataPacket.RemoveAt(CurrentDataPacket.Count - 1)
                        ' The three removals drop the carriage return and the two checksum
                        ' characters, since an intermediate chunk carries no '*'.
                        CurrentDataPacket.RemoveAt(CurrentDataPacket.Count - 1)
                        CurrentDataPacket.RemoveAt(CurrentDataPacket.Count - 1)
                        ReceivedDataPacket.AddRange(CurrentDataPacket)
                        CurrentDataPacket.Clear()
                        ' The lone carriage return asks the PLC for the next chunk;
                        ' ResponseWaitTicks was zeroed above so the sender's timeout restarts.
                        Me.SerialPort.Write(ChrW(13))
                        Me.OnPartialPacketReceived(EventArgs.Empty)
                        Return
                    End If

                    ' After '@' and two more characters, positions 3-4 holding "FA" mark a reply
                    ' that wraps hex-encoded bytes, with the two-character end code at positions
                    ' 5-6.
                    If ReceivedDataPacket(3) = Asc("F") And ReceivedDataPacket(4) = Asc("A") Then
                        Dim EndCode As String = ChrW(ReceivedDataPacket(5)) & ChrW(ReceivedDataPacket(6))
                        If EndCode = "00" Then
                            ' Convert received ASCII data to Byte packet
                            ' Find end of data (*)
                            TerminatorPosition = ReceivedDataPacket.Count - 1
                            ' Scans back from the end for the '*' before the checksum, stopping at
                            ' index 9 if none is found.
                            Do While TerminatorPosition > 9 And ReceivedDataPacket.Item(TerminatorPosition) <> Asc("*")
                                TerminatorPosition -= 1
                            Loop
                            ' VB array bounds are inclusive, so the length is (TerminatorPosition
                            ' - 9) / 2 + 1. With '*' at 31 the bound is 11, giving 12 bytes
                            ' decoded from the hex pairs at indices 7 through 30.
                            Dim DestArray(CInt((TerminatorPosition - 9) / 2)) As Byte
                            For Count As Integer = 0 To DestArray.Length - 1
                                Try
                                    DestArray(Count) = CalculationsAndConversions.HexToByte(
                                        ChrW(ReceivedDataPacket(Count * 2 + 7)) & ChrW(ReceivedDataPacket(Count * 2 + 8)))
                                Catch ex As Exception
                                    Me.OnComError(New PlcComEventArgs(0, "Invalid character in Host Link stream - " _
                                        & ChrW(ReceivedDataPacket(Count * 2 + 7)) & ChrW(ReceivedDataPacket(Count * 2 + 8))))
                                    Exit Sub
                                End Try
                            Next
                            ' DestArray(9) is read below, so fewer than 10 decoded bytes are
                            ' reported as invalid.
                            If DestArray.Length < 10 Then
                                Me.OnComError(New PlcComEventArgs(0, "Invalid Host Link Packet Received"))
                                Exit Sub
                            End If
                            Dim ServiceID As Byte = DestArray(9)
                            Dim ControlCode As Byte = DestArray(0)
                            ' Only when bit value 64 of the first decoded byte is set is the reply
                            ' raised; otherwise nothing is raised and NotReady stays set, so the
                            ' sender eventually counts the attempt as failed.
                            If (ControlCode And 64) > 0 Then
                                Dim Args As New PlcComEventArgs(DestArray, "", CType(ServiceID, UInt16))
                                NotReady = False
                                Me.OnDataReceived(Args)
                            End If
                        Else
                            ' A nonzero end code is parsed as hex and passed as the error's code.
                            Me.OnComError(New PlcComEventArgs(CalculationsAndConversions.HexToByte(EndCode), _
                                "End Code=0x" & EndCode))
                        End If
                    Else
                        ' Replies without the FA header are raised as raw ASCII bytes, tagged with
                        ' the transaction number and owner of the frame being sent.
                        Dim Args As New PlcComEventArgs(ReceivedDataPacket.ToArray, "", _
                            Me.ActiveTNS, Me.ActiveObjectID)
                        NotReady = False
                        Me.OnDataReceived(Args)
                    End If
                Else
                    Me.OnComError(New PlcComEventArgs(0, "Invalid Host Link Packet Received"))
                End If
            Else
                ' Expected CheckSum did not match Actual. Resend the message.
                ChecksumFailed = True
            End If
        End Sub

        ''' <summary>
        ''' On a framing error the input buffer is discarded; bytes of a partly received packet stay
        ''' in CurrentDataPacket until the next '@' clears them.
        ''' </summary>
        Private Sub SerialPort_ErrorReceived(ByVal sender As Object, ByVal e As SerialErrorReceivedEventArgs) Handles SerialPort.ErrorReceived
            If e.EventType = IO.Ports.SerialError.Frame Then
                Me.SerialPort.DiscardInBuffer()
            End If
        End Sub

        ''' <summary>
        ''' Runs on the timer's callback, so it can end the send thread's reply wait by clearing
        ''' NotReady.
        ''' </summary>
        Private Sub InterPacketDelay_Elapsed(ByVal state As Object)
            NotReady = False

            ' Stop the timer from auto-generating additional delay events.
            If InterPacketDelay IsNot Nothing Then
                InterPacketDelay.Pause()
            End If
        End Sub
        Private OpenSync As New Object
        ''' <summary>
        ''' Returns 0 on success or when the port is already open, and throws PLCDriverException on
        ''' any failure; the lock keeps concurrent callers from configuring the same port at once.
        ''' </summary>
        Public Function OpenCom() As Integer
            SyncLock OpenSync
                If Not SerialPort Is Nothing AndAlso Me.SerialPort.IsOpen Then Return 0
                If Me.m_BaudRate > 0 Then
                    Try
                        ' A port disposed by CloseCom is set to Nothing, so a fresh SerialPort is
                        ' created here with the current settings.
                        If Me.SerialPort Is Nothing Then Me.SerialPort = New SerialPort

                        Me.SerialPort.BaudRate = m_BaudRate
                        Me.SerialPort.PortName = Me.m_PortName
                        Me.SerialPort.Parity = m_Parity
                        Me.SerialPort.DataBits = Me.m_DataBits
                        Me.SerialPort.StopBits = Me.m_StopBits
                        ' A threshold of 1 makes the DataReceived event fire as soon as any byte
                        ' arrives.
                        Me.SerialPort.ReceivedBytesThreshold = 1
                        Me.SerialPort.Open()
                    Catch ex As Exception
                        If Me.SerialPort.IsOpen Then Me.SerialPort.Close()
                        Throw New PLCDriverException("Failed To Open " & _
                            Me.SerialPort.PortName & ". " & ex.Message)
                    End Try
                Else
                    ' With a baud rate of zero no port is created or opened, so the send is
                    ' refused.
                    Throw New PLCDriverException("Baud Rate Cannot be 0")
                End If
                ' Stale input from before the open is discarded so it cannot be taken as a reply.
                Me.SerialPort.DiscardInBuffer()
            End SyncLock
            Return 0
        End Function

        Private SendQue As New Queue(Of HostLinkFrame)
        Private SendLockObject As New Object
        Private StopThread As Boolean
        Private ThreadStarted As Boolean
        Private SendQueueThread As Thread
        Private SendRetries As Integer
        Private ResponseWaitTicks As Integer
        ''' <summary>
        ''' Frames with a null or empty byte stream are ignored. Always returns 0; sending and
        ''' errors happen later on the send thread and are reported through events.
        ''' </summary>
        Public Function SendData(ByVal e As HostLinkFrame) As Integer
            If Not e.GetByteStream Is Nothing AndAlso e.GetByteStream.Length > 0 Then
                ' The queue is shared with the send thread, so it is only touched under SendQue.
                SyncLock SendQue
                    SendQue.Enqueue(e)
                End SyncLock

                ' Start the thread after the first message is queued.  
                If Not ThreadStarted And Not StopThread Then
                    SyncLock SendLockObject
                        Dim Counter As Integer
                        ' Polls every 100 ms, up to 100 times (about 10 s), until the new thread
                        ' sets ThreadStarted; holding SendLockObject keeps concurrent callers from
                        ' starting a second thread.
                        Do While Counter < 100 And Not ThreadStarted
                            Try
                                ' A new Thread object is needed when none exists or the previous
                                ' one has ended, since a finished thread cannot be restarted.
                                If SendQueueThread Is Nothing OrElse Not SendQueueThread.IsAlive Then
                                    SendQueueThread = New Thread(AddressOf SendQueProcessor)
                                    SendQueueThread.Name = "SendQueProcessor"
                                    SendQueueThread.IsBackground = True
                                End If
                                If SendQueueThread.IsAlive = False And Not ThreadStarted Then
                                    SendQueueThread.Start()
                                End If
                            Catch ex As Threading.ThreadStateException
                                Dim Writer As New System.IO.StreamWriter("DriverErrorLog.log", True)
                                Writer.WriteLine("DLLSendData-" & ex.Message)
                                Writer.Close()
                            End Try
                            Threading.Thread.Sleep(100)
                            Counter += 1
                        Loop
                    End SyncLock
                End If
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Each FINSFrame byte becomes two ASCII hex characters, so 0x1F becomes '1' and 'F' and
        ''' the payload doubles in length; it is wrapped with UnitNumber and the "FA" header and
        ''' queued like any frame.
        ''' </summary>
        Public Function SendFinsFrame(ByVal ff As FINSFrame) As Integer
            Dim FinsBytes() As Byte = ff.GetBytes()

            Dim HexOutputString As String
            Dim OutputArray(((FinsBytes.Length * 2) - 1)) As Byte
            For Count As Integer = 0 To FinsBytes.Length - 1
                HexOutputString = (CalculationsAndConversions.ByteToHex(FinsBytes(Count)))
                OutputArray(Count * 2) = System.Text.Encoding.ASCII.GetBytes(HexOutputString.Substring(0, 1))(0)
                OutputArray((Count * 2) + 1) = System.Text.Encoding.ASCII.GetBytes(HexOutputString.Substring(1, 1))(0)
            Next

            Dim Frame As HostLinkFrame = New HostLinkFrame(Me.m_UnitNumber, "FA", OutputArray)
            Return Me.SendData(Frame)
        End Function
        ''' <summary>
        ''' Runs on the background thread until StopThread is set, handling one frame at a time at
        ''' the head of SendQue.
        ''' </summary>
        Private Sub SendQueProcessor()
            ' Set first so SendData stops spawning threads while this one runs. If opening the port
            ' below fails, both flags are cleared so the next SendData starts a new thread.
            Me.ThreadStarted = True
            If Me.SerialPort Is Nothing OrElse Me.SerialPort.IsOpen = False Then
                Dim Result As Integer
                Try
                    Result = Me.OpenCom()
                Catch ex As Exception
                    Me.OnComError(New PlcComEventArgs(0, ex.Message))
                    ThreadStarted = False
                    StopThread = False
                    Exit Sub
                End Try
                If Result <> 0 Then
                    Me.CloseCom()
                    ThreadStarted = False
                    StopThread = False
                    Exit Sub
                End If
            End If
            Do While Not StopThread
                Try
                    ' The head is peeked, not dequeued, so a failed frame stays first and is
                    ' resent on the next pass.
                    If SendQue.Count > 0 Then
                        Dim fs As HostLinkFrame
                        SyncLock SendQue
                            fs = SendQue.Peek
                        End SyncLock
                        Dim Bytes() As Byte = fs.GetByteStream
                        If Not Bytes Is Nothing Then
                            NotReady = True
                            ActiveTNS = fs.TransactionNumber
                            ActiveObjectID = fs.OwnerObjectID
                            ' Frames over 131 bytes without the FA header are split into chunks
                            ' that each wait for an acknowledgement; all others are written in one
                            ' call.
                            If Bytes.Length > 131 And Not (Bytes(3) = CByte(Asc("F")) And _
                                Bytes(4) = CByte(Asc("A"))) Then
                                Dim BytesSent As Integer = 0
                                Dim BytesToSend As Integer = 125
                                ' Room for 125 data bytes plus two checksum characters, '*' and a
                                ' carriage return.
                                Dim TempArray(BytesToSend + 3) As Byte

                                Dim LastPacketSent As Boolean = False
                                SendRetries = 0
                                Do Until LastPacketSent OrElse SendRetries >= 10
                                    Array.ConstrainedCopy(Bytes, BytesSent, TempArray, 0, BytesToSend)
                                    Dim cs As String = CalculationsAndConversions.ByteToHex(CalculationsAndConversions.FrameCheckSequence(TempArray, BytesToSend))

                                    TempArray(BytesToSend) = System.Text.Encoding.ASCII.GetBytes(cs.Substring(0, 1))(0)
                                    TempArray(BytesToSend + 1) = System.Text.Encoding.ASCII.GetBytes(cs.Substring(1, 1))(0)

                                    ' Full 125-byte chunks end with checksum and carriage return;
                                    ' a shorter final chunk adds '*' and the count grows by one so
                                    ' the write includes it. A final chunk of 71 data bytes writes
                                    ' 72 + 3 = 75 bytes.
                                    If BytesToSend >= 125 Then
                                        TempArray(BytesToSend + 2) = 13
                                    Else
                                        TempArray(BytesToSend + 2) = Asc("*")
                                        TempArray(BytesToSend + 3) = 13
                                        BytesToSend += 1
                                        LastPacketSent = True
                                    End If

                                    Me.DelimiterReceived = False
                                    Me.ChecksumFailed = False

                                    Me.SerialPort.Write(TempArray, 0, BytesToSend + 3)
                                    Me.OnPartialPacketSent(EventArgs.Empty)

                                    Me.ResponseWaitTicks = 0
                                    ' Waits up to 75 × 15 ms, about 1.1 s, for a carriage return
                                    ' or a checksum failure from the receiver.
                                    Do While Me.ResponseWaitTicks < 75 AndAlso Not Me.DelimiterReceived AndAlso Not Me.ChecksumFailed
                                        System.Threading.Thread.Sleep(15)
                                        Me.ResponseWaitTicks += 1
                                    Loop
                                    ' Only an acknowledged chunk advances BytesSent; otherwise the
                                    ' same chunk is resent, and the loop gives up after 10 failed
                                    ' attempts for the whole frame.
                                    If Not Me.ChecksumFailed AndAlso Me.DelimiterReceived Then
                                        BytesSent += BytesToSend
                                    Else
                                        Me.SendRetries += 1
                                    End If

                                    ' When 128 bytes or fewer remain, the next chunk is the
                                    ' last. For a 200-byte frame: after 125 bytes are sent, 75
                                    ' remain, so 75-4 = 71 data bytes go out as the final chunk.
                                    If (Bytes.Length - BytesSent) <= 128 Then
                                        BytesToSend = Bytes.Length - BytesSent - 4
                                    End If

                                Loop
                            Else
                                SerialPort.Write(Bytes, 0, Bytes.Length)
                            End If
                            ' A frame whose second and third bytes are both '*' clears NotReady at
                            ' once, so no reply is awaited and it counts as completed.
                            If Bytes(1) = Asc("*") And Bytes(2) = Asc("*") Then
                                NotReady = False
                            End If

                            ' The receiver clears NotReady when a valid reply is raised; this
                            ' waits up to about 1.1 s for that or a checksum failure.
                            Me.ResponseWaitTicks = 0
                            If Me.InterPacketDelay IsNot Nothing Then
                                Do While Me.ResponseWaitTicks < 75 AndAlso NotReady AndAlso Not ChecksumFailed
                                    System.Threading.Thread.Sleep(15)
                                    Me.ResponseWaitTicks += 1
                                Loop
                            End If
                            ' SendRetries carries across passes, so the third failure drops the
                            ' frame: the first two leave it at the head to be resent.
                            If Me.NotReady OrElse Me.ChecksumFailed Then
                                Me.SendRetries += 1
                                If Me.SendRetries > 2 Then
                                    Me.SendRetries = 0
                                    SyncLock SendQue
                                        Me.SendQue.Dequeue()
                                    End SyncLock
                                    ' Errors are raised only for frames longer than 25 bytes, with
                                    ' the hex pair at positions 24-25 parsed and passed as the
                                    ' third argument.
                                    If Bytes IsNot Nothing AndAlso Bytes.Length > 25 Then
                                        If Me.ChecksumFailed Then
                                            Me.OnComError(New PlcComEventArgs(-1, "Message send failure", _
                                                CalculationsAndConversions.HexToByte(ChrW(Bytes(24)) & ChrW(Bytes(25)))))
                                        Else
                                            Me.OnComError(New PlcComEventArgs(-2, "No Response from PLC", _
                                                CalculationsAndConversions.HexToByte(ChrW(Bytes(24)) & ChrW(Bytes(25)))))
                                        End If
                                    End If
                                    ' After giving up on a frame that got no reply, a 200 ms pause
                                    ' precedes the next frame.
                                    If Me.NotReady Then
                                        Thread.Sleep(200)
                                    End If
                                End If
                                Me.ChecksumFailed = False
                            Else
                                Me.SendRetries = 0
                                SyncLock SendQue
                                    SendQue.Dequeue()
                                End SyncLock
                            End If
                        Else
                            ' A frame with no byte stream is dropped; a failed Dequeue is ignored.
                            Try
                                SyncLock SendQue
                                    SendQue.Dequeue()
                                End SyncLock
                            Catch ex As Exception

                            End Try
                            Threading.Thread.Sleep(25)
                        End If
                    Else
                        Thread.Sleep(50)
                    End If
                Catch ex As InvalidOperationException
                    If Me.SerialPort Is Nothing OrElse Me.SerialPort.IsOpen = False Then
                        Try
                            Me.OpenCom()
                        Catch ex1 As Exception
                            Me.OnComError(New PlcComEventArgs(-3, ex1.Message))
                        End Try
                    End If
                Catch ex As Exception
                    ' Any other exception is logged and the head frame is dropped so one bad frame
                    ' cannot stop the queue.
                    Dim Writer As New System.IO.StreamWriter("DriverErrorLog.log", True)
                    Writer.WriteLine("SendQueProcessor-" & ex.Message)
                    Writer.Close()
                    SyncLock SendQue
                        SendQue.Dequeue()
                    End SyncLock
                End Try
            Loop
            ' Clearing both flags lets a later SendData start a new thread after CloseCom or
            ' Dispose stopped this one.
            ThreadStarted = False
            StopThread = False
        End Sub

        Private CloseSync As New Object
        ''' <summary>
        ''' Signals a running send thread to stop, then closes, disposes and releases an open port
        ''' so OpenCom builds a new one; a port that is not open is left as it is.
        ''' </summary>
        Public Sub CloseCom()
            If Me.ThreadStarted Then
                StopThread = True
            End If
            SyncLock CloseSync
                If Not Me.SerialPort Is Nothing Then
                    If Me.SerialPort.IsOpen Then
                        Me.SerialPort.DiscardInBuffer()
                        Me.SerialPort.Close()
                        Me.SerialPort.Dispose()
                        Me.SerialPort = Nothing
                    End If
                End If
            End SyncLock

        End Sub

        Private NextTransactionNumber As Integer
        Private GetNumberLock As New Object
        ''' <summary>
        ''' Skips any value whose low byte is zero and wraps to 1 past max. From 255 the next value
        ''' is 256, whose low byte is 0, so 257 is returned; with max 300, 300 is followed by 1.
        ''' </summary>
        Public Function GetNextTransactionNumber(ByVal max As Integer) As Integer
            SyncLock GetNumberLock
                NextTransactionNumber += 1
                If (NextTransactionNumber And 255) = 0 Then NextTransactionNumber += 1
                If NextTransactionNumber > max Then NextTransactionNumber = 1
                Return NextTransactionNumber
            End SyncLock
        End Function


        ''' <summary>
        ''' Called from the serial port's event thread, so DataReceived handlers do not run on the
        ''' caller's thread; ComError is raised from both that thread and the send thread.
        ''' </summary>
        Protected Overridable Sub OnDataReceived(ByVal e As PlcComEventArgs)
            RaiseEvent DataReceived(Me, e)
        End Sub
        Protected Overridable Sub OnComError(ByVal e As PlcComEventArgs)
            RaiseEvent ComError(Me, e)
        End Sub

        Protected Overridable Sub OnPartialPacketReceived(ByVal e As EventArgs)
            RaiseEvent PartialPacketReceived(Me, e)
        End Sub

        Protected Overridable Sub OnPartialPacketSent(ByVal e As EventArgs)
            RaiseEvent PartialPacketSent(Me, e)
        End Sub

#End Region

    End Class
End Namespace
