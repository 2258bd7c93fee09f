Public Class ProcessTests

    ''' <summary>
    ''' Starts a copy of sleep under a name of its own, which no other process has.
    ''' </summary>
    Private Function StartSleep(ByVal Name As String) As Process
        Dim Copy As String = Path.Combine(Path.GetTempPath(), Name)
        If Not File.Exists(Copy) Then File.Copy("/bin/sleep", Copy)
        Return Process.Start(Copy, "60")
    End Function

    <Fact>
    Public Sub ProcessStartedCountsThenStopped()
        Dim First = StartSleep("hwtstarted")
        Dim Second As Process = Nothing
        Dim R = WaitThrough(Sub() Second = StartSleep("hwtstarted"), "ProcessStarted:hwtstarted.exe", "ProcessCount:2")
        Assert.Equal(0, R.Code)
        Assert.Contains("2 processes running.", R.Output)

        First.Kill()
        R = WaitThrough(AddressOf Second.Kill, "ProcessStopped:hwtstarted")
        Assert.Equal(0, R.Code)
        Assert.Contains("Processes still running: 1", R.Output)
        Assert.Contains("Processes stopped.", R.Output)
    End Sub

    <Fact>
    Public Sub ProcessReadyFindsTheProcessesAndGivesUp()
        ' Under Mono, Process.Responding is always False, so the wait ends through GiveUp.
        Dim Sleeper = StartSleep("hwtready")
        Try
            Dim R = Run(Mono("ProcessReady:hwtready", "GiveUp:2"))
            Assert.Equal(1, R.Code)
            Assert.Contains("Processes running: 1", R.Output)
        Finally
            Sleeper.Kill()
        End Try
    End Sub

End Class
