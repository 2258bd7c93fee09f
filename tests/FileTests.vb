Public Class FileTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets a fresh empty folder, and
    ''' Dispose removes it with everything in it.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("hwaitfor").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub FileExistAndGone()
        Dim F As String = Path.Combine(Folder, "a")
        ' WaitThrough appends Wait:100 and GiveUp:20 and checks that the program is still waiting
        ' 1.5 seconds in before it makes the change.
        Dim R = WaitThrough(Sub() File.WriteAllText(F, ""), "FileExist:" & F)
        Assert.Equal(0, R.Code)
        Assert.Contains("File exists.", R.Output)

        R = WaitThrough(Sub() File.Delete(F), "FileGone:" & F)
        Assert.Equal(0, R.Code)
        Assert.Contains("File is gone.", R.Output)
    End Sub

    <Fact>
    Public Sub FileMaxAgeWaitsForAWriteAndMinAgeForQuiet()
        Dim F As String = Path.Combine(Folder, "old")
        File.WriteAllText(F, "")
        ' An hour is far past FileMaxAge:10:00, which is 600 seconds, so the wait can only end
        ' once the change sets the write time to now.
        File.SetLastWriteTimeUtc(F, Date.UtcNow.AddHours(-1))
        Dim R = WaitThrough(Sub() File.SetLastWriteTimeUtc(F, Date.UtcNow), "FileExist:" & F, "FileMaxAge:10:00")
        Assert.Equal(0, R.Code)

        ' Written just now: it must first rest for three seconds.
        Dim Rested = Start(Mono("FileExist:" & F, "FileMinAge:3", "FileMaxAge:10:00", "Wait:100"))
        ' After 1.5 seconds the file is about 1.5 seconds old, under the 3 seconds FileMinAge asks
        ' for, so the wait must not have ended yet. Finish then lets it run past the minimum.
        Thread.Sleep(1500)
        Assert.False(Rested.HasExited, "a fresh file passed FileMinAge")
        R = Finish(Rested)
        Assert.Equal(0, R.Code)
        Assert.Contains("File exists.", R.Output)
    End Sub

    <Fact>
    Public Sub FileContainsContentOrAnyContent()
        Dim F As String = Path.Combine(Folder, "log")
        ' An empty file has no content yet, so the first FileContains wait lasts until a line is
        ' written.
        File.WriteAllText(F, "")
        Dim R = WaitThrough(Sub() File.WriteAllText(F, "start" & vbLf), "FileContains:" & F)
        Assert.Equal(0, R.Code)
        Assert.Contains("File exists with some content.", R.Output)

        ' With Content, the file has to hold that text; the line already in it is not enough to
        ' end the wait.
        R = WaitThrough(Sub() File.AppendAllText(F, "a needle here" & vbLf), "FileContains:" & F, "Content:needle")
        Assert.Equal(0, R.Code)
        Assert.Contains("File exists with needle", R.Output)
    End Sub

    <Fact>
    Public Sub FolderExistAndGone()
        Dim D As String = Path.Combine(Folder, "sub")
        Dim R = WaitThrough(Sub() Directory.CreateDirectory(D), "FolderExist:" & D)
        Assert.Equal(0, R.Code)
        Assert.Contains("Folder exists.", R.Output)

        R = WaitThrough(Sub() Directory.Delete(D), "FolderGone:" & D)
        Assert.Equal(0, R.Code)
        Assert.Contains("Folder is gone.", R.Output)
    End Sub

End Class
