Imports System.Net
Imports System.Net.Sockets

Public Class NetworkTests

    ''' <summary>
    ''' Runs inside a network namespace of the test's own, whose lo starts down: 127.0.0.1 gives no reply.
    ''' </summary>
    Private Sub InNamespace(ByVal Test As Action(Of String))
        ' The name carries the test process id. The Finally deletes the namespace even when the
        ' test throws, so the next test can add one under the same name.
        Dim Ns As String = "hwaitfor-" & Environment.ProcessId
        Shell("ip", "netns", "add", Ns)
        Try
            Test(Ns)
        Finally
            Shell("ip", "netns", "delete", Ns)
        End Try
    End Sub

    Private Function StartIn(ByVal Ns As String, ParamArray Args() As String) As Process
        ' ip netns exec runs mono inside the namespace, so the program sees only that namespace's
        ' interfaces and its lo.
        Return Start({"ip", "netns", "exec", Ns}.Concat(Mono(Args)))
    End Function

    Private Sub SetLink(ByVal Ns As String, ByVal Link As String, ByVal State As String)
        Shell("ip", "netns", "exec", Ns, "ip", "link", "set", Link, State)
    End Sub

    <Fact>
    Public Sub PingNoReplyThenReply()
        InNamespace(
            Sub(Ns)
                Dim NoReply = StartIn(Ns, "PingNoReply:127.0.0.1", "Wait:50", "GiveUp:20")
                Dim R = Finish(NoReply)
                Assert.Equal(0, R.Code)
                Assert.Contains("Ping NoReply.", R.Output)

                ' Bringing lo up during the wait makes the replies start, which ends PingReply.
                R = ChangeDuring(StartIn(Ns, "PingReply:127.0.0.1", "GiveUp:20"), Sub() SetLink(Ns, "lo", "up"))
                Assert.Equal(0, R.Code)
                Assert.Contains("Ping Reply.", R.Output)
            End Sub)
    End Sub

    <Fact>
    Public Sub PingUpAndDownNeedAChangeOfState()
        InNamespace(
            Sub(Ns)
                ' The namespace is fresh and its lo is down, so the wait first sees no reply and
                ' then a reply once the change brings lo up.
                Dim R = ChangeDuring(StartIn(Ns, "PingUp:127.0.0.1", "Wait:100", "GiveUp:20"), Sub() SetLink(Ns, "lo", "up"))
                Assert.Equal(0, R.Code)
                Assert.Contains("PingUp.", R.Output)

                ' A target that answers from the start is no transition to up.
                R = Finish(StartIn(Ns, "PingUp:127.0.0.1", "Wait:100", "GiveUp:3"))
                ' lo was already up, so no change to up happens and GiveUp:3 ends the wait with
                ' exit 1.
                Assert.Equal(1, R.Code)

                ' lo is still up from the previous case, so taking it down is the change PingDown
                ' waits for.
                R = ChangeDuring(StartIn(Ns, "PingDown:127.0.0.1", "Wait:100", "GiveUp:20"), Sub() SetLink(Ns, "lo", "down"))
                Assert.Equal(0, R.Code)
                Assert.Contains("PingDown.", R.Output)

                ' With no address left on lo, each Send throws; a reply seen before that does not count.
                SetLink(Ns, "lo", "up")
                R = ChangeDuring(StartIn(Ns, "PingDown:127.0.0.1", "Wait:100", "GiveUp:20"),
                                 Sub() Shell("ip", "netns", "exec", Ns, "ip", "addr", "flush", "dev", "lo"))
                Assert.Equal(0, R.Code)
            End Sub)
    End Sub

    <Fact>
    Public Sub NetworkConnectedThenDisConnected()
        ' Through the WMI stand-in in stubs/: a veth pair whose hwaitfor0 end the test switches.
        InNamespace(
            Sub(Ns)
                ' A veth end is only up when its peer is up too. With hwaitfor1 up, the link state
                ' of hwaitfor0 alone decides what the program sees.
                Shell("ip", "netns", "exec", Ns, "ip", "link", "add", "hwaitfor0", "type", "veth", "peer", "name", "hwaitfor1")
                SetLink(Ns, "hwaitfor1", "up")
                ' hwaitfor0 is still down, so NetworkConnected finds no connection and gives up
                ' after 2 seconds with exit 1.
                Assert.Equal(1, Finish(StartIn(Ns, "NetworkConnected:hwaitfor0", "GiveUp:2")).Code)
                ' The name is given in upper case but must still match the interface hwaitfor0.
                Dim R = ChangeDuring(StartIn(Ns, "NetworkConnected:HWAITFOR0", "Wait:100", "GiveUp:20"), Sub() SetLink(Ns, "hwaitfor0", "up"))
                Assert.Equal(0, R.Code)
                Assert.Contains("Network connected.", R.Output)

                ' hwaitfor0 is now up, so the disconnected wait cannot end except through GiveUp.
                Assert.Equal(1, Finish(StartIn(Ns, "NetworkDisConnected:hwaitfor0", "GiveUp:2")).Code)
                R = ChangeDuring(StartIn(Ns, "NetworkDisConnected:hwaitfor0", "Wait:100", "GiveUp:20"), Sub() SetLink(Ns, "hwaitfor0", "down"))
                Assert.Equal(0, R.Code)
                Assert.Contains("Network disconnected.", R.Output)
            End Sub)
    End Sub

    <Fact>
    Public Sub PortOpenThenClosed()
        ' Port 0 lets the system choose a free port. Stopping that listener leaves the port
        ' closed, and a new listener on the same port opens it during the wait.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()

        Listener = New TcpListener(IPAddress.Loopback, Port)
        ' The port only opens when WaitThrough runs Listener.Start, 1.5 seconds after the program
        ' began polling.
        Dim R = WaitThrough(AddressOf Listener.Start, "PortOpen:127.0.0.1:" & Port)
        Assert.Equal(0, R.Code)
        Assert.Contains("PortOpen.", R.Output)

        ' localhost goes through the name lookup.
        R = WaitThrough(AddressOf Listener.Stop, "PortClose:localhost:" & Port)
        Assert.Equal(0, R.Code)
        Assert.Contains("PortClosed.", R.Output)
    End Sub

End Class
