Public Class TimeTests

    <Fact>
    Public Sub TimeInSecondsAndColonForms()
        ' Each counts down from its seconds, so the first number shown is the span read.
        Dim Forms = {"Time:3", "Time:0:02", "Time:0:00:02", "Time:0:0:0:2"}
        Dim Started = Forms.Select(Function(F) Start(Mono(F))).ToList
        For n As Integer = 0 To Forms.Length - 1
            Dim R = Finish(Started(n))
            Assert.Equal(0, R.Code)
            Assert.StartsWith(If(n = 0, "3", "2") & " to go.", R.Output.Split(vbLf)(2))
            Assert.Contains("Time is up.", R.Output)
            Assert.Matches("Elapsed time: 00:00:0[2-5]", R.Output)
        Next
    End Sub

    <Fact>
    Public Sub DateTimeTodayAndTheDaysOfALongCountdown()
        Dim Soon = Start(Mono("DateTime:" & Date.Now.AddSeconds(3).ToString("HH:mm:ss")))
        ' A time given in UTC, on a machine five hours behind it.
        Dim InUTC = Start({"env", "TZ=Etc/GMT+5"}.Concat(Mono("DateTime:" & Date.UtcNow.AddSeconds(3).ToString("yyyy-MM-ddTHH:mm:ssZ"))))
        ' Three days ahead the countdown shows the days in front, in the form Time: reads.
        Dim Later = Start(Mono("DateTime:" & Date.Now.AddDays(3).AddMinutes(30).ToString("yyyy-MM-ddTHH:mm:ss")))
        Thread.Sleep(1500)
        Later.Kill()
        Assert.Matches("3:00:29:\d\d to go\.", Finish(Later).Output)
        Dim R = Finish(Soon)
        Assert.Equal(0, R.Code)
        Assert.Contains("Time is up.", R.Output)
        Assert.Equal(0, Finish(InUTC).Code)
    End Sub

    <Fact>
    Public Sub NewDayUnderFaketime()
        Dim R = Run({"faketime", Date.Today.ToString("yyyy-MM-dd") & " 23:59:57"}.Concat(Mono("NewDay")))
        Assert.Equal(0, R.Code)
        Assert.Contains("Time is up.", R.Output)
        Assert.Contains("EndUTC:       " & Date.Today.AddDays(1).ToString("yyyy-MM-dd") & "_00:00:0", R.Output)
    End Sub

End Class
