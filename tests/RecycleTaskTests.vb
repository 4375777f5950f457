''' <summary>
''' Checks the recycle-bin size commands and scheduled-task removal against files that Prepare
''' creates in the run's own folders. Prepare points XDG_DATA_HOME at run.Home/.local/share, can
''' write one zero-filled file of a given size into Trash/files there, and creates one task file
''' under run.Dir/windows/system32/Tasks. The first test fills the bin and removes a task that
''' exists. The second leaves the bin empty and asks to remove a task that was never created.
''' </summary>
Public Class RecycleTaskTests

    Private Shared Function Prepare(trashBytes As Integer, task As String) As ScriptRun
        Dim run As New ScriptRun()
        run.Environment("XDG_DATA_HOME") = Path.Combine(run.Home, ".local", "share")
        ' With zero bytes no trash folder is created at all, and the bin then reads as empty.
        If trashBytes > 0 Then
            Dim trash As String = Path.Combine(run.Home, ".local", "share", "Trash", "files")
            Directory.CreateDirectory(trash)
            ' New Byte(n - 1) holds n bytes, so 3000 gives a 3000-byte file. The log reports it as
            ' 3000 / 1024 = 2.93 KB.
            File.WriteAllBytes(Path.Combine(trash, "old.bin"), New Byte(trashBytes - 1) {})
        End If
        Dim tasks As String = Path.Combine(run.Dir, "windows", "system32", "Tasks")
        Directory.CreateDirectory(tasks)
        File.WriteAllText(Path.Combine(tasks, task), "<Task/>")
        Return run
    End Function

    <Fact>
    Public Sub MeasuresTheRecycleBinAndRemovesATask()
        Dim run As ScriptRun = Prepare(3000, "Updater")
        Dim log As String = run.Start(String.Join(vbCrLf, {
            "debug true",
            "ifrecyclesize 2000 | big", "display [$recyclesize$]",
            "ifrecyclesize 5000", "display huge",
            "if recyclebin > 2000", "display over 2000",
            "if recyclebin > 5000", "display over 5000",
            "removescheduledtask Updater | Task removed"}))

        ' The threshold is compared in bytes: 3000 is greater than 2000 but not greater than 5000,
        ' even though the log shows the size in KB.
        Assert.Contains("Is Recyclebin Size 2.93 KB Greater Than 2000 - OK", log)
        Assert.Contains("[2.93 KB]", log)
        Assert.Contains("Is Recyclebin Size 2.93 KB Greater Than 5000 - FAILED", log)
        Assert.DoesNotContain("huge", log)
        Assert.Contains("recyclebin > 2000 - TRUE", log)
        Assert.Contains("over 2000", log)
        Assert.Contains("recyclebin > 5000 - FALSE", log)
        Assert.DoesNotContain("over 5000", log)
        Assert.Contains("Removed Scheduled Task Updater - OK", log)
        Assert.False(File.Exists(Path.Combine(run.Dir, "windows", "system32", "Tasks", "Updater")))
    End Sub

    <Fact>
    Public Sub AnEmptyBinAndAMissingTask()
        Dim run As ScriptRun = Prepare(0, "Other")
        Dim log As String = run.Start(String.Join(vbCrLf, {
            "debug true",
            "ifrecyclesize 0", "display bin not empty",
            "display [$recyclesize$]",
            "if recyclebin > 10", "display over 10",
            "if recyclebin = 0", "display is empty",
            "removescheduledtask Updater | Task removed"}))

        ' An empty bin reads 0 B, which is not greater than 0, so ifrecyclesize 0 fails, while
        ' recyclebin = 0 holds.
        Assert.Contains("Is Recyclebin Size 0 B Greater Than 0 - FAILED", log)
        Assert.DoesNotContain("bin not empty", log)
        Assert.Contains("[0 B]", log)
        Assert.Contains("recyclebin > 10 - FALSE", log)
        Assert.DoesNotContain("over 10", log)
        Assert.Contains("is empty", log)
        Assert.Contains("Removed Scheduled Task Updater - FAILED", log)
        ' The task file that was not named stays where it is.
        Assert.True(File.Exists(Path.Combine(run.Dir, "windows", "system32", "Tasks", "Other")))
    End Sub

End Class
