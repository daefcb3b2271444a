Imports System.IO
Imports Xunit

' Runs the built URUpdate.exe as a user does, in a new folder that holds downloaded "~" files.
' One class, so that xunit runs these tests one after another.
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' Xdotool action given to Box: it moves the pointer 5,5 into the first window that the search
    ''' found, then left-clicks it.
    ''' </summary>
    Private Const Click As String = "mousemove --window %1 5 5 click 1"
    Private ReadOnly StandIn As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "stub", "URCalendar.exe")
    ''' <summary>
    ''' Xunit makes a new instance for each test, so every test gets its own random temp folder,
    ''' which Dispose deletes.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Holds every process launched through Run, so that Dispose can kill any that are still
    ''' running.
    ''' </summary>
    Private ReadOnly Started As New List(Of Process)

    Public Sub New()
        ' Files ending in "~" are the downloaded ones. a.dll has an old copy beside its "~" file,
        ' and sub\b.txt has only the "~" file, so the tests check both replacing and creating in a
        ' subfolder.
        Directory.CreateDirectory(Path.Combine(Folder, "sub"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "URUpdate.exe"), Path.Combine(Folder, "URUpdate.exe"))
        File.WriteAllText(Path.Combine(Folder, "a.dll"), "old")
        File.WriteAllText(Path.Combine(Folder, "a.dll~"), "new")
        File.WriteAllText(Path.Combine(Folder, "sub", "b.txt~"), "b")
    End Sub

    Private Function Run(fileName As String, Optional arguments As String = "", Optional workingDirectory As String = Nothing) As Process
        Dim info As New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False, .WorkingDirectory = If(workingDirectory, Folder)}
        ' Lets Mono resolve file paths regardless of case and backslash separators.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim p = Process.Start(info)
        Started.Add(p)
        Return p
    End Function

    ' Waits for the message box's button, then does the xdotool action on it.
    Private Sub Box(button As String, Optional action As String = "")
        ' The ^ and $ anchor the window title to the exact button text. The 60-second limit turns
        ' a box that never appears into a failed assertion instead of a hang.
        Assert.True(Run("xdotool", "search --sync --name ^" & button & "$ " & action).WaitForExit(60000), "no " & button & " button")
    End Sub

    Private Sub AssertNothingReplaced()
        Assert.Equal("old", File.ReadAllText(Path.Combine(Folder, "a.dll")))
        Assert.True(File.Exists(Path.Combine(Folder, "a.dll~")))
        Assert.True(File.Exists(Path.Combine(Folder, "sub", "b.txt~")))
    End Sub

    Private Sub AssertUpdated()
        Assert.Equal("new", File.ReadAllText(Path.Combine(Folder, "a.dll")))
        Assert.True(File.Exists(Path.Combine(Folder, "sub", "b.txt")))
        Assert.Empty(Directory.GetFiles(Folder, "*~", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub ReplacesDownloadedFilesInItsFolderAndSubfolders()
        ' No running process has this name, so the test expects URUpdate to finish and replace the
        ' files without showing a box.
        Assert.True(Run("mono", "URUpdate.exe NoProcessHasThisName").WaitForExit(60000))
        AssertUpdated()
    End Sub

    <Fact>
    Public Sub WaitsWhileURCalendarRunsThenUpdatesOnOK()
        Dim calendar = Run(StandIn)
        Dim updater = Run("mono", "URUpdate.exe")
        ' Only waits for the box; nothing is clicked yet.
        Box("OK")
        AssertNothingReplaced()
        ' The calendar is killed and awaited before the click, so no URCalendar process remains
        ' when OK is handled.
        calendar.Kill()
        calendar.WaitForExit()
        Box("OK", Click)
        Assert.True(updater.WaitForExit(60000))
        Assert.Equal(0, updater.ExitCode)
        AssertUpdated()
    End Sub

    <Fact>
    Public Sub CancelEndsWithoutReplacing()
        ' The calendar is left running so the box appears; Dispose kills it.
        Run(StandIn)
        Dim updater = Run("mono", "URUpdate.exe")
        Box("Cancel", Click)
        Assert.True(updater.WaitForExit(60000))
        AssertNothingReplaced()
    End Sub

    <Fact>
    Public Sub StartsURCalendarAgainWhenItLiesBeside()
        File.Copy(StandIn, Path.Combine(Folder, "URCalendar.exe"))
        ' Started from its own folder, and from another one.
        For Each workingDirectory In {Folder, Path.GetTempPath()}
            Assert.True(Run("mono", Path.Combine(Folder, "URUpdate.exe"), workingDirectory).WaitForExit(60000))
            ' Any URCalendar process on the machine matches, so all are killed after each pass to
            ' keep the second pass from seeing the first one's restart.
            Dim restarted = Process.GetProcessesByName("URCalendar")
            Assert.NotEmpty(restarted)
            For Each p In restarted
                p.Kill() : p.WaitForExit()
            Next
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In Started
            If Not p.HasExited Then p.Kill() : p.WaitForExit()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
