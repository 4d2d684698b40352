Public Class DF1Tests

    <Fact>
    Public Sub DetectComSettingsGivesUpWhenNoPortOpens()
        Using df1 As New DF1DataLinkLayerR1 With {.ComPort = "/dev/no-such-port", .BaudRate = 9600}
            Assert.Equal(-9, df1.SendENQ())
            Assert.Equal(-9, df1.DetectComSettings())
            Assert.Equal(0, df1.BaudRate)
        End Using
    End Sub

End Class
