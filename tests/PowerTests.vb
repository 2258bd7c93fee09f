''' <summary>
''' Through the power stand-in in stubs/, with a power-supply folder of the test's own.
''' </summary>
Public Class PowerTests
    Implements IDisposable

    ''' <summary>
    ''' New fills this folder with an AC supply of type Mains and a BAT0 supply of type Battery, one
    ''' folder per test instance.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("hwaitfor-power").FullName

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "AC"))
        Directory.CreateDirectory(Path.Combine(Folder, "BAT0"))
        Supply("AC", "type", "Mains")
        Supply("BAT0", "type", "Battery")
        ' Each program the test starts inherits this variable, so its power readings come from
        ' this folder and not from the real one.
        Environment.SetEnvironmentVariable("HWAITFOR_POWER_SUPPLY", Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    Private Sub Supply(ByVal Name As String, ByVal Item As String, ByVal Value As String)
        ' The trailing line feed mirrors the real power-supply files; the reader trims it off.
        File.WriteAllText(Path.Combine(Folder, Name, Item), Value & vbLf)
    End Sub

    <Fact>
    Public Sub PowerOnlineThenOffline()
        ' online starts at 0 so the PowerOnline wait has something to wait for.
        Supply("AC", "online", "0")
        Dim R = WaitThrough(Sub() Supply("AC", "online", "1"), "PowerOnline")
        Assert.Equal(0, R.Code)
        Assert.Contains("Power online.", R.Output)

        R = WaitThrough(Sub() Supply("AC", "online", "0"), "PowerOffline")
        Assert.Equal(0, R.Code)
        Assert.Contains("Power offline.", R.Output)
    End Sub

    <Fact>
    Public Sub BatteryOverAndUnderAreInclusive()
        Supply("BAT0", "capacity", "39")
        ' 39 is under 40, so the wait gives up with exit 1. Capacity 40 reads as 0.4, which then
        ' ends it.
        Assert.Equal(1, Run(Mono("PowerBatteryOver:40", "GiveUp:2")).Code)
        Dim R = WaitThrough(Sub() Supply("BAT0", "capacity", "40"), "PowerBatteryOver:40")
        Assert.Equal(0, R.Code)
        Assert.Contains("Battery % is 40", R.Output)

        Supply("BAT0", "capacity", "41")
        ' 41 is over 40, so PowerBatteryUnder:40 gives up until the capacity drops to 40.
        Assert.Equal(1, Run(Mono("PowerBatteryUnder:40", "GiveUp:2")).Code)
        R = WaitThrough(Sub() Supply("BAT0", "capacity", "40"), "PowerBatteryUnder:40")
        Assert.Equal(0, R.Code)
        Assert.Contains("Battery % is 40", R.Output)
    End Sub

End Class
