' Carries PPI frames over a serial port. RequestData sends an extended frame (68 LE LE 68,
' destination, source, function code, data, BCC, 16), and RequestResponse sends a six-byte short
' frame; each then polls shared flags in 20 ms steps. The DataReceived handler, on the serial
' port's event thread, gathers bytes in ReceivedDataPacketBuilder. It sets Acknowledged on a lone
' &HE5, sets NotAcknowledged on a short reply with function code 2 or 3, and hands complete
' extended frames to ProcessReceivedData, which checks the BCC, fills DataPacket and raises
' DataReceived. OpenComms opens the port with stored settings, or, when BaudRate is 0,
' DetectComSettings searches rate and parity pairs through SendENQ.
Imports System.IO.Ports
Imports System.ComponentModel

Public Class PPIDataLinkLayer


#Region "  Fields  "

    '' No additional delay is added to the specificed Sleep section
    Dim SleepDelay As Integer
    ''' <summary>
    ''' Starts at 6 so the first request sends &amp;H5C. Every RequestData or RequestResponse call
    ''' then alternates the function code, giving 5C, 7C, 5C and so on.
    ''' </summary>
    Dim LastFunctionCode As Byte = 6 '' Device Address HMI Address Function Code
    ''' <summary>
    ''' Payload of the last extended reply, from destination through data without the BCC. The same
    ''' collection is cleared and refilled on each reply, before the checksum is compared.
    ''' </summary>
    Public DataPacket As Collections.ObjectModel.Collection(Of Byte)
    Private WithEvents SerialPort As New IO.Ports.SerialPort

#End Region

    Private m_BaudRate As Integer
    Private m_ComPort As String = "COM1"
    Private m_Parity As IO.Ports.Parity = IO.Ports.Parity.Even

#Region "  Dynamic Properties  "

    ''' <summary>
    ''' A changed rate closes the port so OpenComms reopens it with the new value; 0 makes OpenComms
    ''' run DetectComSettings instead.
    ''' </summary>
    Public Property BaudRate As Integer
        Get
            Return m_BaudRate
        End Get
        Set(value As Integer)
            If value <> m_BaudRate Then
                CloseComs()
            End If
            m_BaudRate = value
        End Set
    End Property
    Public Property ComPort As String
        Get
            Return m_ComPort
        End Get
        Set(ByVal Value As String)
            If Value <> m_ComPort Then
                CloseComs()
            End If
            m_ComPort = Value
        End Set
    End Property
    ''' <summary>
    ''' Unlike BaudRate and ComPort, a change here does not close the port, so it applies only once
    ''' OpenComms next opens it.
    ''' </summary>
    Public Property Parity As IO.Ports.Parity
        Get
            Return m_Parity
        End Get
        Set(ByVal Value As IO.Ports.Parity)
            m_Parity = Value
        End Set
    End Property

#End Region

#Region "  Helper Methods  "

    ''' <summary>
    ''' Calculate the Block Check Character(BCC)
    ''' </summary>
    ''' <param name="DataInput"></param>
    ''' <returns></returns>
    ''' <remarks>The BCC does not roll over.  If the sum exceeds 255 then
    ''' it is truncated not rolled.</remarks>
    Private Shared Function CalculateBCC(ByVal DataInput() As Byte) As Byte
        ' Keeps the low eight bits of the byte sum, e.g. 200 + 100 = 300 gives 300 And &HFF = 44.
        Dim sum As Integer = 0
        For i As Integer = 0 To DataInput.Length - 1
            sum += DataInput(i)
        Next
        Return CType(sum And &HFF, Byte)
    End Function
    Private Shared Function CalculateBCC(ByVal DataInput As Collections.ObjectModel.Collection(Of Byte)) As Byte
        Dim sum As Integer = 0
        For i As Integer = 0 To DataInput.Count - 1
            sum += DataInput(i)
        Next
        Return CType(sum And &HFF, Byte)
    End Function

#End Region

#Region "  Receive Message(s)  "

    Dim PacketEnded As Boolean
    Dim b As Byte
    Dim ETXPosition As Integer
    Private ReceivedDataPacketBuilder As New Collections.ObjectModel.Collection(Of Byte)
    Private ReceivedDataPacket As New Collections.ObjectModel.Collection(Of Byte)
    Dim LengthByte As Byte
    Dim ReceivedChecksum As Byte
    Dim DataResponseRetries As Integer
    Dim Responded As Boolean

    ''' <summary>
    ''' Reads every byte now available into the builder, then scans the whole buffer for an ack, a
    ''' complete extended frame or a short reply. The buffer is cleared whenever one is handled, so
    ''' the next frame starts empty.
    ''' </summary>
    Private Sub SerialPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles SerialPort.DataReceived
        Dim Count As Integer
        Count = SerialPort.BytesToRead
        Dim RawDataReceived(Count - 1) As Byte
        Count = SerialPort.Read(RawDataReceived, 0, Count)

        For i As Integer = 0 To Count - 1
            b = RawDataReceived(i)

            ReceivedDataPacketBuilder.Add(b)

            If Me.PacketEnded Then
                Me.ReceivedDataPacket.Clear()
                For l As Integer = 0 To ReceivedDataPacketBuilder.Count - 1
                    Me.ReceivedDataPacket.Add(Me.ReceivedDataPacketBuilder(l))
                Next
                ProcessReceivedData()

                Me.PacketEnded = False
                b = 0
                Me.ReceivedDataPacketBuilder.Clear()
            End If
        Next

        ' &HE5 counts as an ack only when neither &H68 nor &H10 is buffered, so that value inside
        ' a frame is not taken for one.
        Dim AckPosition As Short = CShort(ReceivedDataPacketBuilder.IndexOf(&HE5))
        Dim DataStartExtended As Integer = ReceivedDataPacketBuilder.IndexOf(&H68)
        Dim ShortFrameStart = ReceivedDataPacketBuilder.IndexOf(&H10)

        If AckPosition >= 0 And DataStartExtended < 0 And ShortFrameStart < 0 Then  '' Ack
            Me.Acknowledged = True
            Me.ReceivedDataPacketBuilder.Clear()
        End If

        ' At least five bytes from the start byte are needed to read both length bytes. The header
        ' is accepted only when bytes 0 and 3 match and the two length bytes agree.
        If DataStartExtended >= 0 And ReceivedDataPacketBuilder.Count > DataStartExtended + 4 Then
            If Me.ReceivedDataPacketBuilder(DataStartExtended) = Me.ReceivedDataPacketBuilder(DataStartExtended + 3) And Me.ReceivedDataPacketBuilder(DataStartExtended + 1) = Me.ReceivedDataPacketBuilder(DataStartExtended + 2) Then  '' Extended
                ' Complete at LE+6 bytes from the start byte with 22 (&H16) after the checksum; LE = 5
                ' needs 11 bytes: 68 05 05 68, five bytes, checksum, 16.
                If ReceivedDataPacketBuilder.Count >= DataStartExtended + Me.ReceivedDataPacketBuilder(DataStartExtended + 1) + 6 AndAlso Me.ReceivedDataPacketBuilder(DataStartExtended + Me.ReceivedDataPacketBuilder(DataStartExtended + 1) + 5) = 22 Then

                    Me.PacketEnded = True
                    ' The checksum sits at ChecksumIndex; the LE bytes before it are the payload
                    ' ProcessReceivedData checks.
                    Dim ChecksumIndex As Integer = DataStartExtended + Me.ReceivedDataPacketBuilder(DataStartExtended + 1) + 4
                    For k As Integer = DataStartExtended + 4 To ChecksumIndex - 1
                        Me.ReceivedDataPacket.Add(Me.ReceivedDataPacketBuilder(k))
                    Next
                    Me.ReceivedChecksum = Me.ReceivedDataPacketBuilder(ChecksumIndex)
                    ' Clearing the builder afterwards also drops any bytes that arrived after the
                    ' &H16 in the same read.
                    Me.ProcessReceivedData()
                    Me.PacketEnded = False
                    Me.ReceivedDataPacketBuilder.Clear()
                End If
            End If
        End If

        ' A short reply is six bytes, 10 DA SA FC checksum 16; function code 2 or 3 at index 3
        ' counts as a negative reply. Any other short reply is dropped too, unless an extended
        ' frame is still being built, so its bytes cannot hide a later ack.
        If ShortFrameStart >= 0 And ReceivedDataPacketBuilder.Count = 6 Then
            If Me.ReceivedDataPacketBuilder(3) = &H2 Or Me.ReceivedDataPacketBuilder(3) = &H3 Then  '' Error Response
                Me.NotAcknowledged = True
                Me.ReceivedDataPacketBuilder.Clear()
            ElseIf DataStartExtended < 0 Then
                Me.ReceivedDataPacketBuilder.Clear()
            End If
        End If

    End Sub
    Public Event DataReceived As EventHandler
    Private WithEvents AsyncProcessData As New System.Timers.Timer

    Private WithEvents BackgroundWorker1 As New BackgroundWorker

    ''' <summary>
    ''' Called directly from the receive handler. Setting Responded ends RequestResponse's wait.
    ''' DataReceived is raised on the calling thread only when ReceivedChecksum equals the
    ''' recomputed BCC.
    ''' </summary>
    Private Sub ProcessReceivedData() Handles BackgroundWorker1.DoWork
        '' Just flag that a message was received
        Responded = True
        If Me.DataPacket IsNot Nothing Then
            Me.DataPacket.Clear()
        Else
            Me.DataPacket = New Collections.ObjectModel.Collection(Of Byte)
        End If
        For i As Integer = 0 To Me.ReceivedDataPacket.Count - 1
            Me.DataPacket.Add(ReceivedDataPacket(i))
        Next
        Dim BCC As Byte = CalculateBCC(Me.ReceivedDataPacket)
        Me.ReceivedDataPacket.Clear()

        If Me.ReceivedChecksum = BCC Then
            '' checksum matched so raise data receive event
            RaiseEvent DataReceived(Me, EventArgs.Empty)
        Else
            ' The first mismatch only sets LastResponseWasNAK. After one to five mismatches
            ' SleepDelay is 0, 50, 100, 150 and 200, and it then stays at 200.
            If Me.SleepDelay < 200 AndAlso Me.LastResponseWasNAK Then
                Me.SleepDelay += 50
            End If
            Me.LastResponseWasNAK = True
        End If
    End Sub

#End Region

#Region "  Deliver/Establish Communications  "

    Friend LastResponseWasNAK As Boolean
    Dim Acknowledged As Boolean

    ''' <summary>
    ''' Opens the port first if needed, passing on any OpenComms error. Sends &amp;H10 &amp;H05 and
    ''' waits up to MaxTicks × 20 ms (150 gives about 3 s). Returns -3 on timeout and 0 otherwise,
    ''' so a negative reply also gives 0.
    ''' </summary>
    Public Function SendENQ() As Integer
        '' Verify port is open
        If Not SerialPort.IsOpen Then
            Dim result As Integer = CInt(Me.OpenComms())
            If result <> 0 Then Return result
        End If
        Dim data() As Byte = New Byte(1) {&H10, &H5}
        Me.Acknowledged = False
        Me.NotAcknowledged = False
        SerialPort.Write(data, 0, 2)
        Me.AckWaitTicks = 0
        Do While Not Acknowledged And Not NotAcknowledged And Me.AckWaitTicks < MaxTicks
            Threading.Thread.Sleep(20)
            Me.AckWaitTicks += 1
        Loop
        If Me.AckWaitTicks >= Me.MaxTicks Then Return -3
        Return 0
    End Function
    Dim NotAcknowledged As Boolean
    Dim AckWaitTicks As Integer
    Dim MaxSendRetries As Integer = 2
    ''' <summary>
    ''' Each tick is one 20 ms sleep; DetectComSettings lowers this while detecting and leaves it at
    ''' 100 afterwards.
    ''' </summary>
    Dim MaxTicks As Integer = 150 '' 3 seconds

    ''' <summary>
    ''' Declared without a return type, so callers convert with CInt. Returns 0 when open, -9 when
    ''' Open throws, or DetectComSettings' result when BaudRate is 0. ReceivedBytesThreshold 1
    ''' raises DataReceived as each byte arrives, and stale input is discarded right after opening.
    ''' </summary>
    Public Function OpenComms()
        '' First attempt to open the com port if it isn't open
        If Not SerialPort.IsOpen Then
            If m_BaudRate > 0 Then
                Try
                    SerialPort.BaudRate = m_BaudRate
                    SerialPort.PortName = m_ComPort
                    SerialPort.Parity = m_Parity
                    SerialPort.ReceivedBytesThreshold = 1
                    SerialPort.Open()
                Catch ex As Exception
                    If SerialPort.IsOpen Then
                        SerialPort.Close()
                    End If
                    Return -9
                End Try
            Else
                ' Detection opens the port itself through SendENQ; on failure the port is closed
                ' before the code is returned.
                Dim result As Integer = Me.DetectComSettings()
                If result <> 0 Then
                    If SerialPort.IsOpen Then
                        SerialPort.Close()
                    End If
                End If
                Return result
            End If
            SerialPort.DiscardInBuffer()
        End If
        Return 0

    End Function
    ''' <summary>
    ''' Function used to calculate baudrate and parity
    ''' </summary>
    ''' <returns>0 if successful, error code otherwise</returns>
    ''' <remarks></remarks>
    Public Function DetectComSettings() As Integer
        Dim DeviceAddress As Byte
        ' Five rates times two parities make ten combinations, fastest rate first and no parity
        ' before even.
        Dim BaudRates() As Integer = {38400, 19200, 9600, 2400, 1200}
        Dim Parities() As IO.Ports.Parity = {IO.Ports.Parity.None, IO.Ports.Parity.Even}
        Dim Result As Integer = -1
        ' The ENQ wait starts at 4 ticks (about 80 ms) and grows by one after each combination, so
        ' the tenth waits 13 ticks (about 260 ms).
        MaxTicks = 4
        For i As Integer = 0 To BaudRates.Length - 1
            For j As Integer = 0 To Parities.Length - 1
                For a As Integer = 0 To 0
                    CloseComs()
                    m_BaudRate = BaudRates(i)
                    m_Parity = Parities(j)
                    ' SendENQ reopens the port with this pair, since CloseComs just closed it and
                    ' m_BaudRate is now nonzero.
                    Result = SendENQ()
                    If Result = 0 Then '' communications established
                        Acknowledged = False
                        NotAcknowledged = False
                        Dim Data() As Byte = New Byte(7) {1, 0, 6, 0, DeviceAddress, 255, 0, &H41}
                        If Result = -6 Then Return Result
                        SerialPort.Write(Data, 0, Data.Length)

                        AckWaitTicks = 0
                        Do While Not Acknowledged And Not NotAcknowledged And AckWaitTicks < Me.MaxTicks
                            Threading.Thread.Sleep(20)
                            Me.AckWaitTicks += 1
                        Loop
                        If Me.AckWaitTicks >= Me.MaxTicks Then
                            ' The normal wait is restored, as at the end.
                            MaxTicks = 100
                            Return -3
                        End If

                        ' Reached only when the frame above drew an ack or a negative reply, so
                        ' the next combination that answers ENQ sends the next value.
                        DeviceAddress += CByte(1)

                        Dim p As Integer = 0
                        ' Acknowledged still holds the wait above: after an ack this loop ends at
                        ' once and Result stays 0. Otherwise it waits for a late ack up to
                        ' MaxTicks, then gives -100 and the next combination is tried.
                        Do While Not Acknowledged And p < MaxTicks
                            Threading.Thread.Sleep(20)
                            p += 1
                        Loop
                        If p >= MaxTicks Then Result = -100
                    End If
                    MaxTicks += 1
                Next

                '' break out of For Loop when successful
                If Result = 0 Then Exit For
            Next

            '' break out of For Loop when successful
            If Result = 0 Then Exit For
        Next
        ' Success leaves the found rate and parity stored with the port open. Failure sets
        ' BaudRate to 0 through the property, which closes the port, so the next OpenComms detects
        ' again.
        MaxTicks = 100
        If Result <> 0 Then BaudRate = 0
        Return Result
    End Function

#End Region

#Region "  Raw Communication Methods  "

    ''' <summary>
    ''' Returns -7 for empty data, an OpenComms error (after closing the port), 0 on ack, -2 when
    ''' the last attempt drew a negative reply, or -3 on timeout.
    ''' </summary>
    Public Function RequestData(ByVal data() As Byte, ByVal myNode As Byte, ByVal targetNode As Byte) As Integer
        If data.Length < 1 Then Return -7

        Dim result As Integer
        Me.DataResponseRetries = 0

        '' Verify port is open
        If Not SerialPort.IsOpen Then
            result = CInt(Me.OpenComms())
            If result <> 0 Then
                CloseComs()
                Return result
            End If
        End If

        ' ComData is destination, source, function code and data; its BCC is the same sum
        ' ProcessReceivedData checks on replies.
        Dim ComData(data.Length + 2) As Byte
        ComData(0) = targetNode
        ComData(1) = myNode
        If Me.LastFunctionCode = 92 Then '' PPI Master to Slave
            ComData(2) = &H7C
            Me.LastFunctionCode = &H7C
        Else
            ComData(2) = &H5C
            Me.LastFunctionCode = &H5C
        End If
        data.CopyTo(ComData, 3)
        '' Calculate BCC
        Dim BCC As Byte = CalculateBCC(ComData)


        ' LE = data length + 3; two data bytes give LE = 5 and an 11-byte frame. Data longer than
        ' 252 bytes makes CByte throw OverflowException.
        Dim ssData(ComData.Length + 5) As Byte
        '' Create Start byte packet
        ssData(0) = &H68
        ssData(3) = ssData(0)
        ssData(1) = CByte(data.Length + 3)
        ssData(2) = ssData(1)
        ComData.CopyTo(ssData, 4)
        ssData(ssData.Length - 2) = BCC
        ssData(ssData.Length - 1) = &H16

        Dim p As Integer = 0
        NotAcknowledged = True  '' Initial condition
        Me.Acknowledged = False
        ' Up to MaxSendRetries (2) sends. A negative reply or timeout ends a wait, and unless an
        ' ack arrived the frame is sent again.
        Do While Not Acknowledged And p < MaxSendRetries
            Me.Acknowledged = False
            Me.NotAcknowledged = False
            SerialPort.Write(ssData, 0, ssData.Length)
            AckWaitTicks = 0
            Do While Not Acknowledged And Not NotAcknowledged And AckWaitTicks < Me.MaxTicks
                Threading.Thread.Sleep(20)
                Me.AckWaitTicks += 1
            Loop
            p += 1
        Loop
        If Acknowledged Then '' Acknowledged
            Return 0
        ElseIf Me.NotAcknowledged Then  '' NotAcknowledged
            Return -2
        Else
            Return -3
        End If

    End Function

    ''' <summary>
    ''' Sends the six-byte frame 10, destination, source, function code, BCC, 16, sharing the
    ''' function-code alternation with RequestData.
    ''' </summary>
    Public Function RequestResponse(ByVal myNode As Byte, ByVal targetNode As Byte) As Integer

        Dim result As Integer

        '' Verify port is open
        If Not SerialPort.IsOpen Then
            result = CInt(Me.OpenComms())
            If result <> 0 Then
                CloseComs()
                Return result
            End If
        End If


        Dim ComData(2) As Byte
        ComData(0) = targetNode
        ComData(1) = myNode
        If Me.LastFunctionCode = 92 Then '' PPI Master to Slave
            ComData(2) = &H7C
            Me.LastFunctionCode = &H7C
        Else
            ComData(2) = &H5C
            Me.LastFunctionCode = &H5C
        End If

        '' Calculate BCC
        Dim BCC As Byte = CalculateBCC(ComData)

        Dim ssData(ComData.Length + 2) As Byte
        '' Create Start byte packet
        ssData(0) = &H10
        ComData.CopyTo(ssData, 1)
        ssData(ssData.Length - 2) = BCC
        ssData(ssData.Length - 1) = &H16

        NotAcknowledged = True  '' Initial condition
        Me.Acknowledged = False
        Me.NotAcknowledged = False
        SerialPort.Write(ssData, 0, ssData.Length)
        AckWaitTicks = 0
        Responded = False
        ' The wait also ends when ProcessReceivedData sets Responded. That case has neither flag
        ' set and returns -3, with the reply in DataPacket and raised through DataReceived if its
        ' BCC matched.
        Do While Not Acknowledged And Not NotAcknowledged And Not Responded And AckWaitTicks < Me.MaxTicks
            Threading.Thread.Sleep(20)
            Me.AckWaitTicks += 1
        Loop
        Responded = False
        If Acknowledged Then '' Acknowledged
            Return 0
        ElseIf Me.NotAcknowledged Then  '' NotAcknowledged
            Return -2
        Else
            Return -3
        End If

    End Function

    Private Sub SerialPort_ErrorReceived(sender As Object, e As SerialErrorReceivedEventArgs) Handles SerialPort.ErrorReceived
        ' A framing error, as from a baud rate or parity that does not match the line, discards
        ' the port's pending input; ReceivedDataPacketBuilder keeps its bytes.
        If e.EventType = SerialError.Frame Then
            SerialPort.DiscardInBuffer()
        End If
    End Sub

#End Region

#Region "  Close/Disconnect/Remove  "

    ''' <summary>
    ''' Does nothing when the port is closed; pending input is discarded before closing.
    ''' </summary>
    Public Sub CloseComs()
        If SerialPort IsNot Nothing AndAlso SerialPort.IsOpen Then
            SerialPort.DiscardInBuffer()
            SerialPort.Close()
        End If
    End Sub
#End Region

End Class
