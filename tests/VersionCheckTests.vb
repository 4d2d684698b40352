Public Class VersionCheckTests

    <Fact>
    Public Sub VersionCheckRefusesConstructionOutsideTheFullSolution()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Assert.Contains(dir, Assert.ThrowsAny(Of Exception)(Function() New Drivers.Omron.HostLinkDataLinkLayer()).Message)
        Assert.Contains(dir, Assert.ThrowsAny(Of Exception)(Function() New Drivers.ModbusRTU.ModbusRTUDataLinkLayer()).Message)
        Assert.Contains(dir, Assert.ThrowsAny(Of Exception)(Function() New CIPforCLX()).Message)
    End Sub

End Class
