''' <summary>
''' Each test starts the built UpdateInstaller.exe under Mono with its five arguments, in a fresh
''' temporary folder, presses the button of each message box it expects and checks the disk.
''' /bin/cp stands in for the application to restart: its copy shows that it was started, and with
''' which arguments. All tests sit in one class, so no two message boxes are up at once.
''' </summary>
Public Class InstallerTests
    Implements IDisposable

    ''' <summary>
    ''' Random folder name under the system temp path; xUnit builds a new instance for each test, so
    ''' every test gets its own folder, and Dispose removes it with all its contents.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    Private Sub Put(name As String, text As String)
        ' Creates the parent folders first, so names such as "app/a.dll" can be written; creating
        ' a folder that already exists does nothing.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Dir, name)))
        File.WriteAllText(Path.Combine(Dir, name), text)
    End Sub

    Private Function Read(name As String) As String
        Return File.ReadAllText(Path.Combine(Dir, name))
    End Function

    Private Function Exists(name As String) As Boolean
        Return File.Exists(Path.Combine(Dir, name))
    End Function

    ' The restarted application runs on its own, so give it up to 5 s to leave its file.
    Private Function Appears(name As String) As Boolean
        For i = 1 To 50
            If Exists(name) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Private Function Spawn(fileName As String, args As String) As Process
        ' Output can only be redirected when UseShellExecute is False; the working directory makes
        ' the relative paths in the installer's arguments resolve inside the test folder.
        Return Process.Start(New ProcessStartInfo(fileName, args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Dir})
    End Function

    Private Function StartInstaller(args As String) As Process
        ' The path is quoted so that a space in the test output folder does not split it into two
        ' arguments.
        Return Spawn("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UpdateInstaller.exe") & """ " & args)
    End Function

    Private Shared Sub Finish(installer As Process)
        ' Kills a hung installer before failing, so it cannot outlive the test and hold files in
        ' the folder that Dispose deletes.
        Dim ended = installer.WaitForExit(30000)
        If Not ended Then installer.Kill()
        Assert.True(ended, "UpdateInstaller did not end")
    End Sub

    ''' <summary>Finds the message box by its caption, waiting at most 30 s, and presses its button.</summary>
    Private Sub Press(caption As String)
        ' timeout bounds the --sync wait of xdotool; ^ and $ make the caption match the whole
        ' window name, so "Error" does not also find "Error while installing update".
        Dim search = Spawn("timeout", "30 xdotool search --sync --name ""^" & caption & "$""")
        ' Empty output, or null when timeout ended the search, means no window was found.
        Dim window = search.StandardOutput.ReadLine()
        search.WaitForExit()
        Assert.False(String.IsNullOrEmpty(window), "No message box captioned " & caption)
        ' Focus is awaited before Return is sent, so the key reaches the message box.
        Spawn("xdotool", "windowfocus --sync " & window & " key Return").WaitForExit()
    End Sub

    ''' <summary>
    ''' Returns the id of a process that has already exited, so the installer has nothing to wait
    ''' for.
    ''' </summary>
    Private Function EndedProcessId() As Integer
        Dim ended = Spawn("true", "")
        ended.WaitForExit()
        Return ended.Id
    End Function

    <Fact>
    Public Sub WaitsForTheProcessToEndBeforeMoving()
        Put("a.tmp", "new")
        ' A 4 s sleep is still alive after the 2 s pause below, so a.tmp still being there shows
        ' the installer is waiting; the arguments in order are process id, application, its
        ' arguments, file list and folder list.
        Dim app = Spawn("sleep", "4")
        Dim installer = StartInstaller(app.Id & " """" """" ""a.tmp;a.dll"" """"")
        Threading.Thread.Sleep(2000)
        Assert.True(Exists("a.tmp"))
        Finish(installer)
        Assert.True(app.HasExited)
        Assert.Equal("new", Read("a.dll"))
    End Sub

    <Fact>
    Public Sub GivesUpWhenTheProcessOutlastsTheTimeout()
        Put("a.tmp", "new")
        Dim app = Spawn("sleep", "60")
        ' The sleep outlasts the installer's wait, so the expected outcome is an "Update" message
        ' box, nothing moved, and cp never run.
        Dim installer = StartInstaller(app.Id & " /bin/cp ""a.tmp started"" ""a.tmp;a.dll"" """"")
        Press("Update")
        Finish(installer)
        app.Kill()
        Assert.True(Exists("a.tmp"))
        Assert.False(Appears("started"))
    End Sub

    <Fact>
    Public Sub MovesFilesReplacingAndSkippingMissingSources()
        Put("a.tmp", "new a")
        Put("b.tmp", "new b")
        Put("app/a.dll", "old a")
        ' Sources before ";" pair by position with destinations after it; gone.tmp does not exist,
        ' yet b.tmp still moves and app/gone.dll is never created.
        Finish(StartInstaller(EndedProcessId() & " """" """" ""a.tmp,gone.tmp,b.tmp;app/a.dll,app/gone.dll,app/b.dll"" """""))
        Assert.Equal("new a", Read("app/a.dll"))
        Assert.Equal("new b", Read("app/b.dll"))
        Assert.False(Exists("a.tmp") OrElse Exists("app/gone.dll"))
    End Sub

    <Fact>
    Public Sub FileThatCannotMoveStopsTheFileListButNotTheFolders()
        Put("a.tmp", "a")
        Put("b.tmp", "b")
        Put("c.tmp", "c")
        Put("new/f.txt", "f")
        ' Three sources but one destination, so only a.tmp gets moved; b.tmp and c.tmp stay, and
        ' the folder list is still processed.
        Dim installer = StartInstaller(EndedProcessId() & " """" """" ""a.tmp,b.tmp,c.tmp;a.dll"" ""new;moved""")
        Press("Error while installing update")
        Finish(installer)
        Assert.True(Exists("a.dll") AndAlso Exists("b.tmp") AndAlso Exists("c.tmp"))
        Assert.Equal("f", Read("moved/f.txt"))
    End Sub

    <Fact>
    Public Sub MovesFoldersMergingIntoExistingOnes()
        Put("new/a.txt", "new a")
        Put("new/sub/b.txt", "new b")
        Put("app/a.txt", "old a")
        Put("app/keep.txt", "keep")
        Finish(StartInstaller(EndedProcessId() & " """" """" """" ""new;app"""))
        Assert.Equal("new a", Read("app/a.txt"))
        Assert.Equal("new b", Read("app/sub/b.txt"))
        Assert.Equal("keep", Read("app/keep.txt"))
        Assert.False(Directory.Exists(Path.Combine(Dir, "new")))
    End Sub

    <Fact>
    Public Sub RestartsTheApplicationWithItsArgumentsAfterTheMoves()
        Put("a.tmp", "new")
        ' cp copies a.dll to "started", so the copy holding "new" proves the restart came after
        ' the move.
        Finish(StartInstaller(EndedProcessId() & " /bin/cp ""a.dll started"" ""a.tmp;a.dll"" """""))
        Assert.True(Appears("started"))
        Assert.Equal("new", Read("started"))
    End Sub

    <Fact>
    Public Sub ReportsAMissingApplication()
        Put("a.tmp", "new")
        ' Even with an application that cannot start, the files are moved first.
        Dim installer = StartInstaller(EndedProcessId() & " missing-app """" ""a.tmp;a.dll"" """"")
        Press("Error")
        Finish(installer)
        Assert.True(Exists("a.dll"))
    End Sub

    ''' <summary>
    ''' An empty argument list and a non-numeric id ("abc") both make the installer show a box and
    ''' do nothing else.
    ''' </summary>
    <Theory>
    <InlineData("")>
    <InlineData("abc /bin/cp ""a.tmp started"" ""a.tmp;a.dll"" """"")>
    Public Sub RefusesWithoutAProcessId(args As String)
        Put("a.tmp", "new")
        Dim installer = StartInstaller(args)
        Press("UpdateInstaller")
        Finish(installer)
        Assert.True(Exists("a.tmp"))
        Assert.False(Appears("started"))
    End Sub

End Class
