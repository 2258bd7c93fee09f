''' <summary>
''' Starts the built hWaitFor.exe under mono, as a user or a script does, and reads what it ends with.
''' </summary>
Public Module Program

    ''' <summary>
    ''' tests/bin/Config/net10.0/ holds the tests; src/bin/Config/net48/ holds the program.
    ''' </summary>
    Public ReadOnly Exe As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src", "bin",
        New DirectoryInfo(AppContext.BaseDirectory).Parent.Name, "net48", "hWaitFor.exe"))

    Public Class Result
        Public Code As Integer
        Public Output As String
    End Class

    ''' <summary>
    ''' The words that start the program with these arguments.
    ''' </summary>
    Public Function Mono(ParamArray Args() As String) As String()
        Return {"mono", Exe}.Concat(Args).ToArray
    End Function

    Public Function Start(ByVal Words As IEnumerable(Of String)) As Process
        Dim Info As New ProcessStartInfo(Words.First) With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        For Each Word As String In Words.Skip(1)
            Info.ArgumentList.Add(Word)
        Next
        Return Process.Start(Info)
    End Function

    ''' <summary>
    ''' Waits at most a minute for the program to end by itself; one that does not is killed.
    ''' </summary>
    Public Function Finish(ByVal P As Process) As Result
        Dim Out = P.StandardOutput.ReadToEndAsync
        Dim Err = P.StandardError.ReadToEndAsync
        If Not P.WaitForExit(60000) Then P.Kill(True)
        P.WaitForExit()
        Return New Result With {.Code = P.ExitCode, .Output = Out.Result & Err.Result}
    End Function

    Public Function Run(ByVal Words As IEnumerable(Of String)) As Result
        Return Finish(Start(Words))
    End Function

    ''' <summary>
    ''' Starts a wait, checks that it is still waiting, makes the change and reads how it ended.
    ''' </summary>
    Public Function WaitThrough(ByVal Change As Action, ParamArray Args() As String) As Result
        Return ChangeDuring(Start(Mono(Args.Concat({"Wait:100", "GiveUp:20"}).ToArray)), Change)
    End Function

    Public Function ChangeDuring(ByVal P As Process, ByVal Change As Action) As Result
        Thread.Sleep(1500)
        Assert.False(P.HasExited, String.Join(" ", P.StartInfo.ArgumentList) & " ended before the change")
        Change()
        Return Finish(P)
    End Function

    ''' <summary>
    ''' Runs a helper command that a test needs, such as ip, and fails the test when it fails.
    ''' </summary>
    Public Sub Shell(ParamArray Words() As String)
        Dim R As Result = Run(Words)
        Assert.True(R.Code = 0, String.Join(" ", Words) & ": " & R.Output)
    End Sub

End Module
