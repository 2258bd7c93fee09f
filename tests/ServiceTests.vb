''' <summary>
''' Through the services stand-in in stubs/, with cron's init script, which the install command puts
''' on the machine.
''' </summary>
Public Class ServiceTests

    Private Const Cron As String = "/etc/init.d/cron"

    <Fact>
    Public Sub ServiceListShowsNameDisplayNameAndStatus()
        ' Stopping cron first makes the status column read Stopped and gives the start wait a
        ' stopped service to begin from.
        Shell(Cron, "stop")
        Dim R = Run(Mono("ServiceList"))
        Assert.Equal(0, R.Code)
        ' The columns are padded with underscores, so the pattern allows any run of them between
        ' the fields.
        Assert.Matches("cron_+Regular background program processing daemon_+Stopped", R.Output)
    End Sub

    <Fact>
    Public Sub ServiceStartedThenStopped()
        Shell(Cron, "stop")
        Dim R = WaitThrough(Sub() Shell(Cron, "start"), "ServiceStarted:cron")
        Assert.Equal(0, R.Code)
        Assert.Contains("ServiceStarted.", R.Output)

        ' The machine is named after a second colon; this machine's own name is accepted.
        R = WaitThrough(Sub() Shell(Cron, "stop"), "ServiceStopped:cron:" & Environment.MachineName)
        Assert.Equal(0, R.Code)
        Assert.Contains("ServiceStopped.", R.Output)
    End Sub

    <Fact>
    Public Sub UnknownServiceOrOtherMachineIsAnError()
        Dim R = Run(Mono("ServiceStarted:hwaitfor-nosuch"))
        ' Exit 3, not the 4 of a bad argument: the name only proves wrong when the service is
        ' looked up.
        Assert.Equal(3, R.Code)
        Assert.Contains("'hwaitfor-nosuch' was not found", R.Output)
        R = Run(Mono("ServiceList:otherhost"))
        Assert.Equal(3, R.Code)
        Assert.Contains("computer 'otherhost'", R.Output)
    End Sub

End Class
