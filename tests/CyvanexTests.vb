''' <summary>
''' Runs the built cyvanex.exe under mono, as a user does, on copies of sleep that each test starts
''' under a name of its own.
''' </summary>
Public Class CyvanexTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so every test gets its
    ''' own temporary folder, copy name and list of started processes.
    ''' </summary>
    ReadOnly dir As String = Directory.CreateTempSubdirectory("cyv").FullName
    ''' <summary>
    ''' The name is "cy" plus ten hex digits, twelve characters in all. Only this test's copies
    ''' carry it, and it fits within the fifteen characters Linux keeps as a process name.
    ''' </summary>
    ReadOnly name As String = "cy" & Guid.NewGuid().ToString("N").Substring(0, 10)
    ReadOnly started As New List(Of Process)

    Private Shared Function Run(args As String) As String
        Dim exe = Path.Combine(AppContext.BaseDirectory, "cyvanex.exe")
        ' Only standard output is redirected. Reading it to the end before waiting keeps a full
        ' pipe from stalling the child.
        Using p = Process.Start(New ProcessStartInfo("mono", exe & " " & args) With {.RedirectStandardOutput = True})
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' Polls up to 250 times, 20 ms apart, so it gives up after about five seconds and returns
    ''' False.
    ''' </summary>
    Private Shared Function WaitUntil(condition As Func(Of Boolean)) As Boolean
        For i = 1 To 250
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        Next
        Return False
    End Function

    Private Function StartCopy(Optional ignoreTerm As Boolean = False) As Process
        Dim copy = Path.Combine(dir, name)
        ' The copy is made once per instance and reused, so every process a test starts shares one
        ' name.
        If Not File.Exists(copy) Then File.Copy("/bin/sleep", copy)
        ' With ignoreTerm, the shell sets TERM to ignored and then execs the copy. The copy keeps
        ' the shell's PID and the ignored signal, so p.Id is the copy itself.
        Dim p = If(ignoreTerm, Process.Start("sh", $"-c ""trap '' TERM; exec {copy} 60"""), Process.Start(copy, "60"))
        started.Add(p)
        ' For the shell route, this waits until exec has replaced sh, since only then does the PID
        ' show under the copied name.
        Assert.True(WaitUntil(Function() Process.GetProcessesByName(name).Any(Function(x) x.Id = p.Id)))
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In started
            ' Processes the tool already ended are skipped; any still running are killed so none
            ' outlive the test.
            If Not p.HasExited Then p.Kill()
        Next
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub HelpShowsUsageAndFlagsALoneSwitch()
        For Each args In {"/?", ""}
            Dim help = Run(args)
            Assert.Contains("Usage: cyvanex parameter", help)
            Assert.DoesNotContain("Invalid Input", help)
        Next
        Dim lone = Run("/x")
        Assert.Contains(" *** Invalid Input - you must provide input.", lone)
        Assert.Contains("Usage: cyvanex parameter", lone)
    End Sub

    <Fact>
    Public Sub ListsByTitleByImageNameOrAll()
        Dim ids = {StartCopy().Id, StartCopy().Id}
        ' Sorting means the order check below expects the lower ID to be listed first.
        Array.Sort(ids)
        Dim byTitle = Run("/l " & name)
        ' Equal first and last positions prove the header is printed once.
        Assert.Equal(byTitle.IndexOf("Process ID"), byTitle.LastIndexOf("Process ID"))
        Assert.Contains("Process ID" & vbTab & vbTab & "Title", byTitle)
        ' The range 0 to ids(1)'s position checks that ids(0) is present and comes before ids(1).
        Assert.InRange(byTitle.IndexOf(vbTab & ids(0) & vbTab), 0, byTitle.IndexOf(vbTab & ids(1) & vbTab))
        Assert.Contains($"2 {name} Processes Found.", byTitle)

        Dim byImage = Run("/l /n " & name)
        Assert.Equal(byImage.IndexOf("Process ID"), byImage.LastIndexOf("Process ID"))
        Assert.Contains("Process ID" & vbTab & vbTab & "Image Name", byImage)
        Assert.Contains(vbTab & ids(0) & vbTab & vbTab & " " & name, byImage)

        Dim all = Run("/l *")
        Assert.Contains(vbTab & ids(1) & vbTab, all)
        Assert.Contains(" * Processes Found.", all)
        Assert.Contains("No Processes Found.", Run("/l " & name & "x"))
    End Sub

    <Fact>
    Public Sub ClosesByNameOnlyASingleMatch()
        ' Closing with "/c" and with a bare name must behave the same.
        For Each switch In {"/c ", ""}
            Dim p = StartCopy()
            Assert.Contains($"...{name} successfully closed.", Run(switch & name))
            Assert.True(p.WaitForExit(5000))
        Next
        Dim a = StartCopy(), b = StartCopy()
        Assert.Contains($"2 {name} Processes were found.", Run("/c " & name))
        ' When two processes match, neither may exit.
        Assert.False(a.WaitForExit(500) OrElse b.HasExited)
        Assert.Contains($"No processes matching {name}x found.", Run(name & "x"))
    End Sub

    <Fact>
    Public Sub ClosesById()
        Dim p = StartCopy()
        Assert.Contains($"...{p.Id} successfully closed.", Run("/i " & p.Id))
        Assert.True(p.WaitForExit(5000))
        Assert.Contains(vbTab & "Error: ", Run("/i abc"))
    End Sub

    <Fact>
    Public Sub ClosesAllOfAName()
        Dim copies = {StartCopy(), StartCopy()}
        Run("/a " & name)
        Assert.All(copies, Sub(p) Assert.True(p.WaitForExit(5000)))
    End Sub

    <Fact>
    Public Sub KillEndsWhatACloseDoesNot()
        ' A plain close by ID must fail on a copy that ignores TERM, while "/k" must still end it.
        Dim p = StartCopy(ignoreTerm:=True)
        Run("/i " & p.Id)
        Assert.False(p.WaitForExit(1000))
        Run("/k /i " & p.Id)
        Assert.True(p.WaitForExit(5000))
    End Sub

    <Fact>
    Public Sub OpensAPathQuotedOrNotAndRejectsOneWithoutADot()
        ' One file name holds extra dots; the other path has a space in a folder, so it must be
        ' quoted.
        Dim plain = Path.Combine(dir, "run.me.sh"), spaced = Path.Combine(dir, "my dir", "hi.sh")
        Directory.CreateDirectory(Path.GetDirectoryName(spaced))
        For Each script In {plain, spaced}
            ' Each script creates its own path plus ".ran", which shows it really ran.
            File.WriteAllText(script, $"#!/bin/sh{vbLf}touch ""$0.ran""{vbLf}")
            File.SetUnixFileMode(script, UnixFileMode.UserRead Or UnixFileMode.UserWrite Or UnixFileMode.UserExecute)
        Next
        Assert.Contains("...was successfully opened.", Run("/o " & plain))
        Assert.Contains("...was successfully opened.", Run($"/o ""{spaced}"""))
        ' Opening can report success before the script has run, so the marker files are polled
        ' for.
        Assert.True(WaitUntil(Function() File.Exists(plain & ".ran") AndAlso File.Exists(spaced & ".ran")))

        ' A name with no dot is rejected, followed by the usage text.
        Dim rejected = Run("/o notepad")
        Assert.Contains("notepad *** Invalid path/filename.", rejected)
        Assert.Contains("Usage: cyvanex parameter", rejected)
    End Sub
End Class
