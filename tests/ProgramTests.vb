Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms

Public Class ProgramTests

    ' Load (run in-process: Shown runs the script and calls End) lays the window out from the cfg.
    <Fact>
    Public Sub LoadLaysOutTheWindowFromTheCfgFile()
        ' The cfg mixes key case and spacing, and includes a line with no = and an unknown key.
        ' Load must read past all of these.
        Dim cfg As String = Path.GetTempFileName()
        File.WriteAllLines(cfg, {"HEIGHT=400", "width = 600", "color=Red", "noise", "depth=9"})
        Dim type As Type = GetType(Global.Loginscript.Loginscript), flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Using form As New Global.Loginscript.Loginscript()
            type.GetField("cfgFile", flags).SetValue(form, cfg)
            type.GetField("noDomain", flags).SetValue(form, True) ' the test host has no nodomain switch
            ' Load is called directly through reflection, with the form as sender and empty event
            ' args.
            type.GetMethod("Loginscript_Load", flags).Invoke(form, {form, EventArgs.Empty})
            Dim heading As Control = form.Controls("Heading"), text As Control = form.Controls("ScriptText"), version As Control = form.Controls("Version")
            Assert.Equal(New Size(600, 400), form.Size)
            Assert.Equal(Color.Red.ToArgb(), form.BackColor.ToArgb())
            Dim h As Integer = heading.Height ' 25 as Load sets it; Mono keeps a one-line box's own height
            ' For a 600x400 window, 5-pixel margins give a width of 600 - 10 = 590. The heading
            ' starts at 5, and the text box starts right below it and ends at 395, so its height
            ' is 390 minus the heading's height.
            Assert.Equal(New Rectangle(5, 5, 590, h), heading.Bounds)
            Assert.Equal(New Rectangle(5, 5 + h, 590, 390 - h), text.Bounds)
            Assert.Matches("^Version \d\.\d $", version.Text)
            ' Version is placed one pixel above the text box's bottom and right-aligned to x =
            ' 595.
            Assert.Equal(text.Bottom - version.Height - 1, version.Top)
            Assert.Equal(595 - version.Width, version.Left)
            ' Or over the three flags is false only when every control is disabled.
            Assert.False(heading.Enabled Or text.Enabled Or version.Enabled)
        End Using
        File.Delete(cfg)
    End Sub

    ' hide and debug (debug.txt in the profile) are read; 1500 ends the pause, 999 is too small to count.
    <Fact>
    Public Sub SwitchesHideDebugAndTimeout()
        Dim run As New ScriptRun()
        ' The second argument is the switch line, holding nodomain, hide, debug and two numbers.
        Dim log As String = run.Start("debug true" & vbCrLf & "pause 3" & vbCrLf & "display never", "nodomain hide debug 1500 999")
        Assert.Contains("PAUSE                3 Secs", log)
        ' 1500 ms is logged as 1.5 secs and ends the run before the 3-second pause does, so
        ' display never is not reached.
        Assert.Contains("Script Timed Out After 1.5 secs", log)
        Assert.DoesNotContain("never", log)
        ' debug.txt in run.Home lists the settings the program read, each name padded to a column
        ' before the colon.
        Dim debug As String = File.ReadAllText(Path.Combine(run.Home, "debug.txt"))
        Assert.Contains("hideapp            :True", debug)
        Assert.Contains("timeout            :1500", debug)
        Assert.Matches("greeting           :(Morning|Afternoon|Evening)", debug)
    End Sub

    ' logfilepath from the cfg moves the log, debug true starts it afresh, logfile moves it on.
    <Fact>
    Public Sub LogFollowsCfgAndLogfile()
        Dim run As New ScriptRun()
        Dim first As String = Path.Combine(run.Folder, "logs", "Loginscript.log"), second As String = Path.Combine(run.Folder, "second.log")
        Directory.CreateDirectory(Path.GetDirectoryName(first))
        File.WriteAllText(first, "old run")
        Directory.CreateDirectory(run.Dir)
        ' The cfg sits in run.Dir and points logfilepath at the logs folder that holds the old
        ' log.
        File.WriteAllText(Path.Combine(run.Dir, "Loginscript.cfg"), "logfilepath=" & Path.GetDirectoryName(first))
        ' The returned log is empty once logfilepath moves the log, so both log files are read
        ' directly.
        Assert.Equal("", run.Start(String.Join(vbCrLf, {"debug true", "display first", "logfile " & second, "logfile " & second, "display second"})))
        Dim log As String = File.ReadAllText(first)
        Assert.DoesNotContain("old run", log)
        Assert.Contains("DISPLAY              first", log)
        Assert.Contains("LOGFILE              Setting LogFile to " & second & " - OK", log)
        log = File.ReadAllText(second)
        ' The second file receives the repeated logfile line and everything that follows it.
        Assert.Contains(second & " - OK", log)
        Assert.Contains("DISPLAY              second", log)
    End Sub

    ' Loginscript.env replaces the placeholder list: only uservars listed there are filled in.
    <Fact>
    Public Sub EnvFileListsTheUservarPlaceholders()
        Dim run As New ScriptRun()
        Directory.CreateDirectory(run.Dir)
        File.WriteAllText(Path.Combine(run.Dir, "Loginscript.env"), "%uservar2%" & vbCrLf)
        ' Only uservar2 is listed, so the display shows uservar1's placeholder as empty and
        ' uservar2's as B.
        Dim log As String = run.Start(String.Join(vbCrLf, {"debug true", "uservar1 A", "uservar2 B", "display [%uservar1%][%uservar2%]"}))
        Assert.Contains("DISPLAY              [][B]", log)
    End Sub

    <Fact>
    Public Sub ShowTextCommandsLogTheirText()
        Dim run As New ScriptRun()
        Dim shown As String = Path.Combine(run.Folder, "show.txt")
        Directory.CreateDirectory(run.Folder)
        File.WriteAllText(shown, "line one" & Environment.NewLine & Environment.NewLine & "  line two")
        ' Text after a bar in display is shown on screen but not logged. noblanks drops the blank
        ' line, and each remaining file line is logged after a space with its own indent kept.
        ' displayfile with no name logs an error.
        Dim log As String = run.Start(String.Join(vbCrLf, {"debug true", "heading Welcome all", "display Hello there | not logged",
            "greeting hi", "font Arial 11", "headingfont Arial", "displayfile """ & shown & """ noblanks", "displayfile"}))
        Assert.Contains("HEADING              Welcome all", log)
        ' Line feeds are changed to vbCrLf first, so the check for the trailing space before the
        ' line end works whichever break the log uses.
        Assert.Contains("DISPLAY              Hello there " & vbCrLf, log.Replace(vbLf, vbCrLf))
        Assert.DoesNotContain("not logged", log)
        Assert.Contains("GREETING             hi", log)
        Assert.Contains("FONT                 Arial 11", log)
        Assert.Contains("HEADINGFONT          Arial", log)
        Assert.Contains("DISPLAYFILE          " & shown, log)
        Assert.Contains(" line one", log)
        Assert.Contains("   line two", log)
        Assert.Contains("--> ERROR: No FileName", log)
    End Sub

    <Fact>
    Public Sub FlowCommandsSkipCommentAndEnd()
        Dim run As New ScriptRun()
        ' A false if skips the next non-blank line, so the blank line does not use up the skip. A
        ' rem after a false if cancels that if, so run3 shows. Lines starting with ' or // are
        ' comments. stopifmachine ends the run only on this machine's name, and the false if
        ' before the first end keeps that end from running.
        Dim log As String = run.Start(String.Join(vbCrLf, {"debug true", "if 1 = 2", "", "display skipped", "display run1",
            "if 1 = 2 then", "display skipped", "endif ", "if 2 = 2 {", "display run2", "}", "if 1 = 2", "rem cancel", "display run3",
            "'quoted", "//slashed", "if 1 = 2", "pause 5", "stopifmachine NOTTHISPC", "if 1 = 2", "end",
            "stopifmachine " & Environment.MachineName, "display never", "end"}))
        Assert.Contains("IF                   1 = 2 - FALSE", log)
        Assert.DoesNotContain("skipped", log)
        Assert.Contains("run1", log)
        Assert.Contains("ENDIF                (6)", log)
        Assert.Contains("run2", log)
        Assert.Contains("}                    (9)", log)
        Assert.Contains("REM                  WARNING:  'IF' logic cancelled! Will not apply to next command!", log)
        Assert.Contains("run3", log)
        Assert.DoesNotContain("Command Unknown", log)
        Assert.DoesNotContain("5 Secs", log)
        Assert.Contains("STOPIFMACHINE        NOTTHISPC", log)
        Assert.DoesNotContain("Force Script", log)
        Assert.DoesNotContain("never", log)
    End Sub

    ' Each file links to a fifo a writer opens every 0.3 s: copyfiles runs long, with DoEvents
    ' between files, so the timer ticks while the long-time function runs.
    <Fact>
    Public Sub IncreaseTimeoutSetsTheTicksALongCopyMayTake()
        Dim run As New ScriptRun()
        Dim src As String = Path.Combine(run.Folder, "src"), dst As String = Path.Combine(run.Folder, "dst"), pipe As String = Path.Combine(run.Folder, "pipe")
        Directory.CreateDirectory(dst)
        Directory.CreateDirectory(src)
        Process.Start("bash", "-c 'mkfifo " & pipe & " && for i in $(seq 40); do ln -s " & pipe & " " & src & "/f$i; done'").WaitForExit()
        ' The writer loop never ends on its own, so it is killed in Finally even if Start throws.
        Dim log As String, writer As Process = Process.Start("bash", "-c 'while :; do sleep 0.3; : > " & pipe & "; done'")
        Try
            ' nodomain 1001 sets a 1001 ms timeout, which the timeout message reports as 1.001
            ' secs.
            log = run.Start(String.Join(vbCrLf, {"debug true", "increasetimeout 2", "increasetimeout 12",
                "copyfiles """ & src & """ """ & dst & """"}), "nodomain 1001")
        Finally
            writer.Kill()
        End Try
        ' 2 is taken and 12 (outside 2 to 9) left: the tick after the second retry ends the run.
        Assert.Contains("COPYFILE or FOLDERSIZE Function Timed Out After 3 Retries of 1.001 secs", log)
    End Sub

End Class
