' Runs the built program under Mono on the X display, answers its dialogs with xdotool clicks
' as a user would, and checks the files and windows. Needs root for the shared data folder.
Public Class UninstallTests
    Implements IDisposable

    ''' <summary>
    ''' Resolved four folders up from the test output to the program's Debug build; the constructor
    ''' copies it into App so the program runs beside the files laid out for it.
    ''' </summary>
    Private Shared ReadOnly Exe As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48/BAlertuninstall.exe"))
    Private Shared ReadOnly SharedData As String = "/usr/share/B-Alert"
    ''' <summary>
    ''' The constructor skips the first name, so that file is absent when the program runs, while
    ''' Dispose deletes every name, and File.Delete on a missing file does not throw.
    ''' </summary>
    Private Shared ReadOnly SharedNames As String() = {"attentiedbg.log", "badumpdbg.log", "emaildbg.log", "webmaildbg.log", "capidbg.log", "serverfout.log", "Server.geg", "fout.log", "grid.cfg", "TringDebugFile.log"}
    Private Shared ReadOnly AppNames As String() = {"Instel.geg", "MSN.cfg", "tijden.cfg", "Aanwezig.cfg", "instelTT.cfg", "eenkeer.sgz", "Volgorde.cfg"}
    Private Shared ReadOnly MdbNames As String() = {"Adressen.mdb", "caller.mdb", "CallerDB.mdb", "mdbAccess.mdb"}

    ''' <summary>
    ''' Each test instance gets a fresh temporary root, so tests never see each other's app or home
    ''' folders.
    ''' </summary>
    Private ReadOnly Root As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly App As String = Path.Combine(Root, "app")
    Private ReadOnly Home As String = Path.Combine(Root, "home")
    ''' <summary>
    ''' Field initializers run before the constructor body creates the folder, so this records
    ''' whether it existed before the test.
    ''' </summary>
    Private ReadOnly SharedDataExisted As Boolean = Directory.Exists(SharedData)
    ''' <summary>
    ''' Set by Start, and kept so Dispose can kill a run left open by a failed assertion.
    ''' </summary>
    Private Program As Process

    ' Lays out an install: the exe with its files and mdb folder, the shared data folder, an
    ' empty home; the first shared file is left absent, and a file of another name in each.
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(App, "mdb"))
        Directory.CreateDirectory(Home)
        Directory.CreateDirectory(SharedData)
        File.Copy(Exe, Path.Combine(App, "BAlertuninstall.exe"))
        ' Each file holds its own name as text, so later reads can tell an original from another
        ' file.
        For Each name In SharedNames.Skip(1).Append("keep.txt")
            File.WriteAllText(Path.Combine(SharedData, name), name)
        Next
        For Each name In AppNames.Append("keep.txt")
            File.WriteAllText(Path.Combine(App, name), name)
        Next
        For Each name In MdbNames
            File.WriteAllText(Path.Combine(App, "mdb", name), name)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Program IsNot Nothing AndAlso Not Program.HasExited Then Program.Kill()
        ' A folder that was already there loses only the files written here; one made by the test
        ' is removed whole.
        If SharedDataExisted Then
            For Each name In SharedNames.Append("keep.txt")
                File.Delete(Path.Combine(SharedData, name))
            Next
        Else
            Directory.Delete(SharedData, True)
        End If
        Directory.Delete(Root, True)
    End Sub

    Private Sub Start()
        Dim info As New ProcessStartInfo("mono", Path.Combine(App, "BAlertuninstall.exe"))
        ' HOME points at the test's home folder, which is what the folder dialog's "Personal"
        ' entry opens.
        info.Environment("HOME") = Home
        info.Environment("MONO_IOMAP") = "all"
        Program = Process.Start(info)
    End Sub

    ' Waits up to 30 seconds (1 when wait is False) for a visible window of this name; returns its id, or "".
    Private Shared Function FindWindow(name As String, Optional wait As Boolean = True) As String
        ' The name is wrapped in ^ and $, so it must match the whole title as a regular
        ' expression, and callers may pass patterns such as ".*caller\.mdb.*"; --sync makes
        ' xdotool wait until a match appears.
        Dim info As New ProcessStartInfo("timeout", If(wait, "30 xdotool search --sync", "1 xdotool search") & " --onlyvisible --name ""^" & name & "$""")
        info.RedirectStandardOutput = True
        Using search = Process.Start(info)
            ' If timeout stops the search first, the output is empty and the first split part is
            ' "", so that is what the caller gets back.
            Dim found = search.StandardOutput.ReadToEnd().Split(ControlChars.Lf)(0)
            search.WaitForExit()
            Return found
        End Using
    End Function

    Private Shared Sub Click(name As String, Optional x As Integer = 10, Optional y As Integer = 10)
        Dim window = FindWindow(name)
        Assert.NotEqual("", window)
        ' The x and y are relative to the found window, so the default 10, 10 lands just inside
        ' its top-left corner.
        Process.Start("xdotool", $"mousemove --window {window} {x} {y} click 1").WaitForExit()
    End Sub

    ' Answers Yes, then picks the "Personal" entry, the home folder, in the folder dialog.
    Private Sub StartAndPickHome()
        Start()
        Click("Yes")
        Click("Browse For Folder", 100, 87)
        Click("OK")
    End Sub

    Private Function Files() As String()
        ' Files are sorted so two snapshots compare equal whatever order the folders list them in.
        Return Directory.GetFiles(SharedData).Concat(Directory.GetFiles(App, "*", SearchOption.AllDirectories)).Order().ToArray()
    End Function

    ' Yes then Cancel declines in the folder dialog.
    <Theory>
    <InlineData("No")>
    <InlineData("Cancel")>
    <InlineData("Yes")>
    Public Sub DeclineChangesNothing(answer As String)
        Dim before = Files()
        Start()
        Click(answer)
        If answer = "Yes" Then
            Assert.NotEqual("", FindWindow("Browse For Folder"))
            Click("Cancel")
        End If
        ' Every way of declining must end in this window and leave both folders unchanged.
        Assert.NotEqual("", FindWindow("Geen actie ondernomen"))
        Assert.Equal(before, Files())
        Assert.False(Directory.Exists(Path.Combine(Home, "mdb")))
    End Sub

    <Fact>
    Public Sub CleanUpDeletesTheNamedFilesOnly()
        StartAndPickHome()
        ' Waiting for this window delays the file checks until the program has finished its work.
        Assert.NotEqual("", FindWindow("BAlertuninstall"))
        ' Only the file with another name remains, so the absent first file did not stop the
        ' deletions.
        Assert.Equal({"keep.txt"}, Directory.GetFiles(SharedData).Select(AddressOf Path.GetFileName))
        Assert.Equal({"BAlertuninstall.exe", "keep.txt"}, Directory.GetFiles(App).Select(AddressOf Path.GetFileName).Order())
    End Sub

    <Fact>
    Public Sub BackUpCopiesTheMdbFilesIntoANewMdbFolder()
        StartAndPickHome()
        Assert.NotEqual("", FindWindow("BAlertuninstall"))
        For Each name In MdbNames
            Assert.Equal(name, File.ReadAllText(Path.Combine(Home, "mdb", name)))
        Next
    End Sub

    <Fact>
    Public Sub CopyOntoAnExistingFileIsShownAndTheRestGoOn()
        ' A caller.mdb with different contents already sits in the backup target.
        Directory.CreateDirectory(Path.Combine(Home, "mdb"))
        File.WriteAllText(Path.Combine(Home, "mdb", "caller.mdb"), "old")
        StartAndPickHome()
        Assert.NotEqual("", FindWindow("BAlertuninstall"))
        ' Closing the first window must bring up one whose title names the file that could not be
        ' copied.
        Click("OK")
        Assert.NotEqual("", FindWindow(".*caller\.mdb.*"))
        ' Searches for only one second, because this window is expected never to appear.
        Assert.Equal("", FindWindow("Van de access-bestanden.*", False))
        ' The existing file keeps its contents, the other three are still copied, and cleanup of
        ' the shared folder still runs.
        Assert.Equal("old", File.ReadAllText(Path.Combine(Home, "mdb", "caller.mdb")))
        For Each name In MdbNames.Except({"caller.mdb"})
            Assert.Equal(name, File.ReadAllText(Path.Combine(Home, "mdb", name)))
        Next
        Assert.Equal({"keep.txt"}, Directory.GetFiles(SharedData).Select(AddressOf Path.GetFileName))
    End Sub
End Class
