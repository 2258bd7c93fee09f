' Stand-in for System.ServiceProcess.ServiceController off Windows, where Mono does not implement it
' and no Service Control Manager runs. The services are the init scripts in /etc/init.d of this
' machine; only the members that hWaitFor calls are here.
Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController
        Inherits ComponentModel.Component

        Private Const ScriptFolder As String = "/etc/init.d"
        Private ReadOnly MachineName As String

        Public Sub New(ByVal Name As String, ByVal MachineName As String)
            ServiceName = Name
            Me.MachineName = MachineName
        End Sub

        Public ReadOnly Property ServiceName As String

        ''' <summary>
        ''' The script's Short-Description header line, else its name.
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                Const Header As String = "# Short-Description:"
                Dim Line As String = File.ReadLines(Script).FirstOrDefault(Function(L) L.StartsWith(Header))
                Return If(Line Is Nothing, ServiceName, Line.Substring(Header.Length).Trim)
            End Get
        End Property

        ''' <summary>
        ''' Asks the script afresh at each call: its status exit code 0 is Running, anything else Stopped.
        ''' </summary>
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Dim Info As New ProcessStartInfo(Script, "status") With {
                    .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
                Using P As Process = Process.Start(Info)
                    P.StandardOutput.ReadToEnd()
                    P.StandardError.ReadToEnd()
                    P.WaitForExit()
                    Return If(P.ExitCode = 0, ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
                End Using
            End Get
        End Property

        Public Shared Function GetServices(ByVal MachineName As String) As ServiceController()
            OpenMachine(MachineName)
            Return Directory.GetFiles(ScriptFolder).OrderBy(Function(F) F).Select(Function(F) New ServiceController(Path.GetFileName(F), MachineName)).ToArray
        End Function

        Private ReadOnly Property Script As String
            Get
                OpenMachine(MachineName)
                Dim Result As String = Path.Combine(ScriptFolder, ServiceName)
                If ServiceName.Length = 0 OrElse ServiceName.Contains("/") OrElse Not File.Exists(Result) Then
                    Throw New InvalidOperationException("Service '" & ServiceName & "' was not found on computer '" & MachineName & "'.")
                End If
                Return Result
            End Get
        End Property

        ''' <summary>
        ''' Only this machine, as . or by its own name, can be asked.
        ''' </summary>
        Private Shared Sub OpenMachine(ByVal MachineName As String)
            If MachineName <> "." AndAlso Not MachineName.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("Cannot open the service control manager on computer '" & MachineName & "'.")
            End If
        End Sub

    End Class

End Namespace
