Imports System.Text.RegularExpressions

''' <summary>run, runapp, runresult, runas, runelevated, quser and netuse through the Windows hosts.</summary>
Public Class HostTests

    ' t.sh writes "ran ARG" to ARG.out beside it (none.out without one) and says it; t.bat alike.
    Private Shared Function Prepare(run As ScriptRun) As String
        ' Writes both helper scripts into run.Folder and returns that folder. chmod makes t.sh
        ' executable so the run commands can start it directly.
        Dim f As String = run.Folder
        Directory.CreateDirectory(f)
        ' ${1:-none} names the output file after the first argument, or none without one. dirname
        ' $0 places the file beside the script whatever the current directory is.
        File.WriteAllText(f & "/t.sh", "#!/bin/sh" & vbLf & "echo ""ran $1"" > ""$(dirname ""$0"")/${1:-none}.out""" & vbLf & "echo ""ran $1""" & vbLf)
        Process.Start("chmod", "+x " & f & "/t.sh").WaitForExit()
        File.WriteAllText(f & "/t.bat", "echo bat $1 > " & f & "/$1.out" & vbCrLf & "echo bat $1" & vbCrLf)
        Return f
    End Function

    ' A program started without waiting writes its file a little later.
    Private Shared Function Wait(name As String) As String
        ' Polls up to 50 times, 100 ms apart (about five seconds). It returns the text once the
        ' file exists and has content, or an empty string if it never does. The length check
        ' avoids reading a file that was created but not yet written.
        For i = 1 To 50
            If File.Exists(name) AndAlso New FileInfo(name).Length > 0 Then Return File.ReadAllText(name)
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function

    <Fact>
    Public Sub RunAndRunAppStartProgramsAndBatchFiles()
        Dim run As New ScriptRun(), f As String = Prepare(run)
        File.WriteAllText(f & "/v.vbs", "WScript.Echo ""vb""" & vbCrLf)
        ' big.sh writes more than a pipe holds, then big.out only if all of it was taken.
        File.WriteAllText(f & "/big.sh", "#!/bin/sh" & vbLf & "head -c 300000 /dev/zero | tr '\0' x && echo done > """ & f & "/big.out""" & vbLf)
        Process.Start("chmod", "+x " & f & "/big.sh").WaitForExit()
        ' run waits for the program and logs its output as Out lines. runapp results are read
        ' through Wait instead, and the final sleep gives the last program time to finish.
        Dim log As String = run.Start(String.Join(vbCrLf, {"debug true",
            "run " & f & "/t.sh 'run'", "run " & f & "/t.bat 'runbat'",
            "runapp " & f & "/t.sh 'app'", "runapp " & f & "/t.bat 'appbat'",
            "run " & f & "/v.vbs 'runvbs'", "runapp " & f & "/v.vbs 'appvbs'", "runapp " & f & "/big.sh", "sleep 1"}))

        Assert.Contains("Out ->ran run", log)
        ' A .bat file is started through a /C command line with its path quoted and the argument's
        ' single quotes removed.
        Assert.Contains("Arg ->/C """ & f & "/t.bat"" runbat", log)
        Assert.Contains("Out ->bat runbat", log)
        ' Starting a program logs a change of current directory to that program's folder.
        Assert.Contains("Current Directory is now " & f, log)
        Assert.Equal("ran run" & vbLf, File.ReadAllText(f & "/run.out"))
        Assert.Equal("bat runbat" & vbLf, File.ReadAllText(f & "/runbat.out"))
        Assert.Equal("ran app" & vbLf, Wait(f & "/app.out"))
        Assert.Equal("bat appbat" & vbLf, Wait(f & "/appbat.out"))
        ' A .vbs file gets //NoLogo in front of its quoted path, whether started by run or runapp.
        Assert.Contains("Arg ->//NoLogo """ & f & "/v.vbs"" runvbs", log)
        Assert.Contains("Arg ->//NoLogo """ & f & "/v.vbs"" appvbs", log)
        ' big.out is written only after all 300000 bytes of output were taken, so this fails if
        ' runapp leaves the output pipe unread.
        Assert.Equal("done" & vbLf, Wait(f & "/big.out"))
    End Sub

    <Fact>
    Public Sub RunResultFillsUservarsOrShowsTheOutput()
        Dim run As New ScriptRun(), f As String = Prepare(run)
        File.WriteAllText(f & "/v.vbs", "WScript.Echo ""Microsoft (R) Windows Script Host Version 5.812""" & vbCrLf & "x = ""vb""" & vbCrLf & "WScript.Echo ""from "" & x" & vbCrLf)
        File.WriteAllText(f & "/s.ps1", "Write-Output ""ps one"" two" & vbCrLf)
        File.WriteAllText(f & "/c.cmd", "echo cmd out" & vbCrLf)
        ' runresult stores the program's output in the uservar named after the bar. With show it
        ' only logs the output.
        Dim log As String = run.Start(String.Join(vbCrLf, {"debug true",
            "runresult " & f & "/v.vbs 'one'|uservar1", "runresult " & f & "/s.ps1|UserVar2",
            "runresult " & f & "/c.cmd|show", "display %uservar1%+%uservar2%"}))

        Assert.Contains("Arg ->//NoLogo """ & f & "/v.vbs"" 'one'", log)
        ' The host's banner is logged but left out of the result; lines are joined by vbNewLine.
        Assert.Contains("Out ->Microsoft (R) Windows Script Host Version 5812", log)
        ' The banner line is dropped, so uservar1 holds only the script's own echo.
        Assert.Contains("USERVAR1 = from vb" & vbLf, log)
        Assert.Contains("Out ->ps one" & vbLf, log)
        ' Write-Output emits two objects here, and the two resulting lines are kept in the value,
        ' joined by vbCrLf.
        Assert.Contains("USERVAR2 = ps one" & vbCrLf & "two", log)
        Assert.Contains("Out ->cmd out", log)
        Assert.Contains("DISPLAY              from vb+ps one" & vbCrLf & "two", log)
    End Sub

    <Fact>
    Public Sub RunAsStartsTheProgramWithThePasswordOffItsCommandLine()
        Dim run As New ScriptRun(), f As String = Prepare(run)
        ' encrypt logs its text's encoded form. runas takes a user and a quoted program, and after
        ' the bar the password in that encoded form.
        Dim log As String = run.Start(String.Join(vbCrLf, {"debug true",
            "encrypt secret", "runas bob """ & f & "/t.sh""|ESUDSB"}))

        Assert.Contains("Encrypted/Decrypted String secret is ESUDSB", log)
        ' The generated command reads the password from standard input, so the log shows only the
        ' ReadLine expression and no password.
        Assert.Contains("('bob' , (ConvertTo-SecureString ([Console]::In.ReadLine()) -AsPlainText -Force))) -FilePath """ & f & "/t.sh"" -WindowStyle", log)
        Assert.Contains("Out ->ran ", log)
        ' No temporary file is left in the run folder's tmp directory afterwards.
        Assert.False(File.Exists(f & "/tmp/loginscript.tmp"))
    End Sub

    <Fact>
    Public Sub RunElevatedWritesItsScriptAndStartsTheProgram()
        Dim run As New ScriptRun(), f As String = Prepare(run)
        ' runelevated writes a script at its first path that launches the second path with the
        ' runas verb, then starts that script through the script host.
        Dim log As String = run.Start("debug true" & vbCrLf & "runelevated """ & f & "/up.vbs"" """ & f & "/t.sh""")

        Assert.Equal("Set objShell = CreateObject(""Shell.Application"")" & vbLf &
            "objShell.ShellExecute """ & f & "/t.sh"", """", """", ""runas"", 1" & vbLf, File.ReadAllText(f & "/up.vbs"))
        Assert.Contains("Arg ->//NoLogo """ & f & "/up.vbs""", log)
        ' t.sh was started with no argument, so it wrote ran followed by a space to none.out.
        Assert.Equal("ran " & vbLf, Wait(f & "/none.out"))
    End Sub

    <Fact>
    Public Sub QuserIdleSetsIdle()
        Dim log As String = New ScriptRun().Start("debug true" & vbCrLf & "quser idle" & vbCrLf & "display idle=#idle#")

        ' The idle value is either none or a time made of digits, colons and plus signs, and
        ' #idle# in the display must show the same text.
        Dim idle As Match = Regex.Match(log, "Idle Value : (none|[0-9:+]+)\n")
        Assert.True(idle.Success, log)
        Assert.Contains("DISPLAY              idle=" & idle.Groups(1).Value & vbLf, log)
    End Sub

    <Fact>
    Public Sub NetUseMapsAndDeletesDrives()
        Dim run As New ScriptRun()
        ' netuse takes a drive and a share, or a drive and delete, in either case, with the text
        ' after the bar added to the log. Both double and single quotes around the drive are
        ' accepted.
        Dim log As String = run.Start(String.Join(vbCrLf, {"debug true",
            "netuse x: ""\\server\share""|Mapped", "netuse y: ""\\srv\other""|Mapped",
            "netuse ""x:"" delete|gone", "netuse 'z:' DELETE|gone"}))

        Assert.Contains("x: \\server\share - OK |Mapped", log)
        Assert.Contains("x: /delete - OK |gone", log)
        ' Deleting a drive that was never mapped fails and logs the network message.
        Assert.Contains("z: /delete - FAILED The network connection could not be found", log)
        ' Only y: stays mapped. It is listed in upper case in windows/netuse.txt under run.Dir.
        Assert.Equal("Y: \\srv\other" & vbLf, File.ReadAllText(run.Dir & "/windows/netuse.txt"))
    End Sub

    <Fact>
    Public Sub MissingFilesAndIfsDecideWhatRuns()
        ' b is the same folder written with backslashes, for the iffile lines.
        Dim run As New ScriptRun(), f As String = Prepare(run), b As String = f.Replace("/", "\")
        ' Each missing program is reported and the script moves on. A false iffile stops the next
        ' run line, while a true one lets runresult fill uservar5. quser with an unknown option is
        ' refused.
        Dim log As String = run.Start(String.Join(vbCrLf, {"debug true",
            "run " & f & "/missing.bat", "run " & f & "/noprog", "runresult " & f & "/missing.vbs|uservar3",
            "runas bob """ & f & "/missing.sh""|ESUDSB", "runresult " & f & "/noprog|uservar4",
            "iffile " & b & "\nofile", "run " & f & "/t.sh 'skipped'",
            "iffile " & b & "\t.sh", "runresult " & f & "/t.sh|uservar5", "quser busy"}))

        Assert.Contains("--> ERROR: Cant Find File '" & f & "/missing.bat'", log)
        Assert.Contains("--> ERROR: Cant Find File '" & f & "/missing.vbs'", log)
        ' For runas, the path keeps its double quotes inside the reported single quotes.
        Assert.Contains("--> ERROR: Cant Find File '""" & f & "/missing.sh""'", log)
        Assert.Contains("Run -> File '" & f & "/noprog' Does not Exist!", log)
        Assert.Contains("--> ERROR: " & f & "/noprog ", log)
        Assert.Contains("--> NO ACTION: IF File " & b & "\nofile Exists - FAILED", log)
        Assert.False(File.Exists(f & "/skipped.out"))
        Assert.Contains("IF File " & b & "\t.sh Exists - OK", log)
        ' t.sh echoes ran plus a space, and the stored value has that trailing space trimmed.
        Assert.Contains("USERVAR5 = ran" & vbLf, log)
        Assert.Contains("--> NO ACTION: Missing Correct Command Line Values - FAILED", log)
    End Sub

End Class
