''' <summary>
''' Through the services stand-in in stubs/, with cron's init script, which the install command puts
''' on the machine.
''' </summary>
Public Class ServiceTests

    Private Const Cron As String = "/etc/init.d/cron"

    <Fact>
    Public Sub ServiceListShowsNameDisplayNameAndStatus()
        Shell(Cron, "stop")
        Dim R = Run(Mono("ServiceList"))
        Assert.Equal(0, R.Code)
        Assert.Matches("cron_+Regular background program processing daemon_+Stopped", R.Output)
    End Sub

    <Fact>
    Public Sub ServiceStartedThenStopped()
        Shell(Cron, "stop")
        Dim Started = Start(Mono("ServiceStarted:cron", "Wait:100", "GiveUp:20"))
        Thread.Sleep(1500)
        Assert.False(Started.HasExited, "started while stopped")
        Shell(Cron, "start")
        Dim R = Finish(Started)
        Assert.Equal(0, R.Code)
        Assert.Contains("ServiceStarted.", R.Output)

        Dim Stopped = Start(Mono("ServiceStopped:cron:" & Environment.MachineName, "Wait:100", "GiveUp:20"))
        Thread.Sleep(1500)
        Assert.False(Stopped.HasExited, "stopped while running")
        Shell(Cron, "stop")
        R = Finish(Stopped)
        Assert.Equal(0, R.Code)
        Assert.Contains("ServiceStopped.", R.Output)
    End Sub

    <Fact>
    Public Sub UnknownServiceOrOtherMachineIsAnError()
        Dim R = Run(Mono("ServiceStarted:hwaitfor-nosuch"))
        Assert.Equal(3, R.Code)
        Assert.Contains("'hwaitfor-nosuch' was not found", R.Output)
        R = Run(Mono("ServiceList:otherhost"))
        Assert.Equal(3, R.Code)
        Assert.Contains("computer 'otherhost'", R.Output)
    End Sub

End Class
