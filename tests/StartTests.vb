''' <summary>
''' Drives the program end to end through ScriptRun and checks the log it writes under the run's own
''' HOME. Each test writes a script, calls Start, and then asserts on the returned log text and on
''' any files the script made. The second test runs the program under a user id that has no account.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub RunsAScriptAndLogsEachCommand()
        Dim run As New ScriptRun()
        Dim folder As String = Path.Combine(run.Folder, "made")
        ' The script paths end in "\notes.txt", yet the file is later read at Path.Combine(folder,
        ' "notes.txt"), so the program must treat the backslash as a separator.
        Dim log As String = run.Start(String.Join(vbCrLf, {
            "debug true",
            "display Hello from the script",
            "mkdir " & folder,
            "newfile " & folder & "\notes.txt",
            "appendfile " & folder & "\notes.txt ""first line"""}))

        Assert.Contains("DISPLAY              Hello from the script", log)
        Assert.Contains("New Directory " & folder & " - OK", log)
        Assert.Contains("New File " & folder & "\notes.txt - OK", log)
        Assert.Contains("Append File 'first line' to " & folder & "\notes.txt - OK", log)
        Assert.Contains("Script Engine Completed.", log)
        Assert.Equal("first line" & Environment.NewLine, File.ReadAllText(Path.Combine(folder, "notes.txt")))
    End Sub

    ' The directory does not know this account: the window is still made, with no full name.
    <Fact>
    Public Sub StartsWhenTheDirectoryDoesNotKnowTheUser()
        ' A non-empty UserId makes Start chown the folder and run through setpriv without DISPLAY.
        Dim run As New ScriptRun() With {.UserId = "4242"}
        Dim log As String = run.Start("debug true" & vbCrLf & "display [#fullusername#]")

        ' The brackets show that #fullusername# expands to nothing.
        Assert.Contains("DISPLAY              []", log)
        Assert.Contains("Script Engine Completed.", log)
    End Sub

End Class
