Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' EIPEncapsulation against a loopback peer that registers a session and echoes each request's
''' data item back in the matching reply item. A request for service &amp;H55 gets no answer; one
''' for &amp;H56 gets the first 10 bytes of its reply before the peer closes the connection.
''' </summary>
Public Class EIPEncapsulationTests

    Private Shared Sub AnswerRequests(ByVal listener As TcpListener, ByVal sessions As ConcurrentBag(Of UInteger))
        Try
            Do
                Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                    Do
                        Dim header(23) As Byte
                        If stream.Read(header, 0, 24) < 24 Then Exit Do
                        Dim body(BitConverter.ToUInt16(header, 2) - 1) As Byte
                        stream.Read(body, 0, body.Length)
                        Dim request As New EIPPacket(header.Concat(body).ToArray)
                        sessions.Add(request.SessionHandle)
                        If request.Command = &H6F AndAlso request.CommandSpecificData(16) = &H55 Then Continue Do
                        If request.Command = &H65 Then request.SessionHandle = &H1234UI
                        ' A reply carries the reply bit in the echoed service code.
                        If request.Command <> &H65 Then request.CommandSpecificData(If(request.Command = &H6F, 16, 22)) += CByte(&H80)
                        Dim reply As Byte() = request.GetBytes
                        If request.Command = &H6F AndAlso request.CommandSpecificData(16) = &HD6 Then
                            stream.Write(reply, 0, 10)
                            Exit Do
                        End If
                        stream.Write(reply, 0, reply.Length)
                    Loop
                End Using
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    <Fact>
    Public Sub RepliesReachTheRequestsTransactionNumberAndOwner()
        Dim listener As New TcpListener(IPAddress.Loopback, 44818)
        listener.Start()
        Dim sessions As New ConcurrentBag(Of UInteger)
        Dim peer As New Threading.Thread(Sub() AnswerRequests(listener, sessions)) With {.IsBackground = True}
        peer.Start()
        Dim replies As New BlockingCollection(Of PlcComEventArgs)
        Dim errors As New BlockingCollection(Of PlcComEventArgs)
        Dim closed As New BlockingCollection(Of EventArgs)
        Using encapsulation As New EIPEncapsulation With {.IPAddress = "127.0.0.1"}
            AddHandler encapsulation.UnconnectedDataReceived, Sub(s, e) replies.Add(e)
            AddHandler encapsulation.ConnectedDataReceived, Sub(s, e) replies.Add(e)
            AddHandler encapsulation.ComError, Sub(s, e) errors.Add(e)
            AddHandler encapsulation.ConnectionClosed, Sub(s, e) closed.Add(e)
            encapsulation.SendRRData(New Byte() {&H54, 0}, 9, 77)
            Dim reply As PlcComEventArgs = Nothing
            Assert.True(replies.TryTake(reply, 5000))
            Assert.Equal(New Byte() {&HD4, 0}, reply.RawData)
            Assert.Equal(9, reply.TransactionNumber)
            Assert.Equal(77L, reply.OwnerObjectID)

            ' No answer: one -20, before CIP's shortest wait of 1000 ms ends.
            Dim watch As Stopwatch = Stopwatch.StartNew
            encapsulation.SendRRData(New Byte() {&H55, 0}, 10, 79)
            Dim failure As PlcComEventArgs = Nothing
            Assert.True(errors.TryTake(failure, 5000))
            Assert.InRange(watch.ElapsedMilliseconds, 0, 999)
            Assert.Equal(-20, failure.ErrorId)
            Assert.Equal(10, failure.TransactionNumber)
            Assert.Equal(79L, failure.OwnerObjectID)
            Assert.True(closed.TryTake(Nothing, 1000))

            ' A reply cut short by the peer's close ends the connection at once, then its -20.
            watch.Restart()
            encapsulation.SendRRData(New Byte() {&H56, 0}, 11, 80)
            Assert.True(closed.TryTake(Nothing, 5000))
            Assert.InRange(watch.ElapsedMilliseconds, 0, 500)
            Assert.True(errors.TryTake(failure, 5000))
            Assert.Equal(-20, failure.ErrorId)
            Assert.Equal(11, failure.TransactionNumber)

            encapsulation.SendUnitData(New Byte() {&H4C, 0}, &HABCDUI, 300, 78)
            Assert.True(replies.TryTake(reply, 5000))
            Assert.Equal(New Byte() {&HCC, 0}, reply.RawData)
            Assert.Equal(300, reply.TransactionNumber)
            Assert.Equal(78L, reply.OwnerObjectID)
            Assert.Empty(encapsulation.SendQue)
            Assert.Empty(errors)
        End Using
        listener.Stop()
        ' Each closed connection needs a new session.
        Assert.Equal(New UInteger() {0, 0, 0, &H1234, &H1234, &H1234, &H1234}, sessions.OrderBy(Function(s) s))
    End Sub

End Class
