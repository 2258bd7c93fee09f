''' <summary>
''' Runs the built program with bad, quiet, give-up and key arguments and checks only its exit code
''' and printed text. Each case is a separate mono process started through Run, or through Start and
''' Finish when the test must act while the program waits. The tests expect exit 4 for an argument
''' error, 1 when GiveUp ends a wait, 2 when the E key ends it and 0 when the awaited event happens.
''' </summary>
Public Class CommandLineTests

    <Fact>
    Public Sub HelpWithoutArguments()
        Dim R = Run(Mono())
        ' No arguments at all count as an argument error: exit 4, with the usage text and the
        ' reason.
        Assert.Equal(4, R.Code)
        Assert.Contains("Usage:", R.Output)
        Assert.Contains("No arguments.", R.Output)
    End Sub

    <Fact>
    Public Sub ArgumentErrorsEndWithTheirMessage()
        ' Each pair holds the argument words and a piece of text the output must contain.
        ' FileMaxAge:-5 fails because TimeStringToSpan parses with NumberStyles.None, which
        ' rejects a sign, and 1:2:3:4:5 has five parts, one more than PartSeconds covers.
        Dim Cases = {({"Bogus"}, "Unknown argument: Bogus"),
                     ({"Time:abc"}, "Time wrong"),
                     ({"Time:1:2:3:4:5"}, "Time wrong"),
                     ({"DateTime:2026-13-45"}, "DateTime wrong."),
                     ({"FileExist:x", "FileMaxAge:-5"}, "Getting FileMaxAge: Time wrong"),
                     ({"Time:1", "TimeOut:1"}, "TimeOut wrong"),
                     ({"Time:1", "Wait:0"}, "WaitTime wrong"),
                     ({"PortOpen:127.0.0.1"}, "PortNumber wrong."),
                     ({"ProcessStarted:x", "ProcessCount:0"}, "Must wait for at least one process."),
                     ({"PowerBatteryOver:150"}, "must be 0-100"),
                     ({"Wait:x"}, "Input string was not in a correct format")}
        For Each C In Cases
            Dim R = Run(Mono(C.Item1))
            Assert.True(R.Code = 4 AndAlso R.Output.Contains(C.Item2), String.Join(" ", C.Item1) & " gave " & R.Code & ": " & R.Output)
            ' An argument error ends the run before any wait begins, so no elapsed time is
            ' printed.
            Assert.DoesNotContain("Elapsed time", R.Output)
        Next
    End Sub

    <Fact>
    Public Sub QuietPrintsNothingOnSuccess()
        ' Lower case and a dash: names are matched case-insensitively after the dashes are trimmed.
        Dim R = Run(Mono("-quiet", "DateTime:" & Date.Now.AddSeconds(2).ToString("HH:mm:ss")))
        ' The target is two seconds ahead, so the run ends by itself with exit 0, and under -quiet
        ' neither stdout nor stderr has any text.
        Assert.Equal(0, R.Code)
        Assert.Equal("", R.Output)
    End Sub

    <Fact>
    Public Sub GiveUpEndsAPollingWaitButNotTime()
        ' The folder wait runs in the background while Run blocks for the two seconds of Time:2.
        ' GiveUp:1 ends the folder wait with exit 1, but the timed wait still reaches its end with
        ' exit 0.
        Dim Polling = Start(Mono("FolderExist:/nonexistent/hwaitfor", "GiveUp:1"))
        Dim Timed = Run(Mono("Time:2", "GiveUp:1"))
        Dim R = Finish(Polling)
        Assert.Equal(1, R.Code)
        Assert.Contains("Gave up.", R.Output)
        Assert.Equal(0, Timed.Code)
        Assert.Contains("Time is up.", Timed.Output)
    End Sub

    <Fact>
    Public Sub ExitOnEKeyTypedInATerminal()
        ' script gives the program a pseudo-terminal, so Console.KeyAvailable sees the keys typed.
        Dim P = Start({"script", "-qec", "mono " & Exe & " Time:30 ExitOnE", "/dev/null"})
        ' The sleeps give mono time to start and read the terminal; after the x the program must
        ' still be waiting.
        Thread.Sleep(2000)
        P.StandardInput.Write("x")
        P.StandardInput.Flush()
        Thread.Sleep(1500)
        Assert.False(P.HasExited, "another key ended the wait")
        P.StandardInput.Write("e")
        P.StandardInput.Flush()
        Dim R = Finish(P)
        Assert.Equal(2, R.Code)
        Assert.Contains("Key 'E' pressed.", R.Output)
    End Sub

End Class
