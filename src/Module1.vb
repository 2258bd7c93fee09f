Imports System.Globalization
Imports System.IO
Imports System.Management
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports hWaitFor.hDateAndTime


Module Module1

    ''' <summary>
    ''' Every argument keyword is matched with this comparison, so "pingup:host" and "PingUp:host"
    ''' select the same action.
    ''' </summary>
    Private Const SCOIC As StringComparison = StringComparison.OrdinalIgnoreCase

    Private Enum ToDoEnum
        [Nothing]
        SleepForSeconds
        SleepUntil
        PingUp
        PingDown
        PingReply
        PingNoReply
        PortOpen
        PortClose
        ServiceStarted
        ServiceStopped
        ProcessStopped
        ProcessStarted
        ProcessReady
        FileExist
        FileGone
        FileContains
        FolderExist
        FolderGone
        NetworkNameConnected
        NetworkNameDisConnected
        PowerOnline
        PowerOffline
        PowerBatteryOver
        PowerBatteryUnder
    End Enum

    ''' <summary>
    ''' The declaration order gives the process exit codes 0 to 5, matching the list printed by
    ''' PrintHelp. ByeBye passes the value straight to Environment.Exit.
    ''' </summary>
    Private Enum ExitCodeEnum
        OK
        GaveUp
        UserExit
        OtherError
        ArgumentError
        Unknown
    End Enum

    ''' <summary>
    ''' Whole seconds for the Time action. After parsing it is raised to at least 1, so Time:0 still
    ''' waits one second.
    ''' </summary>
    Private SleepTime_s As Integer = 1
    Private TargetName As String = String.Empty
    ''' <summary>
    ''' Limits each ping and each TCP connect attempt. It is checked to lie between 2 and 10000 ms
    ''' whatever action is chosen.
    ''' </summary>
    Private ConnectionTimeOut_ms As Integer = 50
    ''' <summary>
    ''' Pause between two polls in every wait loop except the two sleep actions. It is checked to
    ''' lie between 2 and 3600000 ms.
    ''' </summary>
    Private WaitTime_ms As Integer = 1000
    Private ExitOnE As Boolean = False
    Private Quiet As Boolean = False
    ''' <summary>
    ''' Stays 0 unless PortOpen or PortClose carries a port. Those actions then require 1 to 65535,
    ''' so an omitted port is rejected.
    ''' </summary>
    Private PortNumber As Integer = 0
    Private ServiceName As String = String.Empty
    ''' <summary>
    ''' An empty or blank value is turned into "." by FixServiceRemoteMachine. ServiceController
    ''' treats "." as the local machine.
    ''' </summary>
    Private ServiceRemoteMachine As String = String.Empty
    ''' <summary>
    ''' Stored without a trailing ".exe", because Process.GetProcessesByName matches names without
    ''' the extension.
    ''' </summary>
    Private ProcessName As String = String.Empty
    ''' <summary>
    ''' The minimum number of matching processes for ProcessStarted and ProcessReady. Values under 1
    ''' are rejected during parsing.
    ''' </summary>
    Private ProcessCount As Integer = 1
    ''' <summary>
    ''' TimeSpan.Zero disables the limit. FileIsInTime tests both limits on every poll.
    ''' </summary>
    Private FileMaxAge As TimeSpan = TimeSpan.Zero
    Private FileMinAge As TimeSpan = TimeSpan.Zero
    Private NetworkName As String = String.Empty

    ''' <summary>
    ''' When left empty, FileContains is satisfied by any file longer than zero bytes.
    ''' </summary>
    Private Content As String = String.Empty
    ''' <summary>
    ''' A fraction from 0 to 1, the same scale as SystemInformation.PowerStatus.BatteryLifePercent.
    ''' An argument of 80 is stored as 0.8.
    ''' </summary>
    Private BatteryLevel As Single = 1.0!

    Private ToDo As ToDoEnum = ToDoEnum.Nothing

    ''' <summary>
    ''' Local time, compared with Date.Now in DoSleepUntil.
    ''' </summary>
    Private SleepUntil As Date

    ''' <summary>
    ''' Built once from the argument and reused on every poll. Callers call Refresh before each
    ''' read, because FileInfo keeps the values it read earlier.
    ''' </summary>
    Private FileInfo As FileInfo
    Private FolderInfo As DirectoryInfo

    ''' <summary>
    ''' ByeBye subtracts this from the end time to print the elapsed time.
    ''' </summary>
    Private StartUTC As DateTime
    ''' <summary>
    ''' Created only when GiveUp_s is above zero. Its Elapsed event fires on a thread-pool thread
    ''' while the main thread is still polling.
    ''' </summary>
    Private WithEvents GiveUpTimer As Timers.Timer
    Private GiveUp_s As Integer = 0

    ''' <summary>
    ''' Prints a roughly centred banner and the usage text.
    ''' </summary>
    Private Sub PrintHelp()

        Console.WriteLine()

        Try
            ' Writes one space for every two columns of spare width. With a window 80 wide and 30
            ' characters of text, n runs 0, 2 … 50, which gives 26 spaces. The Try is there
            ' because WindowWidth can throw when no console window is attached.
            For n As Integer = 0 To Console.WindowWidth - ("hWaitFor - 2011 - Renmetix Sybetro".Length) Step 2
                Console.Write(" ")
            Next
        Catch exx As Exception

        End Try

        Console.WriteLine("hWaitFor - " & "2011 - Renmetix Sybetro")

        Try
            For n As Integer = 0 To Console.WindowWidth - ("Release build: 2026-09-08".Length) Step 2
                Console.Write(" ")
            Next
        Catch exx As Exception

        End Try

        Console.WriteLine("Release build: " & "2026-09-08")

        ' The DateTime example line shows the current local time in round-trip "O" format, which
        ' is a form Date.Parse accepts back.
        Console.WriteLine _
 ("
   Usage:

Time:Seconds                               Or mm:ss or hh:mm:ss or dd:hh:mm:ss. Wait this long.
DateTime:" & Date.Now.ToString("O", CultureInfo.InvariantCulture) & " or partial fex 13:13 or 2020-01-01. Partial time is today.
NewDay                                     Next 00:00:01.

PingUp:Target                              Wait for NoReply to Reply transition.
PingDown:Target                            Wait for Reply to NoReply transition.
PingReply:Target                           Wait for Reply.
PingNoReply:Target                         Wait for NoReply.

PortOpen:Target:Port                       Wait for port to be open.
PortClose:Target:Port                      Wait for port to be closed.

Timeout:milliseconds                       ms timeout for each ping and TCP test (default 50).
Wait:milliseconds                          ms between tests (default 1000).

ServiceList:RemoteMachine                  List service names and display names. Blank RemoteMachine means local.
ServiceStarted:ServiceName:RemoteMachine   Wait for service to be started.
ServiceStopped:ServiceName:RemoteMachine   Wait for service to be stopped.

ProcessStopped:Name                        Wait for process to be stopped.
ProcessStarted:Name                        Wait for process to be started.
ProcessReady:Name                          Wait for process to be started and UI responding.
ProcessCount:1                             Wait for for this many processes with ProcessStarted or ProcessReady.

FileMaxAge:Time                            Max age for FileExist and FileContains. (Wait for update). Same format as Time.
FileMinAge:Time                            Min age for FileExist and FileContains. (Wait for ready). Same format as Time.
                                             MinAge and MaxAge can be used together.
FileExist:PathName                         Wait for file to exist.
FileGone:PathName                          Wait for file to be gone.
Content:Text                               Content for FileContains.
                                             If Content is 0-length wait for file larger than 0 byte.
FileContains:PathName                      Wait for file to exist, then check for a line with Content.

FolderExist:PathName                       Wait for folder to exist.
FolderGone:PathName                        Wait for folder to be gone.

NetworkConnected:Name                      Wait for network name to be connected. Usually SSID if Wifi. Listed under Status in 'Control Panel\Network and Internet\Network Connections'.
NetworkDisConnected:Name                   Wait for network name to be disconnected.

PowerOnline                                Wait for external power.
PowerOffline                               Wait for battery power.
PowerBatteryOver:Percent                   Wait for battery level to be equal or more.
PowerBatteryUnder:Percent                  Wait for battery level to be equal or less.

GiveUp:Seconds                             s before giving up with error (default 0 = never).
ExitOnE                                    Exit on user keypress E or e.

Quiet                                      Only write errors.

   Exit code: 0=OK, 1=GaveUp, 2=UserExit, 3=OtherError, 4=ArgumentError, 5=Unknown.
")

    End Sub

    ''' <summary>
    ''' The only way the program ends. Because Environment.Exit never returns, every loop relies on
    ''' this call to stop. With Quiet set nothing at all is printed, including the message.
    ''' </summary>
    Private Sub ByeBye(ByVal ExitCode As ExitCodeEnum, ByVal Message As String)

        If Quiet = False Then
            Console.WriteLine(Message)

            ' Argument errors print only the message. Every other ending also prints the UTC end
            ' time and the time elapsed since StartUTC.
            If ExitCode <> ExitCodeEnum.ArgumentError Then
                Dim EndUTC As Date = Date.UtcNow
                Console.Write("EndUTC:       ")
                Console.WriteLine(EndUTC.ToString("yyyy-MM-dd_HH:mm:ss"))
                Console.Write("Elapsed time: ")
                Console.WriteLine(TimeSpanToShortString(EndUTC - StartUTC))
            End If

        End If

        ' Ends the whole process, including when called from the GiveUp timer thread while the
        ' main loop is still sleeping.
        Environment.Exit(ExitCode)

    End Sub

    ''' <summary>
    ''' Runs on the timer thread. The first tick exits the process, so the timer never needs
    ''' stopping.
    ''' </summary>
    Private Sub GiveUpTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles GiveUpTimer.Elapsed
        ByeBye(ExitCodeEnum.GaveUp, "Gave up.")
    End Sub

    Sub Main()

        ' Parsing has not run yet, so Quiet still holds its False default here and StartUTC is
        ' always recorded.
        If Quiet = False Then StartUTC = Date.UtcNow
        CommandLineToSettings()

        If Quiet = False Then
            Console.WriteLine("StartUTC: " & StartUTC.ToString("yyyy-MM-dd_HH:mm:ss"))
        End If

        ' The two sleep actions run before the timer is created, so GiveUp has no effect on Time,
        ' DateTime or NewDay.
        If ToDo = ToDoEnum.SleepForSeconds Then
            DoSleepForSeconds()

        ElseIf ToDo = ToDoEnum.SleepUntil Then
            DoSleepUntil()

        Else

            If GiveUp_s > 0 Then
                GiveUpTimer = New Timers.Timer
                ' Seconds are converted to the timer's millisecond interval. GiveUp:30 gives
                ' 30000.
                GiveUpTimer.Interval = GiveUp_s * 1000
                GiveUpTimer.Start()
            End If

            If ToDo = ToDoEnum.PingUp Then
                DoPing()

            ElseIf ToDo = ToDoEnum.PingDown Then
                DoPing()

            ElseIf ToDo = ToDoEnum.PingReply Then
                DoPing()

            ElseIf ToDo = ToDoEnum.PingNoReply Then
                DoPing()

            ElseIf ToDo = ToDoEnum.PortOpen Then
                DoPortOpen()

            ElseIf ToDo = ToDoEnum.PortClose Then
                DoPortClose()

            ElseIf ToDo = ToDoEnum.ServiceStarted Then
                DoServiceStarted()

            ElseIf ToDo = ToDoEnum.ServiceStopped Then
                DoServiceStopped()

            ElseIf ToDo = ToDoEnum.ProcessStopped Then
                DoProcessStopped()

            ElseIf ToDo = ToDoEnum.ProcessStarted Then
                DoProcessStarted()

            ElseIf ToDo = ToDoEnum.ProcessReady Then
                DoProcessReady()

            ElseIf ToDo = ToDoEnum.FileExist Then
                DoFileExist()

            ElseIf ToDo = ToDoEnum.FileGone Then
                DoFileGone()

            ElseIf ToDo = ToDoEnum.FileContains Then
                DoFileContains()

            ElseIf ToDo = ToDoEnum.FolderExist Then
                DoFolderExist()

            ElseIf ToDo = ToDoEnum.FolderGone Then
                DoFolderGone()

            ElseIf ToDo = ToDoEnum.NetworkNameConnected Then
                DoNetworkNameConnected()

            ElseIf ToDo = ToDoEnum.NetworkNameDisConnected Then
                DoNetworkNameDisConnected()

            ElseIf ToDo = ToDoEnum.PowerOnline Then
                DoPowerOnline()

            ElseIf ToDo = ToDoEnum.PowerOffline Then
                DoPowerOffline()

            ElseIf ToDo = ToDoEnum.PowerBatteryOver Then
                DoPowerBatteryOver()

            ElseIf ToDo = ToDoEnum.PowerBatteryUnder Then
                DoPowerBatteryUnder()

            Else
                ByeBye(ExitCodeEnum.ArgumentError, "Nothing to do.")

            End If

        End If

        ' Reached only if a routine returns. Each shown routine either loops forever or ends in
        ' ByeBye, so this reports Unknown.
        ByeBye(ExitCodeEnum.Unknown, "?")

    End Sub

    '------------------------------------SleepUntil-----------------------------
    Private Sub DoSleepUntil()

        ' Checks the local clock against SleepUntil. It ends only once the target is strictly
        ' passed, and because of the fixed 2345 ms pause it can end up to about 2.3 s late.
        While 1 = 1

            Dim NowDate As Date = Date.Now

            If NowDate > SleepUntil Then
                ByeBye(ExitCodeEnum.OK, "Time is up.")
            End If

            If Quiet = False Then
                Console.Write(TimeSpanToShortString(SleepUntil - NowDate))
                ' The trailing spaces wipe out what is left of a longer previous line. vbCr then
                ' returns the cursor so the countdown redraws in place.
                Console.Write(" to go." & "                    ")
                Console.Write(vbCr)

            End If


            ExitIfEPressed()
            ' A fixed pause is used here, so Wait:… does not change how often this loop checks.
            Threading.Thread.Sleep(2345)

        End While

    End Sub
    '----------------------------end  SleepUntil-------------------------------

    '---------------------------SleepForSeconds--------------------------------
    Private Sub DoSleepForSeconds()

        ' Counts from SleepTime_s down to 1, sleeping one second after each step. Time:5 shows 5
        ' down to 1 and waits five seconds.
        For n As Integer = SleepTime_s To 1 Step -1

            If Quiet = False Then
                Console.Write(n.ToString("N0"))
                Console.Write(" to go." & "                    ")
                Console.Write(vbCr)
            End If

            ExitIfEPressed()
            ' The whole wait is about SleepTime_s seconds plus the time spent writing.
            Threading.Thread.Sleep(1000)
        Next

        ByeBye(ExitCodeEnum.OK, "Time is up.")

    End Sub
    '--------------------------end SleepForSeconds-----------------------------

    '--------------------------ExitIfEPressed----------------------------------
    Private Sub ExitIfEPressed()

        ' Never blocks. A key is read only when one is waiting, and ReadKey(True) keeps it from
        ' echoing. Any other key is consumed and ignored. Key.E is the physical key, so both e and
        ' E count.
        If ExitOnE = True Then
            If Console.KeyAvailable = True Then
                Dim Key As ConsoleKeyInfo = Console.ReadKey(True)
                If Key.Key = ConsoleKey.E Then
                    ByeBye(ExitCodeEnum.UserExit, "Key 'E' pressed.")
                End If
            End If
        End If

    End Sub
    '----------------------------end ExitIfEPressed-----------------------------

    '----------------------------PingUp-----------------------------------------

    Private Sub DoPing()

        ' Polls the target and keeps a window of the last ten results, where 1 means reply and 0
        ' means none. The window is smoothed into an up or down state with a dead band. PingUp and
        ' PingDown exit on a change of that state, PingNoReply exits on the down state, and
        ' PingReply exits at the first reply.
        Dim Reply As PingReply
        Dim Pingen As New Ping
        Dim SendBuffer As Byte() = Encoding.ASCII.GetBytes("LazyCat")
        ' Grows to 11 entries and is trimmed back to 10, so the first decision comes on the
        ' eleventh poll. With Wait:1000 that is about eleven seconds in.
        Dim PingReplyBuffer As New List(Of Integer)

        ' Smoothed state. It becomes 1 when more than 4 of the last 10 pings replied and 0 when
        ' fewer than 2 did. For totals of 2 to 4 it keeps its previous value.
        Dim Last As Integer = 0
        Dim LastStage As Integer = 0

        ' PingUp starts as if the target were up. The first evaluated window therefore cannot fire
        ' even when the target is up, and a down state must be seen first. PingDown starts from 0
        ' and so must see up before down.
        If ToDo = ToDoEnum.PingUp Then LastStage = 1

        Do

            Reply = Nothing

            ' Addresses come IPv4 first. The first successful reply ends the round. A failure on
            ' one address just moves on to the next, and Reply holds the last attempt.
            For Each PingIP As IPAddress In GetIPs()

                WriteLineIfChanged(PingIP.ToString)

                Try
                    ' Sends the fixed ASCII payload and waits at most ConnectionTimeOut_ms.
                    ' Exceptions such as an unreachable network are printed and the next address
                    ' is tried.
                    Reply = Pingen.Send(PingIP, ConnectionTimeOut_ms, SendBuffer)
                    If Reply.Status = IPStatus.Success Then
                        Exit For
                    End If
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try

            Next

            ' PingReply exits on the first reply without waiting for the window.
            If Reply Is Nothing = False AndAlso Reply.Status = IPStatus.Success Then

                If ToDo = ToDoEnum.PingReply Then
                    ByeBye(ExitCodeEnum.OK, "Ping Reply.")
                End If

                PingReplyBuffer.Add(1)

            Else
                PingReplyBuffer.Add(0)

            End If

            ' Drops the oldest entry and sums the rest.
            If PingReplyBuffer.Count > 10 Then
                PingReplyBuffer.RemoveAt(0)
                Dim Total As Integer = 0

                For Each n As Integer In PingReplyBuffer
                    Total += n
                Next

                ' Worked values: 5 replies out of 10 makes Last 1, 1 reply makes it 0, and 3
                ' replies leave it as it was.
                If Total > 4 Then
                    Last = 1
                ElseIf Total < 2 Then
                    Last = 0
                End If

                ' The non-short-circuit And evaluates all three parts, which is harmless because
                ' they are plain comparisons.
                If ToDo = ToDoEnum.PingUp And LastStage = 0 And Last = 1 Then
                    ByeBye(ExitCodeEnum.OK, "PingUp.")
                ElseIf ToDo = ToDoEnum.PingDown And LastStage = 1 And Last = 0 Then
                    ByeBye(ExitCodeEnum.OK, "PingDown.")
                ElseIf ToDo = ToDoEnum.PingNoReply And Last = 0 Then
                    ByeBye(ExitCodeEnum.OK, "Ping NoReply.")
                End If

                ' Remembering this window's state lets the next window detect a change.
                LastStage = Last

            End If

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub
    '---------------------------end PingUp----------------------------------------

    '----------------------------PortOpen-----------------------------------------

    Private Sub DoPortOpen()

        ' Succeeds on the first address where a TCP connection completes within
        ' ConnectionTimeOut_ms. A refused connection makes Wait throw and a slow one throws
        ' TimeoutException. Both are swallowed, so the loop goes on to the next address or round.
        Do

            For Each TestIP As IPAddress In GetIPs()

                WriteLineIfChanged(TestIP.ToString)

                Try


                    Using TC As New TcpClient(TestIP.AddressFamily)
                        TC.SendTimeout = ConnectionTimeOut_ms
                        TC.ReceiveTimeout = ConnectionTimeOut_ms

                        ' Wait returns False on timeout. Throwing here skips the ByeBye below, and
                        ' the Using block still disposes the client.
                        If TC.ConnectAsync(TestIP, PortNumber).Wait(ConnectionTimeOut_ms) = False Then Throw New TimeoutException
                    End Using


                    ' Reached only when the connect finished in time. The client has already been
                    ' disposed at this point.
                    ByeBye(ExitCodeEnum.OK, "PortOpen.")

                Catch ex As Exception

                End Try

            Next

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub
    '---------------------------end PortOpen----------------------------------------

    '----------------------------PortClose----------------------------------------

    Private Sub DoPortClose()

        Do

            ' Assumes the port is closed until some address accepts a connection in this round. A
            ' timeout counts as closed just as a refusal does.
            Dim PortIsClosed As Boolean = True

            For Each TestIP As IPAddress In GetIPs()

                WriteLineIfChanged(TestIP.ToString)

                Try

                    Using TC As New TcpClient(TestIP.AddressFamily)
                        TC.SendTimeout = ConnectionTimeOut_ms
                        TC.ReceiveTimeout = ConnectionTimeOut_ms
                        If TC.ConnectAsync(TestIP, PortNumber).Wait(ConnectionTimeOut_ms) = False Then Throw New TimeoutException
                    End Using

                    PortIsClosed = False

                    ' One accepting address is enough to fail the round, so the remaining
                    ' addresses are not tried.
                    Exit For

                Catch ex As Exception

                End Try

            Next

            ' True only if every resolved address refused or timed out during this round.
            If PortIsClosed = True Then
                ByeBye(ExitCodeEnum.OK, "PortClosed.")
            End If

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub
    '---------------------------end PortClose----------------------------------------

    '---------------------------ServiceStarted---------------------------------------
    Private Sub DoServiceStarted()
        ' A new ServiceController is made on every pass, so Status is read fresh. Any error, such
        ' as an unknown service name or an unreachable machine, ends the run with OtherError
        ' instead of retrying. Non-running states like StartPending are printed only when they
        ' change.
        Do

            Try
                Dim SC As New ServiceController(ServiceName, ServiceRemoteMachine)
                If SC.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    ByeBye(ExitCodeEnum.OK, "ServiceStarted.")
                Else
                    WriteLineIfChanged(SC.Status.ToString)
                End If
                ' Not reached on success, because ByeBye has already exited.
                SC.Dispose()

            Catch ex As Exception
                ByeBye(ExitCodeEnum.OtherError, ex.Message)
            End Try

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub
    '-----------------------------end ServiceStarted--------------------------------

    '---------------------------ServiceStopped---------------------------------------
    Private Sub DoServiceStopped()
        ' Same pattern as DoServiceStarted, waiting for Stopped instead. Errors end the run with
        ' OtherError.
        Do

            Try
                Dim SC As New ServiceController(ServiceName, ServiceRemoteMachine)
                If SC.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                    ByeBye(ExitCodeEnum.OK, "ServiceStopped.")
                Else
                    WriteLineIfChanged(SC.Status.ToString)
                End If
                SC.Dispose()

            Catch ex As Exception
                ByeBye(ExitCodeEnum.OtherError, ex.Message)
            End Try

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub
    '-----------------------------end ServiceStopped--------------------------------

    '------------------------------ListServices-------------------------------------

    Private Sub ListServices()

        ' Three parallel lists share one index per service. Two maximum lengths are measured so
        ' the columns line up.
        Dim NameList As New List(Of String)
        Dim DisplayNameList As New List(Of String)
        Dim NameMaxLength, DisplayNameMaxLength As Integer
        Dim StatusList As New List(Of String)

        Try
            For Each sc As ServiceController In ServiceController.GetServices(ServiceRemoteMachine)
                NameList.Add(sc.ServiceName)
                DisplayNameList.Add(sc.DisplayName)
                StatusList.Add(sc.Status.ToString)

                If sc.ServiceName.Length > NameMaxLength Then
                    NameMaxLength = sc.ServiceName.Length
                End If

                If sc.DisplayName.Length > DisplayNameMaxLength Then
                    DisplayNameMaxLength = sc.DisplayName.Length
                End If

            Next
        Catch ex As Exception
            ByeBye(ExitCodeEnum.OtherError, ex.Message)
        End Try

        Console.WriteLine()

        ' Adds a gap of at least two fill characters. With a longest name of 10 characters, every
        ' name is padded to 12.
        NameMaxLength += 2
        DisplayNameMaxLength += 2

        For n As Integer = 0 To NameList.Count - 1
            ' Underscores are used as padding so each row can be followed across wide columns.
            Console.Write(NameList(n).PadRight(NameMaxLength, "_"c))
            Console.Write(DisplayNameList(n).PadRight(DisplayNameMaxLength, "_"c))
            Console.Write(StatusList(n))
            Console.WriteLine()
        Next

        Console.WriteLine()

    End Sub
    '------------------------------end ListServices-------------------------------------

    '-------------------------------ProcessStopped---------------------------------------

    Private Sub DoProcessStopped()
        Do

            Try
                ' This local ProcessCount hides the module field, so the ProcessCount argument
                ' does not affect this wait. It ends only when no process of that name remains.
                Dim ProcessCount As Integer = Process.GetProcessesByName(ProcessName).Length

                If ProcessCount = 0 Then
                    ByeBye(ExitCodeEnum.OK, "Processes stopped.")
                Else
                    WriteLineIfChanged("Processes still running: " & ProcessCount.ToString)
                End If

            Catch ex As Exception
                ByeBye(ExitCodeEnum.OtherError, ex.Message)
            End Try

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub
    '-----------------------------end ProcessStopped--------------------------------

    '---------------------------ProcessStarted---------------------------------------
    Private Sub DoProcessStarted()
        Do

            Try
                ' Compared with the module-level ProcessCount. With ProcessCount:2, two processes
                ' of that name must be running at once.
                Dim ThisProcessCount As Integer = Process.GetProcessesByName(ProcessName).Length

                If ThisProcessCount >= ProcessCount Then
                    ByeBye(ExitCodeEnum.OK, ThisProcessCount.ToString & " processes running.")
                End If

            Catch ex As Exception
                ByeBye(ExitCodeEnum.OtherError, ex.Message)
            End Try

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub
    '-----------------------------end ProcessStarted--------------------------------

    '---------------------------ProcessReady---------------------------------------
    Private Sub DoProcessReady()
        Do

            Try
                ' Every matching process must be responding, and there must be at least
                ' ProcessCount of them.
                Dim PList() As Process = Process.GetProcessesByName(ProcessName)
                Dim RespondingCount As Integer = 0
                For Each P As Process In PList
                    If P.Responding Then
                        RespondingCount += 1
                    End If
                Next

                WriteLineIfChanged("Processes running: " & PList.Length.ToString & "  . Processes ready: " & RespondingCount.ToString)
                ' With 3 running, 2 responding and ProcessCount 2, this waits, because 3 differs
                ' from 2.
                If PList.Length >= ProcessCount AndAlso PList.Length = RespondingCount Then
                    ByeBye(ExitCodeEnum.OK, RespondingCount.ToString & " processes ready.")
                End If

            Catch ex As Exception
                ByeBye(ExitCodeEnum.OtherError, ex.Message)
            End Try

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub
    '-----------------------------end ProcessReady--------------------------------

    '---------------------------FileExist---------------------------------------

    Private Sub DoFileExist()

        ' Polls until the file exists and its last write time lies within the age limits. Read
        ' errors are printed and polling goes on.
        Do

            Try
                FileInfo.Refresh()

                If FileInfo.Exists = True Then

                    If FileIsInTime(FileInfo) = True Then
                        ByeBye(ExitCodeEnum.OK, "File exists.")
                    End If

                End If

            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub

    ''' <summary>
    ''' Checks the age of the file's last write in UTC against the optional limits. Both limits at
    ''' zero always gives True. Set together, the age must fall between FileMinAge and FileMaxAge.
    ''' </summary>
    Private Function FileIsInTime(ByVal FI As FileInfo) As Boolean

        ' With MaxAge 00:05:00 and a file written 10 minutes ago, write time + 5 minutes is
        ' already past, so the file is too old.
        If FileMaxAge <> TimeSpan.Zero Then
            If FI.LastWriteTimeUtc + FileMaxAge < Date.UtcNow Then
                Return False
            End If
        End If

        ' With MinAge 00:00:30 and a file written 10 seconds ago, write time + 30 seconds is still
        ' ahead, so the file is too fresh.
        If FileMinAge <> TimeSpan.Zero Then
            If FI.LastWriteTimeUtc + FileMinAge > Date.UtcNow Then
                Return False
            End If
        End If

        Return True

    End Function

    '---------------------------end FileExist----------------------------------------

    Private Sub DoFileContains()

        ' After the existence and age checks, an empty Content needs only a non-empty file.
        ' Otherwise the file is read line by line from the start on every poll until some line
        ' contains Content.
        Do

            Try
                FileInfo.Refresh()
                If FileInfo.Exists = True Then

                    If FileIsInTime(FileInfo) = True Then

                        ' Zero-length files never match, with or without Content.
                        If Content.Length = 0 Then
                            If FileInfo.Length <> 0 Then
                                ByeBye(ExitCodeEnum.OK, "File exists with some content.")
                            End If

                        Else
                            'Find Content

                            If FileInfo.Length <> 0 Then
                                ' Reads only once the file has gone unmodified for more than two
                                ' seconds, so a file still being written is left alone.
                                If FileInfo.LastWriteTimeUtc + TimeSpan.FromSeconds(2) < Date.UtcNow Then
                                    ' The True argument lets the reader pick the encoding from a
                                    ' byte-order mark. Using closes the file before the next poll.
                                    Using SR As New IO.StreamReader(FileInfo.FullName, True)

                                        Do Until SR.EndOfStream = True

                                            ' The match is ordinal and case-sensitive, and it
                                            ' works one line at a time, so text that spans a line
                                            ' break never matches.
                                            If SR.ReadLine.IndexOf(Content, StringComparison.Ordinal) <> -1 Then
                                                ByeBye(ExitCodeEnum.OK, "File exists with " & Content)
                                            End If

                                        Loop

                                    End Using
                                End If
                            End If

                        End If


                    End If

                End If

            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub

    '------------------------FileGone---------------------------------------

    Private Sub DoFileGone()

        ' Exits once Refresh reports that the file no longer exists.
        Do

            Try
                FileInfo.Refresh()

                If FileInfo.Exists = False Then
                    ByeBye(ExitCodeEnum.OK, "File is gone.")
                End If

            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub

    '--------------------------FolderExist-------------------------------------
    Private Sub DoFolderExist()

        ' Same refresh-then-test loop as the file waits, for a directory.
        Do

            Try
                FolderInfo.Refresh()

                If FolderInfo.Exists = True Then
                    ByeBye(ExitCodeEnum.OK, "Folder exists.")
                End If

            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub

    '-------------------------- end FolderExist ------------------------------------


    '--------------------------FolderGone--------------------------------------
    Private Sub DoFolderGone()

        ' Exits as soon as the refreshed directory no longer exists.
        Do

            Try
                FolderInfo.Refresh()

                If FolderInfo.Exists = False Then
                    ByeBye(ExitCodeEnum.OK, "Folder is gone.")
                End If

            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)

        Loop

    End Sub

    '-------------------------- end FolderGone------------------------------------

    '--------------------------NetworkConnected--------------------------------------
    Private Sub DoNetworkNameConnected()

        ' Queries the local WMI namespace for connection profiles and looks for one whose Name
        ' equals NetworkName, ignoring case. The searcher is created once, and Get runs the query
        ' again on every pass, so newly connected profiles are seen.
        Using searcher As New ManagementObjectSearcher(New ManagementScope("\\.\root\Standardcimv2"), New SelectQuery("SELECT * FROM MSFT_NetConnectionProfile"))
            Do

                ' A profile that lacks Name or fails to read is skipped after its error is
                ' printed.
                For Each mo As ManagementObject In searcher.Get()
                    Try
                        If mo("Name") IsNot Nothing AndAlso mo("Name").ToString.Equals(NetworkName, StringComparison.OrdinalIgnoreCase) Then
                            ByeBye(ExitCodeEnum.OK, "Network connected.")
                        End If

                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                    End Try
                Next

                ExitIfEPressed()
                Threading.Thread.Sleep(WaitTime_ms)

            Loop
        End Using

    End Sub

    '-------------------------- end NetworkConnected------------------------------------

    '--------------------------NetworkDisconnected--------------------------------------
    Private Sub DoNetworkNameDisConnected()
        Dim Found As Boolean
        ' Disconnected means that no listed connection profile carries the name in this pass.
        Using searcher As New ManagementObjectSearcher(New ManagementScope("\\.\root\Standardcimv2"), New SelectQuery("SELECT * FROM MSFT_NetConnectionProfile"))
            Do
                ' Found is reset each pass so that a profile seen earlier does not count later.
                Found = False
                For Each mo As ManagementObject In searcher.Get()
                    Try
                        If mo("Name") IsNot Nothing AndAlso mo("Name").ToString.Equals(NetworkName, StringComparison.OrdinalIgnoreCase) Then
                            Found = True
                        End If

                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                    End Try
                Next

                If Found = False Then
                    ByeBye(ExitCodeEnum.OK, "Network disconnected.")
                End If

                ExitIfEPressed()
                Threading.Thread.Sleep(WaitTime_ms)

            Loop
        End Using

    End Sub

    '-------------------------- end NetworkDisconnected------------------------------------

    Private Sub DoPowerOnline()

        Do
            ' PowerStatus is read anew each time, so each pass sees the current state. Unknown
            ' line status matches neither this wait nor DoPowerOffline.
            If SystemInformation.PowerStatus.PowerLineStatus = PowerLineStatus.Online Then
                ByeBye(ExitCodeEnum.OK, "Power online.")
            End If

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)
        Loop

    End Sub

    Private Sub DoPowerOffline()

        Do
            ' Offline means the machine is running on battery.
            If SystemInformation.PowerStatus.PowerLineStatus = PowerLineStatus.Offline Then
                ByeBye(ExitCodeEnum.OK, "Power offline.")
            End If

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)
        Loop

    End Sub

    Private Sub DoPowerBatteryOver()
        Do
            ' Both values are fractions from 0 to 1. PowerBatteryOver:80 ends once the reading is
            ' 0.8 or more.
            If SystemInformation.PowerStatus.BatteryLifePercent >= BatteryLevel Then
                ' Multiplies by 100 to show a percentage, so 0.8 is printed as 80.
                ByeBye(ExitCodeEnum.OK, "Battery % is " & (SystemInformation.PowerStatus.BatteryLifePercent * 100).ToString)
            End If

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)
        Loop

    End Sub

    Private Sub DoPowerBatteryUnder()
        Do
            ' Inclusive bound, so PowerBatteryUnder:20 ends at a reading of 0.2 or less.
            If SystemInformation.PowerStatus.BatteryLifePercent <= BatteryLevel Then
                ByeBye(ExitCodeEnum.OK, "Battery % is " & (SystemInformation.PowerStatus.BatteryLifePercent * 100).ToString)
            End If

            ExitIfEPressed()
            Threading.Thread.Sleep(WaitTime_ms)
        Loop

    End Sub

    '------------------------------GetIPs-----------------------------------------

    Private Function GetIPs() As List(Of IPAddress)

        ' Turns TargetName into the addresses to test. A literal IP address is used directly
        ' without DNS. Otherwise the DNS lookup is retried every second until it yields IPv4 or
        ' IPv6 addresses, with IPv4 listed first. The ping and port loops call this on every
        ' round, so address changes are picked up.
        Dim Result As New List(Of IPAddress)
        Try
            ' Parse throws for host names, and the empty Catch then falls through to DNS.
            Result.Add(IPAddress.Parse(TargetName))
            Return Result
        Catch ex As Exception
        End Try

        Do
            Try
                ' A failed lookup lands in the Catch, which pauses one second, lets E end the run
                ' and prints the reason before retrying.
                Dim Addresses() As IPAddress = Dns.GetHostEntry(TargetName).AddressList
                For Each n In Addresses
                    If n.AddressFamily = AddressFamily.InterNetwork Then
                        Result.Add(n)
                    End If
                Next

                ' The second pass puts IPv6 addresses after all IPv4 ones, which sets the order in
                ' which callers try them.
                For Each n In Addresses
                    If n.AddressFamily = AddressFamily.InterNetworkV6 Then
                        Result.Add(n)
                    End If
                Next

                If Result.Count > 0 Then
                    Return Result
                End If

            Catch ex As Exception
                ' The E check inside the retry keeps a long DNS outage from trapping the user.
                ExitIfEPressed()
                Thread.Sleep(1000)
                Console.Write("GetIPs:")
                Console.WriteLine(ex.Message)

            End Try

        Loop

    End Function

    '----------------------------------------------------------------------------

    '------------------------------WriteLineIfChanged-----------------------------------
    Private Sub WriteLineIfChanged(ByVal Input As String)

        ' Prints only when the text differs from the previous call. The last text is a single
        ' static shared by every caller, so alternating inputs print each time. Nothing is printed
        ' or remembered when Quiet is set.
        If Quiet = False Then

            ' A Static local keeps its value between calls for the life of the process.
            Static LastInput As String = String.Empty

            If Input <> LastInput Then
                LastInput = Input
                ' The UTC timestamp uses the current culture's default date format.
                Console.Write(Date.UtcNow.ToString)
                Console.Write(" - ")
                Console.WriteLine(Input)
            End If
        End If

    End Sub
    '--------------------------------------------------------------------------------

    '-------------------------------CommandLineToSettings----------------------------
    Private Sub CommandLineToSettings()

        ' Reads the arguments in order into the module fields. Later values overwrite earlier
        ' ones. A few arguments act at once: ServiceList prints and exits, and bad values exit
        ' with ArgumentError. The ranges are checked after the loop.
        Dim ArgList As New List(Of String)
        ArgList.AddRange(Environment.GetCommandLineArgs)

        ' Index 0 is the program path, so fewer than two entries means no real arguments. The help
        ' is shown and held on screen for two seconds before exiting.
        If ArgList.Count < 2 Then
            PrintHelp()
            Thread.Sleep(2000)
            ByeBye(ExitCodeEnum.ArgumentError, "No arguments.")
        End If

        ' Removes the program path so only user arguments are parsed.
        ArgList.RemoveAt(0)

        For Each Arg As String In ArgList

            ' Leading slashes and then leading dashes are removed, so "/Quiet", "-Quiet" and
            ' "--Quiet" are equal.
            Arg = Arg.TrimStart("/"c) 'compatibility with older versions

            Arg = Arg.TrimStart("-"c)

            ' Time: and DateTime: are handled outside the ElseIf chain. Continue For is what keeps
            ' them from reaching the chain's final Else, which would reject them as unknown.
            If Arg.StartsWith("Time:", SCOIC) Then

                'Sleep
                ToDo = ToDoEnum.SleepForSeconds
                Try
                    ' GetString keeps everything after the first colon, so "Time:01:30" passes
                    ' "01:30". The total seconds are rounded to an Integer.
                    SleepTime_s = CType(TimeStringToSpan(GetString(Arg)).TotalSeconds, Integer)
                    Continue For
                Catch ex As Exception
                    ByeBye(ExitCodeEnum.ArgumentError, ex.Message)
                End Try

            End If

            ' "DateTime:" does not start with "Time:", so the two tests above never both match.
            If Arg.StartsWith("DateTime:", SCOIC) Then

                ToDo = ToDoEnum.SleepUntil
                Try
                    ' A Z or an offset given in the text is turned into local time, as Date.Now is. A
                    ' missing date part takes today, so 13:13 means today at 13:13.
                    SleepUntil = Date.Parse(GetString(Arg), CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
                    ' Echoes the parsed target so the user can see how a partial or zoned value
                    ' was read. This line prints only if Quiet appeared earlier on the command
                    ' line.
                    If Quiet = False Then Console.WriteLine("SleepUntil:" & SleepUntil.ToString("O", CultureInfo.InvariantCulture))
                    Continue For
                Catch ex As Exception
                    ByeBye(ExitCodeEnum.ArgumentError, "DateTime wrong." & vbCrLf & ex.Message)
                End Try
            End If

            ' Bare keyword without a colon, so an exact match is required.
            If Arg.Equals("NewDay", SCOIC) Then
                ToDo = ToDoEnum.SleepUntil
                ' Local midnight tonight plus one second. Run at 22:00, it waits until 00:00:01
                ' the next day.
                SleepUntil = Date.Today + TimeSpan.FromDays(1) + TimeSpan.FromSeconds(1)
            ElseIf Arg.StartsWith("PingUp:", SCOIC) Then
                ToDo = ToDoEnum.PingUp
                TargetName = GetString(Arg)
            ElseIf Arg.StartsWith("PingDown:", SCOIC) Then
                ToDo = ToDoEnum.PingDown
                TargetName = GetString(Arg)
            ElseIf Arg.StartsWith("PingReply:", SCOIC) Then
                ToDo = ToDoEnum.PingReply
                TargetName = GetString(Arg)
            ElseIf Arg.StartsWith("PingNoReply:", SCOIC) Then
                ToDo = ToDoEnum.PingNoReply
                TargetName = GetString(Arg)
            ElseIf Arg.StartsWith("PortOpen:", SCOIC) Then
                ToDo = ToDoEnum.PortOpen
                ' The form is PortOpen:host:port. The text between the first and second colons is
                ' the host, and the text after the second colon is the port.
                TargetName = GetFirstString(Arg)
                ' An omitted port leaves PortNumber at 0, and the range check after the loop then
                ' rejects it.
                Dim PortStr As String = GetSecondString(Arg)
                If PortStr.Length > 0 Then
                    PortNumber = CType(GetInteger(PortStr), Integer)
                End If
            ElseIf Arg.StartsWith("PortClose:", SCOIC) Then
                ToDo = ToDoEnum.PortClose
                TargetName = GetFirstString(Arg)
                Dim PortStr As String = GetSecondString(Arg)
                If PortStr.Length > 0 Then
                    PortNumber = CType(GetInteger(PortStr), Integer)
                End If

            ElseIf Arg.StartsWith("ServiceList", SCOIC) Then
                ' Matched without a colon, so a bare "ServiceList" lists local services. Listing
                ' happens at once and the run exits, so later arguments are ignored while earlier
                ' ones such as Quiet still apply.
                ServiceRemoteMachine = GetFirstString(Arg)
                FixServiceRemoteMachine()
                ListServices()
                ' Exits with an empty message once the list is printed.
                ByeBye(ExitCodeEnum.OK, "")

            ElseIf Arg.StartsWith("ServiceStarted:", SCOIC) Then
                ToDo = ToDoEnum.ServiceStarted
                ServiceName = GetFirstString(Arg)
                ' A missing third field gives an empty machine name, which FixServiceRemoteMachine
                ' turns into the local machine.
                ServiceRemoteMachine = GetSecondString(Arg)
                FixServiceRemoteMachine()

            ElseIf Arg.StartsWith("ServiceStopped:", SCOIC) Then
                ToDo = ToDoEnum.ServiceStopped
                ServiceName = GetFirstString(Arg)
                ServiceRemoteMachine = GetSecondString(Arg)
                FixServiceRemoteMachine()

            ElseIf Arg.StartsWith("ProcessStopped:", SCOIC) Then
                ToDo = ToDoEnum.ProcessStopped
                ProcessName = GetString(Arg)
                ' Strips the extension regardless of case, so "Notepad.EXE" becomes "Notepad".
                If ProcessName.EndsWith(".exe", StringComparison.InvariantCultureIgnoreCase) Then ProcessName = ProcessName.Substring(0, ProcessName.Length - 4)
            ElseIf Arg.StartsWith("ProcessStarted:", SCOIC) Then
                ToDo = ToDoEnum.ProcessStarted
                ProcessName = GetString(Arg)
                If ProcessName.EndsWith(".exe", StringComparison.InvariantCultureIgnoreCase) Then ProcessName = ProcessName.Substring(0, ProcessName.Length - 4)
            ElseIf Arg.StartsWith("ProcessReady:", SCOIC) Then
                ToDo = ToDoEnum.ProcessReady
                ProcessName = GetString(Arg)
                If ProcessName.EndsWith(".exe", StringComparison.InvariantCultureIgnoreCase) Then ProcessName = ProcessName.Substring(0, ProcessName.Length - 4)
            ElseIf Arg.StartsWith("ProcessCount:", SCOIC) Then
                ' Kept in its own field, so it works before or after the ProcessStarted or
                ' ProcessReady argument.
                ProcessCount = CType(GetInteger(GetString(Arg)), Integer)
                If ProcessCount < 1 Then
                    ByeBye(ExitCodeEnum.ArgumentError, "Must wait for at least one process.")
                End If


                'wait.....
            ElseIf Arg.StartsWith("TimeOut:", SCOIC) Then
                ' Case-insensitive, so the "Timeout:" spelling in the help also matches.
                ConnectionTimeOut_ms = CType(GetInteger(GetString(Arg)), Integer)
            ElseIf Arg.StartsWith("Wait:", SCOIC) Then
                WaitTime_ms = CType(GetInteger(GetString(Arg)), Integer)
            ElseIf Arg.StartsWith("GiveUp:", SCOIC) Then
                ' Zero or a negative value means no timer, because Main starts one only when
                ' GiveUp_s is above zero.
                GiveUp_s = CType(GetInteger(GetString(Arg)), Integer)
            ElseIf Arg.Equals("ExitOnE", SCOIC) Then
                ExitOnE = True
            ElseIf Arg.Equals("Quiet", SCOIC) Then
                ' Affects only output made after this argument. Anything printed for earlier
                ' arguments has already appeared.
                Quiet = True

                'File
            ElseIf Arg.StartsWith("FileExist:", SCOIC) Then
                Try
                    FileInfo = New FileInfo(GetString(Arg))
                Catch ex As Exception
                    ByeBye(ExitCodeEnum.ArgumentError, "Getting FileInfo: " & ex.Message)
                End Try
                ' FileExist and FileGone share the same FileInfo field, so only the last file
                ' argument is kept.
                ToDo = ToDoEnum.FileExist

            ElseIf Arg.StartsWith("FileMaxAge:", SCOIC) Then
                Try
                    FileMaxAge = TimeStringToSpan(GetString(Arg))
                    Continue For
                Catch ex As Exception
                    ByeBye(ExitCodeEnum.ArgumentError, "Getting FileMaxAge: " & ex.Message)
                End Try

            ElseIf Arg.StartsWith("FileMinAge:", SCOIC) Then
                Try
                    FileMinAge = TimeStringToSpan(GetString(Arg))
                    Continue For
                Catch ex As Exception
                    ByeBye(ExitCodeEnum.ArgumentError, "Getting FileMinAge: " & ex.Message)
                End Try

            ElseIf Arg.StartsWith("FileGone:", SCOIC) Then
                Try
                    FileInfo = New FileInfo(GetString(Arg))
                Catch ex As Exception
                    ByeBye(ExitCodeEnum.ArgumentError, "Getting FileInfo: " & ex.Message)
                End Try
                ToDo = ToDoEnum.FileGone
                'FileContains
            ElseIf Arg.StartsWith("FileContains:", SCOIC) Then
                ToDo = ToDoEnum.FileContains
                Try
                    FileInfo = New FileInfo(GetString(Arg))
                    Continue For
                Catch ex As Exception
                    ByeBye(ExitCodeEnum.ArgumentError, "Getting FileInfo: " & ex.Message)
                End Try

            ElseIf Arg.StartsWith("Content:", SCOIC) Then
                ' Everything after the first colon is kept, so the text may contain colons:
                ' "Content:a:b" searches for "a:b".
                Content = GetString(Arg)

            ElseIf Arg.StartsWith("FolderExist:", SCOIC) Then
                Try
                    FolderInfo = New DirectoryInfo(GetString(Arg))
                Catch ex As Exception
                    ByeBye(ExitCodeEnum.ArgumentError, "Getting FolderInfo: " & ex.Message)
                End Try
                ToDo = ToDoEnum.FolderExist

            ElseIf Arg.StartsWith("NetworkConnected:", SCOIC) Then
                NetworkName = GetString(Arg)
                ToDo = ToDoEnum.NetworkNameConnected

            ElseIf Arg.StartsWith("NetworkDisConnected:", SCOIC) Then
                NetworkName = GetString(Arg)
                ToDo = ToDoEnum.NetworkNameDisConnected

            ElseIf Arg.StartsWith("FolderGone:", SCOIC) Then
                Try
                    FolderInfo = New DirectoryInfo(GetString(Arg))
                Catch ex As Exception
                    ByeBye(ExitCodeEnum.ArgumentError, "Getting FolderInfo: " & ex.Message)
                End Try
                ToDo = ToDoEnum.FolderGone

            ElseIf Arg.Equals("PowerOnline", SCOIC) Then
                ToDo = ToDoEnum.PowerOnline

            ElseIf Arg.Equals("PowerOffline", SCOIC) Then
                ToDo = ToDoEnum.PowerOffline

            ElseIf Arg.StartsWith("PowerBatteryOver:", SCOIC) Then
                ToDo = ToDoEnum.PowerBatteryOver
                ' Percent is converted to a fraction, so 80 becomes 0.8. A value of 150 becomes
                ' 1.5 and is rejected below.
                BatteryLevel = GetInteger(GetString(Arg)) / 100
                If BatteryLevel < 0 OrElse BatteryLevel > 1 Then
                    ByeBye(ExitCodeEnum.ArgumentError, "Battery pervent must be 0-100")
                End If

            ElseIf Arg.StartsWith("PowerBatteryUnder:", SCOIC) Then
                ToDo = ToDoEnum.PowerBatteryUnder
                BatteryLevel = GetInteger(GetString(Arg)) / 100
                If BatteryLevel < 0 OrElse BatteryLevel > 1 Then
                    ByeBye(ExitCodeEnum.ArgumentError, "Battery pervent must be 0-100")
                End If

            Else
                ByeBye(ExitCodeEnum.ArgumentError, "Unknown argument: " & Arg)
            End If
        Next

        ' This clamp runs for every action but matters only to the Time action.
        If SleepTime_s < 1 Then
            SleepTime_s = 1
        End If

        If ToDo = ToDoEnum.PortOpen OrElse ToDo = ToDoEnum.PortClose Then
            ' Checked only for the two port actions, the only users of PortNumber.
            If PortNumber > 65535 Or PortNumber < 1 Then
                ByeBye(ExitCodeEnum.ArgumentError, "PortNumber wrong.")
            End If
        End If


        'network
        If ConnectionTimeOut_ms > 10000 Or ConnectionTimeOut_ms < 2 Then
            ByeBye(ExitCodeEnum.ArgumentError, "TimeOut wrong, must be 2-10000ms.")
        End If

        ' This check and the timeout check above apply to every action, even those that never ping
        ' or sleep WaitTime_ms.
        If WaitTime_ms > 3600000 Or WaitTime_ms < 2 Then
            ByeBye(ExitCodeEnum.ArgumentError, "WaitTime wrong, must be 2-3600000ms.")
        End If

        If Quiet = False Then
            ' Prints the action by its enum name, so "Nothing" shows that no action argument was
            ' recognised.
            Console.WriteLine("Todo: " & ToDo.ToString)
            If ExitOnE = True Then
                Console.WriteLine("Press E to exit.")
            End If
        End If

    End Sub
    '--------------------------------------------------------------------------------

    Private Function GetInteger(ByVal Input As String) As Long
        ' Parses with the current culture. Text that is not a number ends the run with
        ' ArgumentError and the parser's message.
        Try
            Return Int64.Parse(Input)
        Catch ex As Exception
            ByeBye(ExitCodeEnum.ArgumentError, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Splits on every colon and returns field 1. "PortOpen:host:80" gives "host". A missing field
    ''' makes the index throw, which is returned as an empty string.
    ''' </summary>
    Private Function GetFirstString(ByVal Input As String) As String
        Try
            Return Input.Split({":"}, StringSplitOptions.None)(1)
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns field 2, so "PortOpen:host:80" gives "80". With fewer than two colons it returns an
    ''' empty string.
    ''' </summary>
    Private Function GetSecondString(ByVal Input As String) As String
        Try
            Return Input.Split({":"}, StringSplitOptions.None)(2)
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Keeps everything after the first colon. With no colon, IndexOf gives -1, so the start
    ''' becomes 0 and the whole string is returned. "Content:" gives an empty string.
    ''' </summary>
    Private Function GetString(ByVal Input As String) As String
        Return Input.Substring(Input.IndexOf(":") + 1)
    End Function

    Private Sub FixServiceRemoteMachine()

        ' Whitespace-only names also count as blank and are replaced with the local-machine name
        ' ".".
        If ServiceRemoteMachine.Trim.Length = 0 Then
            ServiceRemoteMachine = "."
        End If

    End Sub

End Module
