Imports System.Text
Imports SeltaVel.AdvancedHMI.Drivers.Omron

Public Class OmronTests

    <Fact>
    Public Sub HostLinkFrameCarriesItsCheckCharactersAndAReplyParsesBack()
        Dim request As New HostLinkFrame(0, "rd", Encoding.ASCII.GetBytes("00000002"))
        Assert.Equal("@00RD0000000254*" & vbCr, Encoding.ASCII.GetString(request.GetByteStream))

        Dim reply As New HostLinkFrame(Encoding.ASCII.GetBytes("@00RD001234000052*" & vbCr))
        Assert.Equal("RD", reply.HeaderCode)
        Assert.Equal(0, reply.EndCode)
        Assert.Equal(New Byte() {&H12, &H34, 0, 0}, reply.EncapsulatedData)

        Dim unit12 As New HostLinkFrame(12, "RD", Nothing)
        Assert.Equal(12, New HostLinkFrame(unit12.GetByteStream).UnitNumber)
        Assert.Equal(12, New HostLinkFrame(New List(Of Byte)(unit12.GetByteStream)).UnitNumber)
    End Sub

    <Fact>
    Public Sub FinsFrameIsWrittenAndReadBack()
        Dim frame As New FINSFrame With {.GatewayCount = GatewayCountOption.Eight, .DA1 = 5, .SA1 = 9, .SID = 3, .CommandCode = &H101}
        frame.Data.AddRange({&H82, 0, &H64, 0, 0, 1})
        Dim bytes As Byte() = frame.GetBytes
        Assert.Equal(New Byte() {&H80, 0, 7, 0, 5, 0, 0, 9, 0, 3, 1, 1, &H82, 0, &H64, 0, 0, 1}, bytes)

        Dim parsed As New FINSFrame(bytes, 0, bytes.Length)
        Assert.Equal(GatewayCountOption.Eight, parsed.GatewayCount)
        Assert.Equal(&H101US, parsed.CommandCode)
        Assert.Equal(frame.Data, parsed.Data)
        Assert.Equal(bytes, parsed.GetBytes)
    End Sub

    <Fact>
    Public Sub FinsQueueGivesTheLowestPriorityFirstAndRefusesADuplicateKey()
        Dim queue As New FINSPriorityQueue
        queue.EnQueue(New FINSFrame With {.Priority = 5}, 10)
        queue.EnQueue(New FINSFrame With {.Priority = 1, .SID = 7}, 11)
        queue.EnQueue(New FINSFrame With {.Priority = 3}, 12)
        Assert.Equal(11, queue.FindHighestPriority)
        Assert.Equal(7, queue.Peek.SID)
        queue.DeQueue(11)
        Assert.Equal(12, queue.FindHighestPriority)

        Dim ex = Assert.Throws(Of PLCDriverException)(Sub() queue.EnQueue(New FINSFrame, 10))
        Assert.Equal(120, ex.ErrorCode)
    End Sub

End Class
