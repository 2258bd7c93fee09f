' Stand-in for System.Windows.Forms.SystemInformation.PowerStatus off Windows, where Mono does not
' implement it: the AC adapter and the battery are read afresh at each call from the Linux
' power-supply folder, /sys/class/power_supply, or from the folder of the same layout that the
' environment variable HWAITFOR_POWER_SUPPLY names. Only the members that hWaitFor calls are here.
Namespace System.Windows.Forms

    Public Enum PowerLineStatus
        Offline = 0
        Online = 1
        Unknown = 255
    End Enum

    Public Class SystemInformation

        Public Shared ReadOnly Property PowerStatus As PowerStatus
            Get
                Return New PowerStatus
            End Get
        End Property

    End Class

    Public Class PowerStatus

        ''' <summary>
        ''' Online when a Mains supply is online, Offline when all are not, Unknown without one.
        ''' </summary>
        Public ReadOnly Property PowerLineStatus As PowerLineStatus
            Get
                Dim Mains() As String = Supplies("Mains")
                If Mains.Length = 0 Then Return PowerLineStatus.Unknown
                Return If(Mains.Any(Function(D) Read(D, "online") = "1"), PowerLineStatus.Online, PowerLineStatus.Offline)
            End Get
        End Property

        ''' <summary>
        ''' From 0 to 1; without a battery 255 / 100, the unknown that Windows gives.
        ''' </summary>
        Public ReadOnly Property BatteryLifePercent As Single
            Get
                Dim Battery As String = Supplies("Battery").FirstOrDefault
                Return If(Battery Is Nothing, 255, Integer.Parse(Read(Battery, "capacity"))) / 100.0!
            End Get
        End Property

        Private Shared Function Supplies(ByVal Type As String) As String()
            Dim Folder As String = If(Environment.GetEnvironmentVariable("HWAITFOR_POWER_SUPPLY"), "/sys/class/power_supply")
            If Not Directory.Exists(Folder) Then Return {}
            Return Directory.GetDirectories(Folder).Where(Function(D) Read(D, "type") = Type).ToArray
        End Function

        Private Shared Function Read(ByVal Supply As String, ByVal Name As String) As String
            Dim FileName As String = Path.Combine(Supply, Name)
            Return If(File.Exists(FileName), File.ReadAllText(FileName).Trim, "")
        End Function

    End Class

End Namespace
