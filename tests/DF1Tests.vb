Imports System.Collections.Concurrent

Public Class DF1Tests

    <Fact>
    Public Sub DetectComSettingsGivesUpWhenNoPortOpens()
        Using df1 As New DF1DataLinkLayerR1 With {.ComPort = "/dev/no-such-port", .BaudRate = 9600}
            Assert.Equal(-9, df1.SendENQ())
            Assert.Equal(-9, df1.DetectComSettings())
            Assert.Equal(0, df1.BaudRate)
        End Using
    End Sub

    <Fact>
    Public Sub SendOnAPortThatWillNotOpenEndsInOneNoResponseErrorPerPacket()
        Dim errors As New BlockingCollection(Of PlcComErrorEventArgs)
        Using df1 As New DF1DataLinkLayerR1 With {.ComPort = "/dev/no-such-port"}
            ' A subscriber that throws does not cost the next packet its own error.
            AddHandler df1.ComError, Sub(sender, e)
                                         errors.Add(e)
                                         If e.TransactionNumber = 1234 Then Throw New InvalidOperationException("subscriber failed")
                                     End Sub
            Assert.Equal(1234, df1.SendData(New Byte() {&HF, 0, 0, 0, &HA2, 2}, 1234, 55))
            Assert.Equal(1235, df1.SendData(New Byte() {&HF, 0, 0, 0, &HA2, 2}, 1235, 56))
            Dim failure As PlcComErrorEventArgs = Nothing
            Assert.True(errors.TryTake(failure, 10000))
            Assert.Equal(-20, failure.ErrorId)
            Assert.Equal(1234, failure.TransactionNumber)
            Assert.Equal(55L, failure.OwnerObjectID)
            Assert.True(errors.TryTake(failure, 10000))
            Assert.Equal(1235, failure.TransactionNumber)
            Assert.Equal(56L, failure.OwnerObjectID)
        End Using
        Assert.Empty(errors)
    End Sub

End Class
