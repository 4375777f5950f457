Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Environment
Imports System.Text
Imports System.Management
Imports System.Web
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports System.IO
Imports Microsoft.Win32.TaskScheduler
Imports System.Reflection.Emit
Imports System.Transactions
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Text.RegularExpressions
Imports System.Drawing.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text.Encoding
Imports System.Xml.XPath
Imports System.Reflection
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms

Partial Public Class Loginscript
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the whole script engine when the form is first displayed, which the Shown event does
    ''' only once. It fills the placeholder token tables, clears the parse buffers and opens the log
    ''' files. Then it either logs a skip for administrators, or reads the variables file followed
    ''' by the command file. Each non-blank command line is split by Getcommand and dispatched
    ''' through one large Select Case on the lower-cased command word. TestExists links the lines:
    ''' an IF-style case sets it to 1 (passed) or -1 (failed), the next command reads it, and most
    ''' other commands call ResetIF when they finish. The handler ends by hiding the form and
    ''' stopping the process.
    ''' </summary>
    Private Sub Loginscript_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        ' The order of these three lines matters because later lines overwrite earlier ones. For
        ' example, hour 19 is set to "Afternoon" by the second line and then to "Evening" by the
        ' third. Hours 0–11 give Morning, 12–17 Afternoon and 18–23 Evening.
        If currentHour < 12 Then Greeting = "Morning"
        If currentHour > 11 Then Greeting = "Afternoon"
        If currentHour > 17 Then Greeting = "Evening"

        ' The eleven percent-delimited tokens go into indices 0 to 10 of envariable. That array
        ' must already have at least eleven elements when Shown runs, or these assignments throw
        ' before any script line is read. Nothing later in this method reads envariable; only the
        ' token strings are stored here.
        envariable(0) = "%appdata%"
        envariable(1) = "%localappdata%"
        envariable(2) = "%userfolder%"
        envariable(3) = "%computername%"
        envariable(4) = "%username%"
        ' Indices 5 to 9 hold the five user-variable tokens in the order 1 to 5, the same
        ' numbering the uservar array uses below. So envariable(4 + n) is the token text whose
        ' slot is uservar(n). For example, index 7 holds %uservar3% and uservar(3) is the slot the
        ' uservar3 command writes.
        envariable(5) = "%uservar1%"
        envariable(6) = "%uservar2%"
        envariable(7) = "%uservar3%"
        envariable(8) = "%uservar4%"
        envariable(9) = "%uservar5%"
        envariable(10) = "%userprofile%"

        ' The twelve hash-delimited tokens fill indices 0 to 11, so dbvariable needs at least
        ' twelve elements. The hash marks keep this family apart from the percent and dollar
        ' families, which live in separate arrays. As with envariable, nothing later in this
        ' method reads dbvariable.
        dbvariable(0) = "#date#"            'German Date
        dbvariable(1) = "#username#"        'Current logged on Username
        dbvariable(2) = "#time#"            'Short Time
        dbvariable(3) = "#longtime#"        'Long Time
        dbvariable(4) = "#longdate#"        'Long German Date
        dbvariable(5) = "#domain#"          'Current Logged On Domain
        dbvariable(6) = "#datetime#"        'International Date and Time (YYYY-MM-DD HH:MM:SS)
        dbvariable(7) = "#fullusername#"    'Current Logged On Users Full Name
        dbvariable(8) = "#idle#"            'Current Logged On User Idle Time
        dbvariable(9) = "#clientname#"      'Current Client Name or IP Address
        dbvariable(10) = "#datetimeutc#"    'International Date and Time (YYYY-MM-DD HH:MM:SS)
        dbvariable(11) = "#timezone#"       'Current timezone (UTC)

        ' Twenty dollar-delimited tokens fill indices 0 to 19 of pvariable, which therefore needs
        ' at least twenty elements. Several share names with fields this method keeps up to date.
        ' $filesize$ and $prevfilesize$ match the filesize and prevfilesize fields shifted by
        ' getfilesize, and $foldersize$ and $prevfoldersize$ match the pair shifted by
        ' getfoldersize.
        pvariable(0) = "$documents$"
        pvariable(1) = "$downloads$"
        pvariable(2) = "$pictures$"
        pvariable(3) = "$favourites$"
        pvariable(4) = "$filesize$"
        pvariable(5) = "$foldersize$"
        pvariable(6) = "$recyclesize$"
        pvariable(7) = "$desktop$"
        pvariable(8) = "$file$"
        pvariable(9) = "$folder$"
        pvariable(10) = "$prevfilesize$"
        pvariable(11) = "$prevfoldersize$"
        pvariable(12) = "$defaultprinter$"
        pvariable(13) = "$music$"
        pvariable(14) = "$videos$"
        pvariable(15) = "$contacts$"
        pvariable(16) = "$downloadssize$"
        pvariable(17) = "$desktopsize$"
        pvariable(18) = "$documentssize$"
        pvariable(19) = "$picturessize$"

        ' Slots 1 to 5 match uservar1 to uservar5; slot 0 is not used.
        For uservariable = 1 To 5
            uservar(uservariable) = ""
        Next uservariable

        ' ScriptText is the control that the font command restyles further down. Here it is given
        ' the standard arrow cursor before any script output is written.
        ScriptText.Cursor = Cursors.Arrow

        ' The parse buffers are cleared so that nothing from a previous run leaks into the first
        ' command.
        Part1 = ""
        Part2 = ""
        Part2notrim = ""
        Part3 = ""
        Part2e = ""
        PartX = ""
        TestText = ""

        ' CurrentCommand names the current phase as well as script commands. It reads RUNSCRIPT
        ' while the log files are created, READVARIABLES while the variables file is read, each
        ' line's Part1 during the loop, and COMPLETED at the end. During CreateFullDebugFile and
        ' CreateLogFile it therefore holds RUNSCRIPT.
        CurrentCommand = "RUNSCRIPT"

        ' The full debug file is created before the normal log file, in this order.
        If FullDebug = True Then CreateFullDebugFile()

        ' The normal log file is created whether or not the window is hidden and whether or not
        ' the user is an administrator. The logfile command can later change LogFile and call
        ' CreateLogFile again to switch to a new file partway through a script.
        CreateLogFile()

        'Show window only if NOT HIDEAPP
        If HideApp = False Then
            ' This handler runs after the form has appeared, so with HideApp off only the heading
            ' control needs an explicit Show here. The form itself is already on screen.
            Heading.Show()
        Else
            ' The hidden form is also disabled, so it cannot take focus or input while commands
            ' run.
            Me.Enabled = False
            Me.Visible = False
        End If

        ' Administrators skip the whole command file. Only one log line is written for them,
        ' below.
        If userisadmin = False Then
            ' The variables file is read before the command file, so anything it sets is in place
            ' before the first command runs.
            If My.Computer.FileSystem.FileExists(envfile) = True Then
                ' CurrentCommand changes to READVARIABLES only when the variables file exists. If
                ' envfile is missing, it stays at RUNSCRIPT until the first command line replaces
                ' it.
                CurrentCommand = "READVARIABLES"
                ' DetectEncoding returns the encoding as a name. That name is stored in the
                ' Encoding field and appended to PreDebugText, the text queued for the log.
                ' ReadVariables receives only the path, so the encoding detected here is recorded
                ' but not passed on to the reader.
                Encoding = DetectEncoding(envfile)
                PreDebugText &= envfile & " Encoding: " & Encoding & vbCrLf
                ReadVariables(envfile)
            End If
            If My.Computer.FileSystem.FileExists(inifile) = True Then
                ' The same Encoding field is overwritten with the command file's result, so after
                ' this line it no longer describes envfile. The name stored here is what the
                ' Select Case below uses to choose ReadEncoding.
                Encoding = DetectEncoding(inifile)
                PreDebugText &= inifile & " Encoding: " & Encoding & vbCrLf
                ' Only "ASCII" and "Unicode" change ReadEncoding. Any other detected encoding
                ' leaves ReadEncoding at whatever value it already held.
                Select Case Encoding
                    Case Is = "ASCII"
                        ReadEncoding = System.Text.ASCIIEncoding.ASCII
                    Case Is = "Unicode"
                        ReadEncoding = System.Text.UnicodeEncoding.Unicode
                End Select

                Dim lines As String()
                ' Starting from an empty array means a failed read gives zero loop passes. The
                ' error is logged and the script still reaches the "Completed" log line.
                lines = New String() {}
                Try
                    ' ReadAllLines loads the whole file at once and closes it before the loop
                    ' starts. A command that edits the command file itself, such as updatefile or
                    ' appendfile aimed at inifile, therefore does not change the lines being run
                    ' in this pass. Its effect shows only on the next run.
                    lines = IO.File.ReadAllLines(inifile, ReadEncoding)
                Catch ex As Exception
                    AddDebug("--> ERROR: " & inifile & " " & ex.Message & " - FAILED", True)
                End Try

                ' ItemSize holds the width of the dashed rule printed under the headings of
                ' getougroup, displayougroups, displaygroups and displayprinters. Each of those
                ' cases sets it through MaxCharGroup before using it, so no width carries over
                ' from one listing to the next.
                Dim ItemSize As Integer = 0

                ' LineNumber starts at 0 and is incremented before each line is examined, so the
                ' first line of the file is counted as 1.
                LineNumber = 0
                PrevLineNumber = -1

                For Each linetext As String In lines
                    ' LineNumber is counted before the blank-line check, so it matches the
                    ' physical line in the file, blank lines included. That is the value
                    ' lastIfline records and "endif" prints.
                    LineNumber += 1
                    ' Blank lines leave TestExists untouched. An IF followed by blank lines still
                    ' governs the next real command.
                    If Trim(linetext) <> "" Then

                        ' Once EndScript is set, every remaining line is treated as an empty
                        ' command. It falls to Case Else, which logs nothing but still calls
                        ' ResetIF, and the loop runs on to the end of the file without acting.
                        If EndScript = False Then
                            ' The cases below read this line's command from Part1 and its
                            ' arguments from Part2, Part2notrim, Part2e and Part3. The multi-group
                            ' tests also read argsplit and MAXargsplit. These are shared fields,
                            ' so a case that rewrites Part2, for example by pruning quotes or
                            ' adding CurrentPath, also changes what PreviousPart2 records at the
                            ' end of the pass.
                            Getcommand(linetext)
                        Else
                            ' Only Part1 is cleared once EndScript is set. Part2, Part2e and Part3
                            ' keep the values of the last line that was parsed. PreviousPart2 is
                            ' still copied from that Part2 at the end of each remaining pass.
                            Part1 = ""
                        End If

                        ' CurrentCommand takes Part1 in its original case, while matching below
                        ' uses a lower-cased, shortened copy. It therefore shows the command as
                        ' written in the script.
                        CurrentCommand = Part1

                        ' Only the first MaxPart1Length - 1 characters of the lower-cased command
                        ' take part in matching. A case label longer than that can never be
                        ' selected, so keep new command names within that length.
                        Select Case Mid(LCase(Part1), 1, MaxPart1Length - 1)

                            ' encrypt ignores TestExists, so it runs even after a failed IF.
                            ' AddDebug receives Part2 exactly as typed, so the unencrypted text
                            ' reaches the log before DisplayEncrypted is called with it.
                            Case Is = "encrypt"
                                If Len(Part2) > 0 Then
                                    AddDebug(Part2, True)
                                    DisplayEncrypted(Part2)
                                End If
                                ResetIF()

                            ' stopifmachine ignores TestExists. The COMPUTERNAME environment
                            ' variable and Part2 are both upper-cased before comparing, so "srv01"
                            ' matches a machine named SRV01. On a match Part3 is shown and
                            ' EndScript is set. From the next line on, every remaining line
                            ' becomes an empty command that only resets the IF state.
                            Case Is = "stopifmachine"
                                If Len(Part2) > 0 Then
                                    AddDebug(Part2, True)
                                    If UCase(System.Environment.GetEnvironmentVariable("COMPUTERNAME")) = UCase(Part2) Then
                                        AddText(Part3)
                                        EndScript = True
                                    End If
                                End If
                                ResetIF()

                            ' AndAlso short-circuits, so CInt is reached only after IsNumeric has
                            ' accepted Part2. With plain And, text such as "abc" would also be
                            ' passed to CInt and throw. For example, "5" is stored, "10" fails the
                            ' upper bound and "1" fails the lower one. IncreasedTimeout is
                            ' assigned the text itself, which Visual Basic converts to that
                            ' field's type.
                            Case Is = "increasetimeout"
                                If Len(Part2) > 0 Then
                                    AddDebug(Part2, True)
                                    ' Only 2 to 9 are accepted; other text and values outside
                                    ' that range are ignored silently.
                                    If IsNumeric(Part2) AndAlso CInt(Part2) > 1 AndAlso CInt(Part2) < 10 Then IncreasedTimeout = Part2
                                End If
                                ResetIF()

                            ' Both the zip path in Part2 and the destination in Part2e have single
                            ' and double quotes removed by Prune. UnziptoDirectory reports success
                            ' as a Boolean. Part3 is shown only on success and only when
                            ' non-empty. A failure is logged but nothing appears on screen. The
                            ' command does not consult TestExists.
                            Case Is = "unzipfile"
                                If Len(Part2) > 0 And Len(Part2e) > 0 Then
                                    Part2 = Prune(Part2, "'""")
                                    Part2e = Prune(Part2e, "'""")
                                    AddDebug(Part2, True)
                                    If UnziptoDirectory(Part2, Part2e, False) = True Then
                                        If Len(Part3) > 0 Then AddText(Part3)
                                    Else
                                        AddDebug("Zip File " & Part2 & " - FAILED", True)
                                    End If
                                End If
                                ResetIF()

                            ' The cleaned value stays in FolderSizeExclude for the rest of the
                            ' run. Both getfoldersize and iffoldersize pass it to
                            ' GetDirectorySize, so it affects every later folder measurement, not
                            ' only the next one.
                            Case Is = "foldersizeexclude"
                                If Len(Part2) > 0 Then
                                    Part2 = Prune(Part2, """")
                                    AddDebug("Setting Filesize Exclude Extension To " & Part2, True)
                                    FolderSizeExclude = Trim(Part2)
                                End If
                                ResetIF()

                            ' DefaultUserPath changes only when the folder exists. Otherwise the
                            ' old value is kept and a FAILED line is logged. Double quotes are
                            ' removed before the existence check, so a quoted path containing
                            ' spaces is accepted.
                            Case Is = "profilepath"
                                If Len(Part2) > 0 Then
                                    Part2 = Prune(Part2, """")
                                    If My.Computer.FileSystem.DirectoryExists(Part2) = True Then
                                        DefaultUserPath = Part2
                                        AddDebug("Setting DefaultUserPath Variable To " & Part2 & AddDebugText(), True)
                                        If Len(Part3) > 0 Then AddText(Part3)
                                    Else
                                        AddDebug("DefaultUserPath " & Part2 & " Does not exist - FAILED", True)
                                    End If
                                End If
                                ResetIF()

                            ' netuse ignores TestExists, so a failed IF does not stop a drive
                            ' mapping; the pending result is still cleared by ResetIF at the end.
                            ' Part2 and Part2e both go through Prune for single and double quotes,
                            ' while Part3 is passed unchanged.
                            Case Is = "netuse"
                                ' Part3 must be non-empty even for a DELETE, although the delete
                                ' call does not use it.
                                If Len(Part2) > 0 And Len(Part2e) > 0 And Len(Part3) > 0 Then
                                    ' DELETE in the second argument, in any case, removes the
                                    ' mapping named in Part2 instead of creating one.
                                    If UCase(Part2e) <> "DELETE" Then
                                        NetUse(Prune(Part2, "'"""), Prune(Part2e, "'"""), Part3, False)
                                    Else
                                        NetUse(Prune(Part2, "'"""), Prune(Part2e, "'"""), "", True)
                                    End If
                                End If
                                ResetIF()

                            ' ldapinfo does not call ResetIF, so a pending IF result carries past
                            ' it to the next command.
                            Case Is = "ldapinfo"
                                ' GetLDAPDN is called only when noDomain is False, so on a machine
                                ' without a domain this command writes nothing at all.
                                If noDomain = False Then
                                    AddDebug("Distinguished Domain Name: " & GetLDAPDN(), True)
                                End If

                            Case Is = "debug"
                                ' Only "true", in any case, turns logging on. Any other value
                                ' leaves DebugFile as it was.
                                If LCase(Part2) = "true" Then
                                    ' Logging can be switched on only if the log folder already
                                    ' exists. This case checks for the folder but does not create
                                    ' it.
                                    If My.Computer.FileSystem.DirectoryExists(logfilepath) = True Then
                                        DebugFile = True
                                        ' The start banner carries the date in year/month/day
                                        ' form, the upper-cased Windows user name and the machine
                                        ' name. The next line adds the path of the command file,
                                        ' so a log switched on here opens with what was run, for
                                        ' whom and where.
                                        AddDebug("Script Engine " & AppVersion & " Started. " & Date.Now.ToString("yyyy/MM/dd") & " for " & UCase(Environment.UserName) & " on " & MachineName, False)
                                        AddDebug("Using " & inifile, True)
                                    Else
                                        ' With no log folder the error goes to the screen, and
                                        ' logging stays off.
                                        AddText(Date.Now.ToString("HH:mm:ss") & " ERROR: Can't create log file in folder " & logfilepath & vbCrLf)
                                        DebugFile = False
                                    End If
                                End If
                                ResetIF()

                            ' newprinterport ignores TestExists. PreviousResult is set to Part2
                            ' even when Part2 is empty and no port was created.
                            Case Is = "newprinterport"
                                If Len(Part2) > 0 Then CreateNewPrinterPort(Part2)
                                PreviousResult = Part2
                                ResetIF()

                            Case Is = "defaultprinter"
                                ' ResetIF sits inside this If. When Printers is Nothing, a
                                ' pending IF result is left in place.
                                If Printers IsNot Nothing Then
                                    ' PrinterDefaultName gives the default printer's name, and an
                                    ' empty string selects the reminder branch below. tmpString is
                                    ' also used by runresult, quser, newprinter and the MD5 tests,
                                    ' and it is emptied again once this case is done with it.
                                    tmpString = PrinterDefaultName(Printers)
                                    If tmpString <> "" Then
                                        AddText("Your Default Printer is " & tmpString)
                                    Else
                                        If Len(Part3) > 0 Then
                                            AddText(Part3)
                                            ' Val returns 0 for non-numeric text, so a missing
                                            ' delay means no pause.
                                            slowdown(Val(Part2))
                                        Else
                                            AddText("Please Set Your Default Printer")
                                            slowdown(Val(Part2))
                                        End If
                                    End If
                                    tmpString = ""
                                    ResetIF()
                                End If

                            Case Is = "display"
                                ' TestExists 0 (no IF) shows Part2, and 1 (IF passed) shows Part2
                                ' and then Part3. After a failed IF (-1) nothing is shown.
                                ' Part2notrim keeps the leading spaces that Part2 loses.
                                If (TestExists = 0 Or TestExists = 1) And Len(Part2) > 0 Then
                                    AddText(Part2notrim)
                                    AddDebug(Part2notrim, True)
                                    ' PreviousResult takes the trimmed Part2, while the screen and
                                    ' the log received Part2notrim with its leading spaces.
                                    PreviousResult = Part2
                                End If
                                If TestExists = 1 And Len(Part3) > 0 Then
                                    AddText(Part3)
                                    PreviousResult = Part3
                                End If
                                ResetIF()

                            ' rmdir removes a whole folder tree. The length test on the next lines
                            ' runs before Prune, so surrounding double quotes count toward the
                            ' three characters needed.
                            Case Is = "rmdir"
                                If TestExists = 0 Or TestExists = 1 Then
                                    ' Paths of two characters or fewer are skipped with no log
                                    ' line.
                                    If Len(Part2) > 2 Then
                                        Part2 = Prune(Part2, """")
                                        If My.Computer.FileSystem.DirectoryExists(Part2) = True Then
                                            ' The trailing backslash is added only after the
                                            ' existence check. The log and CurrentFolder show the
                                            ' path with the slash.
                                            If Strings.Right(Part2, 1) <> "\" Then Part2 &= "\"
                                            CurrentFolder = Part2
                                            Try
                                                ' With DeleteAllContents, every file and subfolder
                                                ' goes along with the folder, and this call deletes
                                                ' permanently rather than moving anything to the
                                                ' Recycle Bin. Part3 is shown only when the folder
                                                ' is gone afterwards.
                                                My.Computer.FileSystem.DeleteDirectory(Part2, FileIO.DeleteDirectoryOption.DeleteAllContents)
                                                ' DoEvents lets the window repaint and handle
                                                ' messages after a delete that can take a long time
                                                ' on a large tree.
                                                Application.DoEvents()
                                            Catch ex As Exception
                                                AddDebug("--> ERROR: Could not remove directory '" & Part2 & "' " & ex.Message, True)
                                            End Try
                                            ' Success is judged by whether the folder is gone
                                            ' afterwards, not by the absence of an exception.
                                            If My.Computer.FileSystem.DirectoryExists(Part2) = True Then
                                                Outcome = "Remove Directory " & Part2 & " - FAILED #" & Err.Number
                                            Else
                                                Outcome = "Remove Directory " & Part2 & " - OK " & AddDebugText()
                                                AddText(Part3)
                                            End If
                                        Else
                                            ' A folder that is already missing counts as OK, but
                                            ' Part3 is not shown in that case.
                                            Outcome = "Directory " & Part2 & " Already removed or does not exist - OK"
                                        End If
                                        AddDebug(Outcome, True)
                                        Outcome = ""
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' mkdir follows the same pattern as rmdir. It runs only when
                            ' TestExists is 0 or 1, and the same three-character minimum is
                            ' checked before quotes are pruned.
                            Case Is = "mkdir"
                                If TestExists = 0 Or TestExists = 1 Then
                                    If Len(Part2) > 2 Then
                                        Part2 = Prune(Part2, """")
                                        If My.Computer.FileSystem.DirectoryExists(Part2) = False Then
                                            ' The trailing backslash is removed before
                                            ' CreateDirectory, and that form is the one logged.
                                            If Strings.Right(Part2, 1) = "\" Then Part2 = Strings.Left(Part2, Len(Part2) - 1)
                                            ' CurrentFolder is set before the attempt, so it names
                                            ' the target even when creation fails.
                                            CurrentFolder = Part2
                                            Try
                                                ' CreateDirectory also creates any missing parent
                                                ' folders, so one mkdir line can build a whole path
                                                ' such as C:\a\b\c.
                                                My.Computer.FileSystem.CreateDirectory(Part2)
                                            Catch ex As Exception
                                                AddDebug("--> ERROR: Could not create directory '" & Part2 & "' " & ex.Message, True)
                                            End Try
                                            If My.Computer.FileSystem.DirectoryExists(Part2) = True Then
                                                Outcome = "New Directory " & Part2 & " - OK " & AddDebugText()
                                                AddText(Part3)
                                            Else
                                                Outcome = "Error Creating Folder " & Part2 & " - FAILED #" & Err.Number
                                            End If
                                        Else
                                            ' An existing folder is logged as FAILED, and Part3 is
                                            ' not shown.
                                            Outcome = "Directory " & Part2 & " Already Exists - FAILED"
                                        End If
                                        AddDebug(Outcome, True)
                                        Outcome = ""
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' Like the other IF cases, ifcompare does not call ResetIF. The result
                            ' it leaves in TestExists is read by the next command. It writes only
                            ' to the log and shows nothing on screen, even on success.
                            Case Is = "ifcompare"
                                lastIfline = LineNumber
                                TestText = "IF Compare " & Part2 & " " & Trim(Part3) & " " & Part2e
                                ' Part3 carries the comparison text, printed between the two
                                ' values in the log. It is passed to ifcompare last.
                                If ifcompare(Part2, Part2e, Part3) = True Then
                                    AddDebug(Part2 & " " & Trim(Part3) & " " & Part2e & " - OK", True)
                                    TestExists = 1
                                Else
                                    AddDebug(Part2 & " " & Trim(Part3) & " " & Part2e & " - FAILED", True)
                                    TestExists = -1
                                End If

                            ' The key path is always under HKEY_CURRENT_USER. For example, Part2
                            ' "Software\Example" with Part3 "Setting" tests the value named
                            ' Setting in HKEY_CURRENT_USER\Software\Example. Nothing is shown on
                            ' screen. On success TestText is replaced with the "Found"
                            ' description.
                            Case Is = "ifreg"
                                lastIfline = LineNumber
                                ' The test defaults to false, so missing arguments count as "not
                                ' found".
                                TestExists = -1
                                TestText = "IF Reg " & Part2
                                If Len(Part2) > 0 And Len(Part3) > 0 Then
                                    AddDebug(Part2, True)
                                    ' Both a missing key and a missing value name return Nothing
                                    ' here, so either one makes the test false.
                                    If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & Part2, Part3, Nothing) IsNot Nothing Then
                                        TestText = Part3 & " Found in HKCU\" & Part2
                                        TestExists = 1
                                    End If
                                End If

                            ' Part2 is relative to HKEY_CURRENT_USER, and CreateSubKey builds any
                            ' missing keys along the path. So "Software\A\B" creates both A and B
                            ' when neither exists.
                            Case Is = "hkcu_addsubkey"
                                If TestExists = 0 Or TestExists = 1 Then
                                    If Len(Part2) > 0 Then
                                        AddDebug(Part2, True)
                                        Try
                                            ' CreateSubKey opens the key if it already exists. Any
                                            ' error is swallowed with no log entry.
                                            My.Computer.Registry.CurrentUser.CreateSubKey(Part2)
                                        Catch
                                        End Try
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' Registry.SetValue creates the key named by the full path if it is
                            ' missing, so no hkcu_addsubkey line is needed first. Only Part2e is
                            ' stripped of double quotes; Part2 and Part3 are used as written.
                            Case Is = "hkcu_setvlaue"
                                If TestExists = 0 Or TestExists = 1 Then
                                    If Len(Part2) > 0 And Len(Part2e) > 0 And Len(Part3) > 0 Then
                                        AddDebug(Part2, True)
                                        Part2e = Prune(Part2e, """")
                                        Try
                                            ' Part2e is the value name and Part3 the data. A
                                            ' String argument is stored as a REG_SZ value.
                                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\" & Part2, Part2e, Part3)
                                        Catch
                                        End Try
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' The delete runs only when TestExists is 0 or 1. Part2 is again a
                            ' path relative to HKEY_CURRENT_USER.
                            Case Is = "hkcu_delsubkey"
                                If TestExists = 0 Or TestExists = 1 Then
                                    If Len(Part2) > 0 Then
                                        AddDebug(Part2, True)
                                        Try
                                            ' DeleteSubKey throws when the key is missing or still
                                            ' has subkeys. Both cases are swallowed silently.
                                            My.Computer.Registry.CurrentUser.DeleteSubKey(Part2)
                                        Catch
                                        End Try
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' getougroup ignores TestExists. OUGroup is replaced, not added to, so
                            ' displayougroups and ifougroup see only the groups of the OU read
                            ' most recently here.
                            Case Is = "getougroup"
                                If Len(Trim(Part2)) > 0 And noDomain = False Then
                                    AddDebug(Part2, True)
                                    OUGroup = GetOUGroups(Part2)
                                    AddDebug("Groups Found in OU " & Part2, True)
                                    ' 19 is the length of "Groups Found in OU ", so the first
                                    ' argument equals the length of the heading logged above. For
                                    ' example, OU "Staff" gives 24.
                                    ItemSize = MaxCharGroup(19 + Len(Part2), OUGroup)
                                    AddDebug(StrDup(ItemSize, "-"), True)
                                    For Each GroupName As String In OUGroup
                                        AddDebug(GroupName, True)
                                    Next
                                End If
                                ResetIF()

                            ' Only groups that appear both in OUGroup and in UserGroup are
                            ' printed. The dashed rule is still sized from the whole OU list, even
                            ' when fewer names follow it.
                            Case Is = "displayougroups"
                                If OUGroup IsNot Nothing Then
                                    AddText("User found in the following Groups.")
                                    AddDebug("User found in the following Groups.", True)
                                    ItemSize = MaxCharGroup(36, OUGroup)
                                    AddText(StrDup(ItemSize, "-"))
                                    AddDebug(StrDup(ItemSize, "-"), True)
                                    For Each GroupName As String In OUGroup
                                        ' The lookup key is built in lower case, so UserGroup
                                        ' entries must be stored in lower case for a match.
                                        If UserGroup.Contains(LCase(DomainName) + "\" + LCase(GroupName)) Then
                                            AddText(GroupName)
                                            AddDebug(GroupName, True)
                                        End If
                                    Next
                                    Application.DoEvents()
                                Else
                                    AddDebug("No Groups have been retrieved.", True)
                                End If
                                ResetIF()

                            ' displaygroups ignores TestExists and prints every UserGroup entry
                            ' exactly as stored, on screen and in the log. The rule is sized from
                            ' the same list.
                            Case Is = "displaygroups"
                                AddText("Users Active Directory Groups")
                                AddDebug("Users Active Directory Groups", True)
                                ItemSize = MaxCharGroup(30, UserGroup)
                                AddText(StrDup(ItemSize, "-"))
                                AddDebug(StrDup(ItemSize, "-"), True)
                                For Each GroupName As String In UserGroup
                                    AddText(GroupName)
                                    AddDebug(GroupName, True)
                                Next
                                ResetIF()

                            ' The rule width comes from GetPrinterDetails(Printers), while the
                            ' rows are read straight from Printers as name and port.
                            Case Is = "displayprinters"
                                AddText("Users Network Printers")
                                AddDebug("Users Network Printers", True)
                                ItemSize = MaxCharGroup(30, GetPrinterDetails(Printers))
                                AddText(StrDup(ItemSize, "-"))
                                AddDebug(StrDup(ItemSize, "-"), True)
                                ' The printer list is walked only when Printers exists.
                                If Printers IsNot Nothing Then
                                    For Each Printer As PrinterDetails In Printers
                                        AddText(Printer.Name + " (" + Printer.Port + ")")
                                        AddDebug(Printer.Name + " (" + Printer.Port + ")", True)
                                    Next
                                End If
                                ResetIF()

                            ' Part2 is logged once and then used as a prefix on each printer line
                            ' on screen, for example "Connected Printer1 (Port1)". The per-printer
                            ' lines are not logged.
                            Case Is = "printermessage"
                                AddDebug(Part2, True)
                                If Len(Trim(Part2)) > 0 Then
                                    If Printers IsNot Nothing Then
                                        For Each Printer As PrinterDetails In Printers
                                            AddText(Part2 + " " + Printer.Name + " (" + Printer.Port + ")")
                                        Next
                                        Application.DoEvents()
                                    End If
                                End If
                                ResetIF()

                            ' A failed ifougroup leaves TestText empty, so the NO ACTION line of a
                            ' skipped command after it has no description.
                            Case Is = "ifougroup"
                                lastIfline = LineNumber
                                AddDebug(Part2, True)
                                TestExists = -1
                                TestText = ""
                                ' OUGroup must already be filled by getougroup. Part3 is shown
                                ' once for every matching group.
                                For Each GroupName As String In OUGroup
                                    If UserGroup.Contains(LCase(DomainName) + "\" + LCase(GroupName)) Then
                                        If TestText = "" Then
                                            TestText = "IF User in OU Group = '" & DomainName & "\" & GroupName & "'"
                                        Else
                                            TestText &= ",'" & DomainName & "\" & GroupName & "'"
                                        End If
                                        TestExists = 1
                                        AddText(Part3)
                                    End If
                                Next

                            Case Is = "ifgroup"
                                lastIfline = LineNumber
                                AddDebug(Part2, True)
                                ' MAXargsplit = 0 means Getcommand found a single group name,
                                ' which is in Part2. Otherwise the names are in argsplit(0) to
                                ' argsplit(MAXargsplit - 1), and Part2 is not consulted.
                                If MAXargsplit = 0 Then
                                    TestText = "IF User in Group = '" & DomainName & "\" & Part2 & "'"
                                    ' For example, with DomainName "CORP" and Part2 "Sales", the
                                    ' lookup key is "corp\sales". The test passes only when
                                    ' UserGroup holds exactly that text.
                                    If UserGroup.Contains(LCase(DomainName) + "\" + LCase(Part2)) Then
                                        TestExists = 1
                                        AddText(Part3)
                                    Else
                                        TestExists = -1
                                    End If
                                Else
                                    ' This is an all-of test. It starts true and any missing group
                                    ' turns it false. Unlike the single-group branch, this branch
                                    ' never shows Part3.
                                    TestExists = 1
                                    TestText = ""
                                    ' Worked example: MAXargsplit 2, argsplit(0) "A", argsplit(1)
                                    ' "B", DomainName "D", and a user in A only. This ends with
                                    ' TestExists -1 and TestText "IF User in All Groups =
                                    ' 'D\A','D\B'". The loop has no early exit, so TestText always
                                    ' names every group tested.
                                    For GroupArgsplit As Integer = 0 To MAXargsplit - 1
                                        If GroupArgsplit > 0 Then
                                            TestText &= ",'" & DomainName & "\" & argsplit(GroupArgsplit) & "'"
                                        Else
                                            TestText = "IF User in All Groups = '" & DomainName & "\" & argsplit(GroupArgsplit) & "'"
                                        End If
                                        ' One missing group makes the whole "all groups" test false.
                                        If Not UserGroup.Contains(LCase(DomainName) + "\" + LCase(argsplit(GroupArgsplit))) Then
                                            TestExists = -1
                                        End If
                                    Next
                                End If

                            Case Is = "ifonegroup"
                                lastIfline = LineNumber
                                AddDebug(Part2, True)
                                If MAXargsplit = 0 Then
                                    TestText = "IF User in a Group = '" & DomainName & "\" & Part2 & "'"
                                    If UserGroup.Contains(LCase(DomainName) + "\" + LCase(Part2)) Then
                                        TestExists = 1
                                        AddText(Part3)
                                    Else
                                        TestExists = -1
                                    End If
                                Else
                                    ' This is an any-of test. It starts false and stops at the
                                    ' first group the user is in. Part3 is shown once after the
                                    ' loop, not once per match.
                                    TestExists = -1
                                    TestText = ""
                                    ' Because of the Exit For below, TestText lists groups only up
                                    ' to the first match. With A, B and C and a user in B, it ends
                                    ' at 'D\B' and C is never checked.
                                    For GroupArgsplit As Integer = 0 To MAXargsplit - 1
                                        If GroupArgsplit > 0 Then
                                            TestText &= ",'" & DomainName & "\" & argsplit(GroupArgsplit) & "'"
                                        Else
                                            TestText = "IF User in One Group = '" & DomainName & "\" & argsplit(GroupArgsplit) & "'"
                                        End If
                                        If UserGroup.Contains(LCase(DomainName) + "\" + LCase(argsplit(GroupArgsplit))) = True Then
                                            TestExists = 1
                                            Exit For
                                        End If
                                    Next
                                    If TestExists = 1 Then
                                        AddText(Part3)
                                    End If
                                End If

                            Case Is = "ifnotgroup"
                                lastIfline = LineNumber
                                AddDebug(Part2, True)
                                If MAXargsplit = 0 Then
                                    TestText = "IF User not in a Group = '" & LCase(DomainName) & "\" & Part2 & "'"
                                    If UserGroup.Contains(LCase(DomainName) + "\" + LCase(Part2)) = True Then
                                        TestExists = -1
                                    Else
                                        TestExists = 1
                                        AddText(Part3)
                                    End If
                                Else
                                    TestText = ""
                                    ' This test starts true and is turned false by any listed
                                    ' group the user belongs to. Part3 is shown only when the user
                                    ' is in none of them.
                                    TestExists = 1
                                    ' This loop has no Exit For, so TestText names every group
                                    ' even after one match has decided the result. With A and B
                                    ' and a user in A, TestExists ends at -1 and Part3 stays
                                    ' hidden.
                                    For GroupArgsplit As Integer = 0 To MAXargsplit - 1
                                        If GroupArgsplit > 0 Then
                                            TestText &= ",'" & DomainName & "\" & argsplit(GroupArgsplit) & "'"
                                        Else
                                            TestText = "IF User NOT in Any Groups = '" & DomainName & "\" & argsplit(GroupArgsplit) & "'"
                                        End If
                                        If UserGroup.Contains(LCase(DomainName) + "\" + LCase(argsplit(GroupArgsplit))) Then
                                            TestExists = -1
                                        End If
                                    Next
                                    If TestExists = 1 Then
                                        AddText(Part3)
                                    End If
                                End If

                            ' Part2e has to be the full destination file path, since success is
                            ' judged with FileExists on it. When the source file is missing,
                            ' UpdateAndCopyFile is not called and only a FAILED line is logged.
                            Case Is = "copyupdatefile"
                                If TestExists = 0 Or TestExists = 1 Then
                                    Part2 = Prune(Part2, """")
                                    Part2e = Prune(Part2e, """")
                                    If My.Computer.FileSystem.FileExists(Part2) = True Then
                                        ' The flag is raised only for the duration of the copy and
                                        ' lowered straight after.
                                        EnableLongTimeFunction = True
                                        UpdateAndCopyFile(Part2, Part2e)
                                        Application.DoEvents()
                                        EnableLongTimeFunction = False
                                        ' The result is judged only by the destination existing
                                        ' afterwards, so a destination that existed beforehand
                                        ' also reads as OK.
                                        success = My.Computer.FileSystem.FileExists(Part2e)
                                        If success = True Then
                                            AddDebug("Copying " & Part2 & " to " & Part2e & " - OK " & AddDebugText(), True)
                                            AddText(Part3)
                                        Else
                                            AddDebug("Copying " & Part2 & " to " & Part2e & " - FAILED #" & Err.Number, True)
                                        End If
                                    Else
                                        AddDebug("Source File " & Part2 & " does not Exist - FAILED", True)
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' CurrentFolder is set before the quotes and trailing backslash are
                            ' removed, so it holds Part2 as written in the script.
                            Case Is = "copyfiles"
                                If TestExists = 0 Or TestExists = 1 Then
                                    CurrentFolder = Part2
                                    If Len(Part2) > 0 Then
                                        Part2 = Prune(Part2, """")
                                        If Strings.Right(Part2, 1) = "\" Then Part2 = Strings.Left(Part2, Len(Part2) - 1)
                                    End If
                                    If Len(Part2e) > 0 Then
                                        Part2e = Prune(Part2e, """")
                                        If Strings.Right(Part2e, 1) = "\" Then Part2e = Strings.Left(Part2e, Len(Part2e) - 1)
                                    End If
                                    If My.Computer.FileSystem.DirectoryExists(Part2) = True Then
                                        If My.Computer.FileSystem.DirectoryExists(Part2e) = True Then
                                            EnableLongTimeFunction = True
                                            ' Only files directly inside Part2 are copied;
                                            ' subfolders are not. Existing destination files are
                                            ' overwritten.
                                            For Each sourceFile As String In My.Computer.FileSystem.GetFiles(Part2)
                                                Try
                                                    ' Part2e had its trailing backslash removed above,
                                                    ' so joining with "\" here gives one separator, not
                                                    ' two.
                                                    FileName = Part2e & "\" & GetFileName(sourceFile)
                                                    My.Computer.FileSystem.CopyFile(sourceFile, FileName, True)
                                                Catch ex As Exception
                                                    AddDebug("--> ERROR: " + sourceFile + " " + ex.Message + " - FAILED", True)
                                                End Try
                                                Application.DoEvents()
                                            Next
                                            EnableLongTimeFunction = False
                                            ' Only the last copied file is checked. With an empty
                                            ' source folder, FileName still holds whatever an
                                            ' earlier command left in it.
                                            success = My.Computer.FileSystem.FileExists(FileName)
                                            If success = True Then
                                                AddDebug(Part2 & " to " & Part2e & " - OK " & AddDebugText(), True)
                                                AddText(Part3)
                                            Else
                                                AddDebug(Part2 & " to " & Part2e & " - FAILED #" & Err.Number, True)
                                            End If
                                            Application.DoEvents()
                                        Else
                                            AddDebug("Destination Folder " & Part2e & " does not Exist - FAILED", True)
                                        End If
                                    Else
                                        AddDebug("Source Folder " & Part2 & " does not Exist - FAILED", True)
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            Case Is = "copyfile"
                                If TestExists = 0 Or TestExists = 1 Then
                                    Part2 = Prune(Part2, """")
                                    Part2e = Prune(Part2e, """")
                                    If My.Computer.FileSystem.FileExists(Part2) = True Then
                                        ' There are three destination forms. With no backslash,
                                        ' the copy goes into the source folder under the new name,
                                        ' so "C:\a\x.txt" with "y.txt" gives C:\a\y.txt. With a
                                        ' backslash but no dot, Part2e is a folder, so "D:\b"
                                        ' gives D:\b\x.txt. Anything else is taken as a full file
                                        ' path. A folder whose name contains a dot is therefore
                                        ' treated as a file path.
                                        If InStr(Part2e, "\") = 0 Then
                                            FileName = GetFolderName(Part2) & "\" & Part2e
                                            Part2e = GetFolderName(Part2)
                                        ElseIf InStr(Part2e, ".") = 0 Then
                                            FileName = Part2e & "\" & GetFileName(Part2)
                                        Else
                                            FileName = Part2e
                                            Part2e = GetFolderName(FileName)
                                        End If
                                        ' CurrentFile and CurrentFolder are set from the resolved
                                        ' destination, not from the source, and before the copy is
                                        ' attempted.
                                        CurrentFile = GetFileName(FileName)
                                        CurrentFolder = Part2e
                                        ' In the first form Part2e was replaced by the source
                                        ' file's folder, which exists because the source file
                                        ' does. This check therefore matters only for the other
                                        ' two forms.
                                        If My.Computer.FileSystem.DirectoryExists(Part2e) = True Then
                                            EnableLongTimeFunction = True
                                            Try
                                                My.Computer.FileSystem.CopyFile(Part2, FileName, True)
                                            Catch ex As Exception
                                                AddDebug("--> ERROR: " + Part2 + " " + ex.Message + " - FAILED", True)
                                            End Try
                                            Application.DoEvents()
                                            EnableLongTimeFunction = False
                                            success = My.Computer.FileSystem.FileExists(FileName)
                                            If success = True Then
                                                AddDebug(Part2 & " to " & FileName & " - OK " & AddDebugText(), True)
                                                AddText(Part3)
                                            Else
                                                AddDebug(Part2 & " to " & FileName & " - FAILED #" & Err.Number, True)
                                            End If
                                            Application.DoEvents()
                                        Else
                                            AddDebug("Destination " & Part2e & " does not Exist - FAILED", True)
                                        End If
                                    Else
                                        AddDebug("Source " & Part2 & " does not Exist - FAILED", True)
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' copyfolder and copydirectory are the same command. Apart from a
                            ' missing source, this case logs nothing about the outcome and never
                            ' shows Part3.
                            Case Is = "copyfolder", "copydirectory"
                                If TestExists = 0 Or TestExists = 1 Then
                                    Part2 = Prune(Part2, """")
                                    Part2e = Prune(Part2e, """")
                                    If My.Computer.FileSystem.DirectoryExists(Part2) = True Then
                                        ' Both paths end in a backslash before CopyDirectory is
                                        ' called.
                                        If Strings.Right(Part2, 1) <> "\" Then Part2 &= "\"
                                        If Strings.Right(Part2e, 1) <> "\" Then Part2e &= "\"
                                        CopyDirectory(Part2, Part2e)
                                    Else
                                        AddDebug("Source " & Part2 & " does not Exist - FAILED", True)
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            Case Is = "iffile"
                                lastIfline = LineNumber
                                If Len(Part2) > 0 Then
                                    Part2 = Prune(Part2, """")
                                    ' A bare file name is resolved against CurrentPath, the folder
                                    ' last set by "cd".
                                    If InStr(Part2, "\") = 0 Then Part2 = CurrentPath & "\" & Part2
                                    ' CurrentFile receives the resolved path, after the
                                    ' CurrentPath prefix has been applied.
                                    CurrentFile = Part2
                                    TestText = "IF File " & Part2 & " Exists"
                                    If My.Computer.FileSystem.FileExists(Part2) = True Then
                                        Outcome = "File " & Part2 & " Exists - TRUE " & AddDebugText()
                                        TestExists = 1
                                        AddText(Part3)
                                    Else
                                        Outcome = "File " & Part2 & " Exists - FALSE"
                                        TestExists = -1
                                    End If
                                    AddDebug(Outcome, True)
                                    Outcome = ""
                                End If

                            ' ifnotfile resolves a bare name against CurrentPath just as iffile
                            ' does. Part3 is shown before the OK line is logged.
                            Case Is = "ifnotfile"
                                lastIfline = LineNumber
                                If Len(Part2) > 0 Then
                                    Part2 = Prune(Part2, """")
                                    If InStr(Part2, "\") = 0 Then Part2 = CurrentPath & "\" & Part2
                                    CurrentFile = Part2
                                    TestText = "IF File " & Part2 & " Does NOT Exist"
                                    If My.Computer.FileSystem.FileExists(Part2) = True Then
                                        Outcome = "File " & Part2 & " NOT Found - FAILED"
                                        TestExists = -1
                                    Else
                                        AddText(Part3)
                                        TestExists = 1
                                        Outcome = "File " & Part2 & " NOT Found - OK " & AddDebugText()
                                    End If
                                    AddDebug(Outcome, True)
                                    Outcome = ""
                                End If

                            ' Unlike iffile, ifdirectory does not prefix CurrentPath, so
                            ' DirectoryExists resolves a relative name against the process's
                            ' current directory. The two can differ after runapp, which changes
                            ' directory without updating CurrentPath.
                            Case Is = "ifdirectory", "iffolder"
                                lastIfline = LineNumber
                                AddDebug(Part2, True)
                                If Len(Part2) > 0 Then
                                    Part2 = Prune(Part2, """")
                                    CurrentFolder = Part2
                                    TestText = "IF Directory " & Part2 & " Exists"
                                    If My.Computer.FileSystem.DirectoryExists(Part2) = True Then
                                        TestExists = 1
                                        AddText(Part3)
                                        AddDebug("Directory " & Part2 & " Exists - TRUE " & AddDebugText(), True)
                                    Else
                                        TestExists = -1
                                        AddDebug("Directory " & Part2 & " Exists - FALSE", True)
                                    End If
                                End If

                            ' The length test runs before quotes are pruned. With one character or
                            ' none in Part2, TestText is still set but TestExists keeps whatever
                            ' value it had.
                            Case Is = "ifcd"
                                lastIfline = LineNumber
                                TestText = "IF Current Directory is " & Part2
                                If Len(Part2) > 1 Then
                                    Part2 = Prune(Part2, "'""")
                                    CurrentFolder = Part2
                                    ' The trailing backslash is removed before comparing. A root
                                    ' such as "C:\" becomes "C:", which never equals
                                    ' CurrentDirectory for a root, since that ends in a backslash.
                                    If Strings.Right(Part2, 1) = "\" Then Part2 = Strings.Left(Part2, Len(Part2) - 1)
                                    If My.Computer.FileSystem.CurrentDirectory = Part2 Then
                                        TestExists = 1
                                        AddText(Part3)
                                        AddDebug("Current Directory " & Part2 & " - TRUE", True)
                                    Else
                                        TestExists = -1
                                        AddDebug("Current Directory " & My.Computer.FileSystem.CurrentDirectory & " is " & Part2 & " - FALSE", True)
                                    End If
                                End If

                            ' The same length rule applies here. With one character or fewer,
                            ' TestText changes while TestExists does not.
                            Case Is = "ifnotdirectory"
                                lastIfline = LineNumber
                                TestText = "IF Directory " & Part2 & " Does NOT Exist"
                                If Len(Part2) > 1 Then
                                    CurrentFolder = Part2
                                    If My.Computer.FileSystem.DirectoryExists(Part2) = False Then
                                        TestExists = 1
                                        AddText(Part3)
                                        AddDebug("Directory " & Part2 & " NOT Found - TRUE" & AddDebugText(), True)
                                    Else
                                        TestExists = -1
                                        AddDebug(Part2 & " NOT Found - FALSE", True)
                                    End If
                                End If

                            ' ifdefaultprinter and ifnotdefaultprinter make the same
                            ' PrinterDefault call with opposite meanings. Each shows Part3 only
                            ' when its own condition holds.
                            Case Is = "ifdefaultprinter"
                                lastIfline = LineNumber
                                TestText = "IF Default printer is set"
                                If PrinterDefault(Printers) = True Then
                                    AddDebug("Default Printer Found - TRUE", True)
                                    AddText(Part3)
                                    TestExists = 1
                                Else
                                    TestExists = -1
                                    AddDebug("Default Printer Found - FALSE", True)
                                End If

                            Case Is = "ifnotdefaultprinter"
                                lastIfline = LineNumber
                                TestText = "IF Default printer Is NOT set"
                                If Not PrinterDefault(Printers) Then
                                    TestExists = 1
                                    AddDebug("Default Printer NOT Found - TRUE", True)
                                    AddText(Part3)
                                Else
                                    TestExists = -1
                                    AddDebug("Default Printer NOT Found - FALSE", True)
                                End If

                            Case Is = "delfile"
                                If TestExists = 0 Or TestExists = 1 Then
                                    ' A name without a backslash is taken relative to CurrentPath.
                                    ' A missing file is logged as already deleted and counts as
                                    ' OK.
                                    If InStr(Part2, "\") = 0 Then Part2 = CurrentPath & "\" & Part2
                                    If My.Computer.FileSystem.FileExists(Part2) = True Then
                                        Try
                                            ' DeleteFile removes the file permanently, not to the
                                            ' Recycle Bin. Any exception is swallowed by the empty
                                            ' Catch.
                                            My.Computer.FileSystem.DeleteFile(Part2)
                                        Catch
                                        End Try
                                        Outcome = Part2 & " - OK " & AddDebugText()
                                        If Err.Number > 0 Then
                                            Outcome = Part2 & " - FAILED #" & Err.Number
                                        Else
                                            AddText(Part3)
                                        End If
                                        Application.DoEvents()
                                    Else
                                        Outcome = Part2 & " Not Found - Already Deleted - OK"
                                    End If
                                    AddDebug(Outcome, True)
                                    Outcome = ""
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' When Part2e holds arguments, Part3 is passed to AddText even if it
                            ' is empty. Without arguments it is shown only when non-empty. Either
                            ' way the DoEvents calls let the window repaint before and after
                            ' RunFile.
                            Case Is = "run"
                                If TestExists = 0 Or TestExists = 1 Then
                                    TestText = "RUN IF User in Group = '" & DomainName & "\" & Part2 & "'"
                                    If Len(Part2e) > 0 Then
                                        AddText(Part3)
                                        Application.DoEvents()
                                        RunFile(Part2, Part2e)
                                        Application.DoEvents()
                                    Else
                                        If Len(Part3) > 0 Then
                                            AddText(Part3)
                                            Application.DoEvents()
                                        End If
                                        RunFile(Part2, "")
                                        Application.DoEvents()
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' runas needs both Part2 and Part2e. Part3 is handed to RunFileAs
                            ' rather than shown, and nothing appears on screen from this case.
                            Case Is = "runas"
                                If TestExists = 0 Or TestExists = 1 Then
                                    TestText = "RUN File using credentails " & Part2 & " " & Part2e
                                    If Len(Part2) > 0 And Len(Part2e) > 0 Then
                                        RunFileAs(Part2, Part2e, Part3, "")
                                        Application.DoEvents()
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' TestExists is set to 0 only inside the branch with both values
                            ' present. Missing values therefore leave the previous result in
                            ' place. CheckFileCharPOS is read right after CheckFile returns True
                            ' and is printed after a # in the log.
                            Case Is = "ifcheckfile"
                                lastIfline = LineNumber
                                If Len(Part2) > 0 And Len(Part2e) > 0 Then
                                    If InStr(Part2, "\") = 0 Then Part2 = CurrentPath & "\" & Part2
                                    TestExists = 0
                                    TestText = "If Text File Contains Text '" & Part2e & "'"
                                    If CheckFile(Part2, Part2e) = True Then
                                        TestExists = 1
                                        AddText(Part3)
                                        AddDebug("#" & CheckFileCharPOS & " " & Part2 & " Contains Text '" & Part2e & "' - OK " & AddDebugText(), True)
                                    Else
                                        TestExists = -1
                                        AddDebug(Part2 & " Does not Contain Text '" & Part2e & "' - NOT FOUND", True)
                                    End If
                                Else
                                    AddDebug("Err ->Missing Values (" & Part2 & ") (" & Part2e & ")", True)
                                End If

                            ' checkfile is the non-IF form. It shows Part3 on a match but never
                            ' changes TestExists, and it runs whatever TestExists holds before
                            ' clearing the pending IF at the end.
                            Case Is = "checkfile"
                                If Len(Part2) > 0 And Len(Part2e) > 0 Then
                                    If InStr(Part2, "\") = 0 Then Part2 = CurrentPath & "\" & Part2
                                    TestText = "Text File Contains Text '" & Part2e & "'"
                                    If CheckFile(Part2, Part2e) = True Then
                                        AddText(Part3)
                                        AddDebug(Part2 & " Contains Text '" & Part2e & "' - OK " & AddDebugText(), True)
                                    Else
                                        AddDebug(Part2 & " Does NOT Contain Text '" & Part2e & "' - NOT FOUND", True)
                                    End If
                                Else
                                    AddDebug("Err ->Missing Values (" & Part2 & ") (" & Part2e & ")", True)
                                End If
                                ResetIF()

                            ' As the log line states, Part2e is the text searched for and Part3
                            ' its replacement. updatefile does not consult TestExists, and a bare
                            ' file name is resolved against CurrentPath.
                            Case Is = "updatefile"
                                If Len(Part2) > 0 And Len(Part2e) > 0 And Len(Part3) > 0 Then
                                    If InStr(Part2, "\") = 0 Then Part2 = CurrentPath & "\" & Part2
                                    If UpdateFile(Part2, Part2e, Part3) = True Then
                                        AddDebug(Part2 & " Replaced Text '" & Part2e & "' WITH '" & Part3 & "' - OK", True)
                                    Else
                                        AddDebug(Part2 & " Text '" & Part2e & "' - NOT FOUND", True)
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            Case Is = "cd"
                                If TestExists = 0 Or TestExists = 1 Then
                                    If Len(Part2) > 0 Then
                                        ' The drive is switched first, when the target's first
                                        ' letter differs from CurrentPath's, because ChDir alone
                                        ' does not change drives.
                                        Drive = UCase(Mid(CurrentPath, 1, 1))
                                        If UCase(Mid(Part2, 1, 1)) <> Drive Then
                                            Try
                                                ChDrive(UCase(Mid(Part2, 1, 1)))
                                            Catch
                                            End Try
                                            Application.DoEvents()
                                            AddDebug("Current Drive is now " & UCase(Mid(Part2, 1, 1)), True)
                                        End If
                                        ' IO.Directory.Exists accepts relative paths and resolves
                                        ' them against the process's current directory, which may
                                        ' already be on the new drive at this point.
                                        If IO.Directory.Exists(Part2) = True Then
                                            Try
                                                ChDir(Part2)
                                            Catch
                                            End Try
                                            Application.DoEvents()
                                            ' CurrentPath is refreshed from the real current
                                            ' directory. Later relative file names resolve against
                                            ' it.
                                            CurrentPath = My.Computer.FileSystem.CurrentDirectory
                                            If Err.Number = 0 Then
                                                AddDebug(CurrentPath & " - OK", True)
                                                AddText(Part3)
                                            Else
                                                AddDebug(Part2 & " - FAILED", True)
                                            End If
                                        Else
                                            ' A target that does not exist falls back to curdir.
                                            ' Part3 is still shown if that folder exists.
                                            AddDebug("Changing back to directory " & curdir, True)
                                            If IO.Directory.Exists(curdir) = True Then
                                                ChDir(curdir)
                                                Application.DoEvents()
                                                AddDebug("Current Directory is now " & My.Computer.FileSystem.CurrentDirectory, True)
                                                AddText(Part3)
                                            End If
                                        End If
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' A missing program file produces only the "Testing for" log line: no
                            ' FAILED entry, no Part3 and no launch.
                            Case Is = "runapp"
                                If TestExists = 0 Or TestExists = 1 Then
                                    If Len(Part2) > 0 Then
                                        Part2 = Prune(Part2, """")
                                        AddDebug("Testing for " & Part2, True)
                                        If My.Computer.FileSystem.FileExists(Part2) = True Then
                                            folderName = GetFolderName(Part2)
                                            AddDebug("Current Directory is " & folderName, True)
                                            ' UNC paths skip the drive and folder change entirely,
                                            ' so the program starts in whatever directory is
                                            ' current.
                                            If Mid(Part2, 1, 2) <> "\\" Then
                                                ' runapp changes drive and folder but never updates
                                                ' CurrentPath. Later bare file names in iffile,
                                                ' delfile and similar commands still resolve against
                                                ' the folder set by the last cd.
                                                Drive = UCase(Mid(CurrentPath, 1, 1))
                                                If UCase(Mid(Part2, 1, 1)) <> Drive Then
                                                    Try
                                                        ChDrive(UCase(Mid(Part2, 1, 1)))
                                                    Catch
                                                    End Try
                                                    Application.DoEvents()
                                                    AddDebug("Current Drive is now " & UCase(Mid(Part2, 1, 1)), True)
                                                End If
                                                If My.Computer.FileSystem.DirectoryExists(folderName) Then
                                                    Try
                                                        ChDir(folderName)
                                                    Catch
                                                    End Try
                                                    AddDebug("Current Directory is now " & My.Computer.FileSystem.CurrentDirectory, True)
                                                    Application.DoEvents()
                                                End If
                                            End If
                                            ' Part2e holds the program arguments. Part3 is shown
                                            ' before launch whenever it is set.
                                            If Len(Part2e) > 0 Then
                                                AddText(Part3)
                                                Application.DoEvents()
                                                RunApp(Part2, Part2e)
                                            ElseIf Len(Part3) > 0 Then
                                                AddText(Part3)
                                                Application.DoEvents()
                                                RunApp(Part2, "")
                                            Else
                                                Application.DoEvents()
                                                RunApp(Part2, "")
                                            End If
                                        End If
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' A comment line between an IF and its command cancels the IF. It logs
                            ' a warning and resets, so the command after the comment runs
                            ' unconditionally.
                            Case Is = "rem", "'", "//"
                                If TestExists <> 0 Then
                                    AddDebug("WARNING:  'IF' logic cancelled! Will not apply to next command!", True)
                                    ResetIF()
                                End If
                                ' Both previous-value fields are emptied on every comment line,
                                ' whether or not an IF was pending.
                                PreviousResult = ""
                                PreviousCommand = ""
                                ResetIF()

                            Case Is = "logfile"
                                ' logfile ignores TestExists. PreviousResult below receives the
                                ' pruned Part2 even when the name did not change.
                                If Len(Part2) > 0 Then
                                    Part2 = Prune(Part2, "'""")
                                    ' The comparison ignores case, so changing only the case of
                                    ' the name does not reopen the log.
                                    If LCase(LogFile) <> LCase(Part2) Then
                                        ' Until PreDebugText is empty, messages are queued there
                                        ' instead of being written straight away.
                                        If Len(PreDebugText) = 0 Then
                                            AddDebug("Setting LogFile to " & Part2 & " - OK", True)
                                        Else
                                            PreDebugText &= "Setting LogFile to " & Part2 & " - OK" & vbCrLf
                                        End If
                                        ' CreateLogFile takes no arguments, so LogFile must hold
                                        ' the new name before the call.
                                        LogFile = Part2
                                        CreateLogFile()
                                    Else
                                        AddDebug(LogFile & " - OK", True)
                                    End If
                                End If
                                PreviousResult = Part2
                                ResetIF()

                            Case Is = "pause", "sleep"
                                ' Val takes the leading number from the text, so "2.5" passes 2.5
                                ' to slowdown and "abc" gives 0. A skipped pause logs nothing, yet
                                ' PreviousResult is still set.
                                If TestExists = 0 Or TestExists = 1 Then
                                    AddDebug(Part2 & " Secs", True)
                                    slowdown(Val(Part2))
                                End If
                                PreviousResult = Part2 & " Secs"
                                ResetIF()

                            ' Set Font Details
                            Case Is = "headingfont"
                                AddDebug(Part2, True)
                                ' A size given in Part2e takes precedence over Part3. The size
                                ' text is converted to a number by the Font constructor, so it
                                ' must be numeric.
                                If Len(Part2e) <> 0 Then Part3 = Part2e
                                ' With no size given, the heading font defaults to 12 points.
                                If Len(Part3) = 0 Then Part3 = "12"
                                ' If the family name is not installed, the Font constructor falls
                                ' back to a default family instead of failing. A size that is not
                                ' numeric makes the conversion to a number throw. headingfont does
                                ' not consult TestExists.
                                Heading.Font = New Font(Part2, Part3)
                                PreviousResult = Part2
                                ResetIF()

                            ' Set Font Details
                            Case Is = "font"
                                AddDebug(Part2, True)
                                If Len(Part2e) <> 0 Then Part3 = Part2e
                                ' With no size given, the body font defaults to 10 points.
                                If Len(Part3) = 0 Then Part3 = "10"
                                ' font follows the same rules as headingfont but targets
                                ' ScriptText and defaults to 10 points. It too runs whatever
                                ' TestExists holds.
                                ScriptText.Font = New Font(Part2, Part3)
                                PreviousResult = Part2
                                ResetIF()

                            ' The heading text is logged before the IF check. When the IF failed,
                            ' PreviousPart2 still holds the Part2 of the line before this one, and
                            ' that value becomes PreviousResult.
                            Case Is = "heading"
                                AddDebug(Part2, True)
                                TestText = "Setting Heading to " & Part2
                                If TestExists = 0 Or TestExists = 1 Then
                                    Heading.Text = Part2
                                    PreviousPart2 = Heading.Text
                                End If
                                PreviousResult = PreviousPart2
                                PreviousPart2 = ""
                                ResetIF()

                            ' Part2 of a greeting line is only logged. The text shown is always
                            ' "Good", then the greeting chosen at start-up, then FullName, then
                            ' vbCrLf. greeting ignores TestExists.
                            Case Is = "greeting"
                                AddDebug(Part2, True)
                                ' Greeting was chosen from the hour when the form was shown.
                                PreviousPart2 = ("Good " & Greeting & " " & FullName)
                                AddText(PreviousPart2 & vbCrLf)
                                PreviousResult = PreviousPart2
                                PreviousPart2 = ""
                                ResetIF()

                            ' The comparison is exact, and uservar(1) starts as an empty string,
                            ' so ifuservar1 with an empty argument passes until uservar1 is set.
                            ' Nothing is shown on screen by these tests. The four that follow work
                            ' the same way on slots 2 to 5.
                            Case Is = "ifuservar1"
                                lastIfline = LineNumber
                                AddDebug(Part2, True)
                                TestText = "Test if uservar1 = """ & Part2 & """"
                                If uservar(1) = Part2 Then
                                    TestExists = 1
                                Else
                                    TestExists = -1
                                End If

                            Case Is = "ifuservar2"
                                lastIfline = LineNumber
                                AddDebug(Part2, True)
                                TestText = "Test if uservar2 = """ & Part2 & """"
                                If uservar(2) = Part2 Then
                                    TestExists = 1
                                Else
                                    TestExists = -1
                                End If

                            Case Is = "ifuservar3"
                                lastIfline = LineNumber
                                AddDebug(Part2, True)
                                TestText = "Test if uservar3 = """ & Part2 & """"
                                If uservar(3) = Part2 Then
                                    TestExists = 1
                                Else
                                    TestExists = -1
                                End If

                            Case Is = "ifuservar4"
                                lastIfline = LineNumber
                                AddDebug(Part2, True)
                                TestText = "Test if uservar4 = """ & Part2 & """"
                                If uservar(4) = Part2 Then
                                    TestExists = 1
                                Else
                                    TestExists = -1
                                End If

                            Case Is = "ifuservar5"
                                lastIfline = LineNumber
                                AddDebug(Part2, True)
                                TestText = "Test if uservar5 = """ & Part2 & """"
                                If uservar(5) = Part2 Then
                                    TestExists = 1
                                Else
                                    TestExists = -1
                                End If

                            ' Each uservarN line replaces slot N with Part2 exactly as parsed,
                            ' including an empty value, but only when no IF is pending or the last
                            ' IF passed. The value is logged even when the assignment is skipped.
                            Case Is = "uservar1"
                                AddDebug(Part2, True)
                                If TestExists = 0 Or TestExists = 1 Then uservar(1) = Part2
                                ResetIF()

                            Case Is = "uservar2"
                                AddDebug(Part2, True)
                                If TestExists = 0 Or TestExists = 1 Then uservar(2) = Part2
                                ResetIF()

                            Case Is = "uservar3"
                                AddDebug(Part2, True)
                                If TestExists = 0 Or TestExists = 1 Then uservar(3) = Part2
                                ResetIF()

                            Case Is = "uservar4"
                                AddDebug(Part2, True)
                                If TestExists = 0 Or TestExists = 1 Then uservar(4) = Part2
                                ResetIF()

                            Case Is = "uservar5"
                                AddDebug(Part2, True)
                                ' Only uservar5 logs the passed IF text before assigning.
                                If TestExists = 1 Then AddDebug(TestText & " - OK", True)
                                If TestExists = 0 Or TestExists = 1 Then
                                    uservar(5) = Part2
                                    PreviousPart2 = Part2
                                End If
                                ResetIF()

                            ' runresult needs Part3 to do anything; with an empty Part3 the
                            ' program is never started. For example, Part3 " UserVar2 " is trimmed
                            ' and lower-cased to "uservar2", so the output goes into uservar(2)
                            ' and is logged as USERVAR2.
                            Case Is = "runresult"
                                If TestExists = 1 Then AddDebug(TestText & " - OK", True)
                                If TestExists = 0 Or TestExists = 1 Then
                                    If Len(Part3) > 0 Then
                                        Application.DoEvents()
                                        ' Part3 is required. If it names uservar1 to uservar5, in
                                        ' any case, the program output goes into that variable;
                                        ' any other text shows the output on screen.
                                        tmpString = RunFileResult(Part2, Part2e, False)
                                        Select Case LCase(Trim(Part3))
                                            Case Is = "uservar1"
                                                uservar(1) = tmpString
                                                AddDebug("USERVAR1 = " & tmpString, True)
                                            Case Is = "uservar2"
                                                uservar(2) = tmpString
                                                AddDebug("USERVAR2 = " & tmpString, True)
                                            Case Is = "uservar3"
                                                uservar(3) = tmpString
                                                AddDebug("USERVAR3 = " & tmpString, True)
                                            Case Is = "uservar4"
                                                uservar(4) = tmpString
                                                AddDebug("USERVAR4 = " & tmpString, True)
                                            Case Is = "uservar5"
                                                uservar(5) = tmpString
                                                AddDebug("USERVAR5 = " & tmpString, True)
                                            Case Else
                                                AddText(tmpString)
                                        End Select
                                    End If

                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            Case Is = "quser"
                                ' Only leading spaces are trimmed, and "idle" matches in any case.
                                If LTrim(LCase(Part2)) = "idle" Then
                                    ' The user name is passed as the argument so that quser
                                    ' reports only this session's line; FindString then picks it
                                    ' out.
                                    tmpString = RunFileResult(Environment.GetEnvironmentVariable("windir") & "\system32\quser.exe", Environment.UserName, False)
                                    If Len(tmpString) > 0 Then
                                        ' FindString narrows the output to the text matching the
                                        ' user name, and Trim then removes leading spaces. The
                                        ' offset 56 used below is therefore counted from the first
                                        ' non-space character of that text.
                                        tmpString = Trim(FindString(tmpString, Environment.UserName))
                                        If Len(tmpString) > 0 Then
                                            ' Takes nine characters starting at index 56 of the
                                            ' matching quser line. The line must be at least 65
                                            ' characters long for Substring to succeed.
                                            Useridle = Trim(tmpString.Substring(56, 9))
                                            ' A "." or empty idle field is stored as "0", so
                                            ' Useridle always holds a digit string after this.
                                            If Useridle = "." Or Useridle = "" Then Useridle = "0"
                                            AddDebug("Idle Value : " & Useridle, True)
                                        End If
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: Missing Correct Command Line Values - FAILED", True)
                                End If
                                ResetIF()

                            ' newprinter requires both Part2 and Part2e and ignores TestExists.
                            ' For example, a printer path wrapped in double quotes loses both
                            ' quotes before InstallPrinter sees it. InstallPrinter receives Part3
                            ' and two empty strings after the two paths.
                            Case Is = "newprinter"
                                If Len(Part2) > 0 And Len(Part2e) > 0 Then
                                    ' One double quote is stripped from each end of both
                                    ' arguments, done by hand here instead of through Prune.
                                    If Mid(Part2, 1, 1) = """" Then Part2 = Mid(Part2, 2, Len(Part2))
                                    If Mid(Part2, Len(Part2), 1) = """" Then Part2 = Mid(Part2, 1, Len(Part2) - 1)
                                    If Mid(Part2e, 1, 1) = """" Then Part2e = Mid(Part2e, 2, Len(Part2e))
                                    If Mid(Part2e, Len(Part2e), 1) = """" Then Part2e = Mid(Part2e, 1, Len(Part2e) - 1)
                                    tmpString = InstallPrinter(Part2, Part2e, Part3, "", "")
                                End If
                                ResetIF()

                            ' runelevated ignores TestExists. Both arguments lose single and
                            ' double quotes, and createUACScript receives them in reverse order,
                            ' Part2e first and Part2 second.
                            Case Is = "runelevated"
                                If Len(Part2) > 0 And Len(Part2e) > 0 Then
                                    Part2 = Prune(Part2, "'""")
                                    Part2e = Prune(Part2e, "'""")
                                    ' The elevation script is written before RunFile starts Part2,
                                    ' so it is in place at launch.
                                    createUACScript(Part2e, Part2)
                                    RunFile(Part2, "")
                                End If

                                ResetIF()

                            ' Part3 "show", in any letter case, prints a built message with the
                            ' file name and formatted size. Any other Part3 is shown as written,
                            ' and an empty Part3 is still passed to AddText. getfilesize ignores
                            ' TestExists.
                            Case Is = "getfilesize"
                                If Len(Part2) > 0 Then
                                    ' The current size moves into prevfilesize before
                                    ' re-measuring, so the last two measurements are both
                                    ' available.
                                    prevfilesize = filesize
                                    ' filesize keeps this value for the one-argument forms of
                                    ' iffilesize and iflessfilesize on later lines.
                                    filesize = CheckFileLength(Part2)
                                    CurrentFile = Part2
                                    Application.DoEvents()
                                    AddDebug("Found Size of File " & Part2 & " is " & FormatToHumanReadableFileSize(filesize), True)
                                    If LCase(Part3) = "show" Then
                                        AddText("Size of File " & GetFileName(Part2) & " is " & FormatToHumanReadableFileSize(filesize))
                                    Else
                                        AddText(Part3)
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: Missing Correct Command Line Values - FAILED", True)
                                End If
                                ResetIF()

                            Case Is = "getfoldersize"
                                If Len(Part2) > 0 Then
                                    CurrentFolder = Part2
                                    Application.DoEvents()
                                    ' EnableLongTimeFunction is raised around the measurement
                                    ' only, the same pattern the copy commands use.
                                    EnableLongTimeFunction = True
                                    ' Same shift as getfilesize: the previous folder size is kept
                                    ' before re-measuring.
                                    prevfoldersize = foldersize
                                    ' GetDirectorySize receives the FolderSizeExclude value from
                                    ' the last foldersizeexclude line, or whatever that field held
                                    ' if no such line has run.
                                    foldersize = GetDirectorySize(Part2, FolderSizeExclude, True)
                                    EnableLongTimeFunction = False
                                    AddDebug("Found Size of Folder " & Part2 & " is " & FormatToHumanReadableFileSize(foldersize), True)
                                    Application.DoEvents()
                                    If LCase(Part3) = "show" Then
                                        AddText("Size of Folder " & Part2 & " is " & FormatToHumanReadableFileSize(foldersize))
                                    Else
                                        AddText(Part3)
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: Missing Correct Command Line Values - FAILED", True)
                                End If
                                ResetIF()

                            Case Is = "iffilesize"
                                If Len(Part2) > 0 Then
                                    CurrentFile = Part2
                                    ' With a single argument, the earlier measured filesize is
                                    ' reused and Part2 becomes the threshold. For example,
                                    ' "getfilesize C:\x.log" followed by "iffilesize 1000"
                                    ' compares the size from the first line against 1000 without
                                    ' reading the file again.
                                    If Len(Part2e) > 0 Then
                                        ' With two arguments, Part2 is the file and Part2e the
                                        ' threshold. The file is measured again and filesize is
                                        ' overwritten with the new result. For example,
                                        ' "iffilesize C:\x.log 1000" passes when
                                        ' ifgreater(filesize, "1000") returns True.
                                        filesize = CheckFileLength(Part2)
                                    Else
                                        Part2e = Part2
                                        ' PreviousPart2 is the Part2 of the nearest non-blank line
                                        ' above. The file name in the log is therefore right only
                                        ' when getfilesize is the command directly before this
                                        ' one. Only the name comes from there; the size is
                                        ' whatever filesize last held.
                                        Part2 = PreviousPart2
                                    End If
                                    ' CheckFileLength returning -1 is treated as "no size known".
                                    ' TestExists is then left as it was, so the next command is
                                    ' gated by whatever state came before.
                                    If filesize <> -1 Then
                                        ' The failure text keeps the words "is Greater Than", so
                                        ' only the FAILED suffix tells the two outcomes apart.
                                        If ifgreater(filesize, Part2e) = True Then
                                            Outcome = GetFileName(Part2) & " Size " & FormatToHumanReadableFileSize(filesize) & "  is Greater Than " & Part2e & " - OK"
                                            TestExists = 1
                                            AddText(Part3)
                                        Else
                                            Outcome = GetFileName(Part2) & " Size " & FormatToHumanReadableFileSize(filesize) & "  is Greater Than " & Part2e & " - FAILED"
                                            TestExists = -1
                                        End If
                                    Else
                                        Outcome = "File Size not previously calulated."
                                    End If
                                    AddDebug(Outcome, True)
                                    Outcome = ""
                                    TestText = "Is File " & Part2e & " Size Greater Than " & FormatToHumanReadableFileSize(filesize)
                                Else
                                    AddDebug("--> NO ACTION: Missing Correct Command Line Values - FAILED", True)
                                End If
                                Application.DoEvents()

                            ' iflessfilesize mirrors iffilesize, using ifless in place of
                            ' ifgreater. It has the same one-argument form, which reuses the last
                            ' filesize and PreviousPart2.
                            Case Is = "iflessfilesize"
                                lastIfline = LineNumber
                                If Len(Part2) > 0 Then
                                    CurrentFile = Part2
                                    If Len(Part2e) > 0 Then
                                        filesize = CheckFileLength(Part2)
                                    Else
                                        Part2e = Part2
                                        Part2 = PreviousPart2
                                    End If
                                    If filesize <> -1 Then
                                        If ifless(filesize, Part2e) = True Then
                                            Outcome = GetFileName(Part2) & " Size " & FormatToHumanReadableFileSize(filesize) & " is Less Than " & Part2e & " - OK"
                                            TestExists = 1
                                            AddText(Part3)
                                        Else
                                            Outcome = GetFileName(Part2) & " Size " & FormatToHumanReadableFileSize(filesize) & " is Less Than " & Part2e & " - FAILED"
                                            TestExists = -1
                                        End If
                                    Else
                                        Outcome = "File Size not previously calulated."
                                    End If
                                    AddDebug(Outcome, True)
                                    Outcome = ""
                                    TestText = "Is File " & Part2e & " Size is Less than " & FormatToHumanReadableFileSize(filesize)
                                Else
                                    AddDebug("--> NO ACTION: Missing Correct Command Line Values - FAILED", True)
                                End If
                                Application.DoEvents()

                            ' Both operands come straight from the script line; no file or folder
                            ' is measured. If either is missing, NO ACTION is logged and
                            ' TestExists keeps its earlier value.
                            Case Is = "ifgreater"
                                lastIfline = LineNumber
                                If Len(Part2) > 0 And Len(Part2e) > 0 Then
                                    If ifgreater(Part2, Part2e) = True Then
                                        TestExists = 1
                                        Outcome = "Size " & Part2 & " is Greater Than " & Part2e & " - OK"
                                        AddText(Part3)
                                    Else
                                        Outcome = "Size " & Part2 & " is Greater Than " & Part2e & " - FAILED"
                                        TestExists = -1
                                    End If
                                    AddDebug(Outcome, True)
                                    Outcome = ""
                                    TestText = "Is " & Part2 & " > " & Part2e
                                Else
                                    AddDebug("--> NO ACTION: Missing Correct Command Line Values - FAILED", True)
                                End If
                                Application.DoEvents()

                            ' ifless follows ifgreater exactly, with the comparison done by the
                            ' ifless function. Missing arguments again leave TestExists as it was.
                            Case Is = "ifless"
                                lastIfline = LineNumber
                                If Len(Part2) > 0 And Len(Part2e) > 0 Then
                                    If ifless(Part2, Part2e) = True Then
                                        TestExists = 1
                                        Outcome = "Size " & Part2 & " is Less Than " & Part2e & " - OK"
                                        AddText(Part3)
                                    Else
                                        Outcome = "Size " & Part2 & " is Less than " & Part2e & " - FAILED"
                                        TestExists = -1
                                    End If
                                    AddDebug(Outcome, True)
                                    Outcome = ""
                                    TestText = "Is " & Part2 & " < " & Part2e
                                Else
                                    AddDebug("--> NO ACTION: Missing Correct Command Line Values - FAILED", True)
                                End If
                                Application.DoEvents()

                            ' TestText is emptied first and rebuilt only when Part2 is present, so
                            ' a missing folder path leaves it empty. With two arguments, Part2 is
                            ' the folder and Part2e the threshold, and the folder is measured
                            ' again with the FolderSizeExclude filter.
                            Case Is = "iffoldersize"
                                lastIfline = LineNumber
                                TestText = ""
                                If Len(Part2) > 0 Then
                                    CurrentFolder = Part2
                                    ' Same one-argument rule as iffilesize: the foldersize from an
                                    ' earlier getfoldersize is compared, and Part2 is taken as the
                                    ' threshold.
                                    If Len(Part2e) > 0 Then
                                        foldersize = GetDirectorySize(Part2, FolderSizeExclude, True)
                                    Else
                                        Part2e = Part2
                                        Part2 = PreviousPart2
                                    End If
                                    If foldersize <> -1 Then
                                        If ifgreater(foldersize, Part2e) = True Then
                                            TestExists = 1
                                            Outcome = "Folder Size " & FormatToHumanReadableFileSize(foldersize) & " is Greater Than  " & Part2e & " - OK"
                                            AddText(Part3)
                                        Else
                                            TestExists = -1
                                            Outcome = "Folder Size " & FormatToHumanReadableFileSize(foldersize) & " is Greater Than " & Part2e & " - FAILED"
                                        End If
                                    Else
                                        Outcome = "Folder Size Not Previously Calulated."
                                    End If
                                    AddDebug(Outcome, True)
                                    Outcome = ""
                                    TestText = "Is Folder " & Part2e & " size is Greater than " & FormatToHumanReadableFileSize(foldersize)
                                Else
                                    AddDebug("--> ERROR: No Folder Path, Size Value", True)
                                End If
                                Application.DoEvents()

                            Case Is = "ifrecyclesize"
                                lastIfline = LineNumber
                                TestText = ""
                                If Len(Part2) > 0 Then
                                    ' The Recycle Bin is measured again on every ifrecyclesize
                                    ' line. Unlike the file and folder tests, there is no
                                    ' one-argument form that reuses an earlier result; Part2 is
                                    ' always the threshold.
                                    recyclesize = GetRecycleBinSize()
                                    ' A size of -1 skips the comparison. TestExists keeps its
                                    ' previous value and an empty Outcome is logged.
                                    If recyclesize <> -1 Then
                                        If ifgreater(recyclesize, Part2) = True Then
                                            TestExists = 1
                                            Outcome = "Is Recyclebin Size " & FormatToHumanReadableFileSize(recyclesize) & " Greater Than " & Part2 & " - OK"
                                            AddText(Part3)
                                        Else
                                            Outcome = "Is Recyclebin Size " & FormatToHumanReadableFileSize(recyclesize) & " Greater Than " & Part2 & " - FAILED"
                                            TestExists = -1
                                        End If
                                    End If
                                    TestText = "Is Recyclebin Size > " & Part2
                                    AddDebug(Outcome, True)
                                    Outcome = ""
                                Else
                                    AddDebug("--> ERROR: No Size Value", True)
                                End If
                                Application.DoEvents()

                            ' Part3 is shown after the attempt whether or not it succeeded.
                            ' TestText is set afterwards, so it describes this line rather than
                            ' the IF that gated it.
                            Case Is = "newfile"
                                If TestExists = 0 Or TestExists = 1 Then
                                    If Len(Part2) > 0 Then
                                        CurrentFile = Part2
                                        Outcome = "New File " & Part2 & " - OK"
                                        Try
                                            ' Opening without append creates the file, or
                                            ' truncates it to empty. Part3 is shown even when this
                                            ' fails.
                                            file = My.Computer.FileSystem.OpenTextFileWriter(Part2, False)
                                            file.Close()
                                        Catch tx As Exception
                                            Outcome = "New File " & Part2 & " - FAILED #" & tx.Message
                                        End Try
                                        AddText(Part3)
                                        AddDebug(Outcome, True)
                                        Outcome = ""
                                    Else
                                        AddDebug("--> ERROR: No File Name", True)
                                    End If
                                    TestText = "Create Text File " & Part2
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' appendfile shows nothing on screen; only the log line reports the
                            ' result. The file is opened and closed for each line, so several
                            ' appendfile lines in a row each reopen it.
                            Case Is = "appendfile"
                                If TestExists = 0 Or TestExists = 1 Then
                                    If Len(Part2) > 0 And Len(Part2e) > 0 Then
                                        Outcome = "Append File '" & Part2e & "' to " & Part2 & " - OK"
                                        CurrentFile = Part2
                                        Try
                                            ' Part2e is appended as one line, with a line
                                            ' terminator, to the end of the file.
                                            file = My.Computer.FileSystem.OpenTextFileWriter(Part2, True)
                                            file.WriteLine(Part2e)
                                            file.Close()
                                        Catch tx As Exception
                                            Outcome = "Append File '" & Part2e & "' to " & Part2 & " - FAILED #" & tx.Message
                                        End Try
                                        AddDebug(Outcome, True)
                                        Outcome = ""
                                    Else
                                        AddDebug("--> ERROR: No File Name, Text", True)
                                    End If
                                    TestText = "Append to Text File " & Part2
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' As the log line states, Part2e is the anchor text and Part3 the text
                            ' added after it. AddToFile's Boolean result chooses between the OK
                            ' and FAILED lines, and nothing is shown on screen.
                            Case Is = "addtofileafter"
                                If TestExists = 0 Or TestExists = 1 Then
                                    If Len(Part2) > 0 And Len(Part2e) > 0 And Len(Part3) > 0 Then
                                        CurrentFile = Part2
                                        If AddToFile(Part2, Part2e, Part3, "After") = True Then
                                            Outcome = "Text '" & Part3 & "' to File " & Part2 & " AFTER '" & Part2e & "' - OK"
                                        Else
                                            Outcome = "Text '" & Part3 & "' to File " & Part2 & " AFTER " & Part2e & " - FAILED"
                                        End If
                                        AddDebug(Outcome, True)
                                        Outcome = ""
                                    Else
                                        AddDebug("--> ERROR: No File Name, Text After, Text", True)
                                    End If
                                    TestText = "Add Text to File " & Part2 & " AFTER " & Part2e
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' This is the same as addtofileafter, but "Before" is passed to
                            ' AddToFile, so Part3 goes ahead of the anchor text in Part2e.
                            Case Is = "addtofilebefore"
                                If TestExists = 0 Or TestExists = 1 Then
                                    If Len(Part2) > 0 And Len(Part2e) > 0 And Len(Part3) > 0 Then
                                        CurrentFile = Part2
                                        If AddToFile(Part2, Part2e, Part3, "Before") = True Then
                                            Outcome = "Text '" & Part3 & "' to File " & Part2 & " BEFORE '" & Part2e & "' - OK"
                                        Else
                                            Outcome = "Text '" & Part3 & "' to File " & Part2 & " BEFORE '" & Part2e & "' - FAILED"
                                        End If
                                        AddDebug(Outcome, True)
                                        Outcome = ""
                                    Else
                                        AddDebug("--> ERROR: No File Name, Text Before, Text", True)
                                    End If
                                    TestText = "Add Text to File " & Part2 & " BEFORE " & Part2e
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' removescheduledtask ignores TestExists. Part3 is shown only when
                            ' RemoveScheduledTask reports success.
                            Case Is = "removescheduledtask"
                                If Len(Part2) > 0 Then
                                    If RemoveScheduledTask(Part2) = True Then
                                        AddText(Part3)
                                        Outcome = "Removed Scheduled Task " & Part2 & " - OK"
                                    Else
                                        Outcome = "Removed Scheduled Task " & Part2 & " - FAILED"
                                    End If
                                    AddDebug(Outcome, True)
                                    Outcome = ""
                                End If
                                ResetIF()

                            ' CurrentFile is set before quotes are pruned, so it keeps any quotes
                            ' written in the script. Part2e is pruned as well and passed to
                            ' DisplayFile alongside the path.
                            Case Is = "displayfile"
                                If TestExists = 0 Or TestExists = 1 Then
                                    If Len(Part2) > 0 Then
                                        CurrentFile = Part2
                                        Part2 = Prune(Part2, "'""")
                                        Part2e = Prune(Part2e, "'""")
                                        AddDebug(Part2, True)
                                        DisplayFile(Part2, Part2e)
                                    Else
                                        AddDebug("--> ERROR: No FileName", True)
                                    End If
                                Else
                                    AddDebug("--> NO ACTION: " & TestText & " - FAILED", True)
                                End If
                                ResetIF()

                            ' pingserver is called with False as its second argument. The server
                            ' name is stored in CurrentFile, the same field the file tests use. An
                            ' empty Part2 logs an error and leaves TestExists unchanged.
                            Case Is = "ifserver"
                                lastIfline = LineNumber
                                If Len(Part2) > 0 Then
                                    Part2 = Prune(Part2, "'""")
                                    CurrentFile = Part2
                                    If pingserver(Part2, False) = True Then
                                        TestExists = 1
                                        AddDebug("Ping Server " & Part2 & " - OK", True)
                                        AddText(Part3)
                                    Else
                                        AddDebug("Ping Server " & Part2 & " - FAILED", True)
                                        TestExists = -1
                                    End If
                                Else
                                    AddDebug("--> ERROR: No Server Name", True)
                                End If

                            ' ifnotserver is the negation of ifserver: an unreachable server
                            ' passes and Part3 is shown.
                            Case Is = "ifnotserver"
                                lastIfline = LineNumber
                                If Len(Part2) > 0 Then
                                    Part2 = Prune(Part2, "'""")
                                    CurrentFile = Part2
                                    If pingserver(Part2, False) = False Then
                                        TestExists = 1
                                        AddDebug("NOT Ping Server " & Part2 & " - OK", True)
                                        AddText(Part3)
                                    Else
                                        AddDebug("NOT Ping Server " & Part2 & " - FAILED", True)
                                        TestExists = -1
                                    End If
                                Else
                                    AddDebug("--> ERROR: No Server Name", True)
                                End If

                            ' getmd5 ignores TestExists and only logs the hash; nothing is shown
                            ' on screen.
                            Case Is = "getmd5"
                                If Len(Part2) > 0 Then
                                    Part2 = Prune(Part2, "'""")
                                    AddDebug("MD5 Hash: " & CreateMD5Sum(Part2), True)
                                Else
                                    AddDebug("--> ERROR: No File Name", True)
                                End If
                                ResetIF()

                            ' For example, if CreateMD5Sum returns "abc12", then Part2e "#ABC12"
                            ' and "#abc12" both pass, because both sides are upper-cased with the
                            ' # included.
                            Case Is = "ifmd5"
                                lastIfline = LineNumber
                                TestText = "IF MD5Hash " & Part2 & " " & Part2e
                                If Len(Part2) > 0 And Len(Part2e) > 0 Then
                                    Part2 = Prune(Part2, "'""")
                                    Part2e = Prune(Part2e, "'""")
                                    CurrentFile = Part2
                                    If Strings.Left(Part2e, 1) = "#" Then
                                        tmpString = CreateMD5Sum(Part2)
                                        ' A leading "#" marks Part2e as a literal hash, compared
                                        ' case-insensitively against "#" plus the computed hash.
                                        ' The Len check stops a failed hash, which gives an empty
                                        ' string, from matching a bare "#".
                                        If Len(tmpString) > 0 And UCase("#" & tmpString) = UCase(Part2e) Then
                                            TestExists = 1
                                            AddDebug("#" & LastMD5Hash & " " & UCase(Part2e) & " - OK", True)
                                            AddText(Part3)
                                        Else
                                            AddDebug(Part2 & " (#" & LastMD5Hash & ") " & UCase(Part2e) & " - FAILED", True)
                                            TestExists = -1
                                        End If
                                    Else
                                        ' Without a "#" prefix, Part2e is handed to CheckMD5 as
                                        ' written.
                                        If CheckMD5(Part2, Part2e) = True Then
                                            AddDebug(Part2 & " " & Part2e & " #" & LastMD5Hash & " - OK", True)
                                            TestExists = 1
                                            AddText(Part3)
                                        Else
                                            AddDebug(Part2 & " " & Part2e & " - FAILED", True)
                                            TestExists = -1
                                        End If
                                    End If
                                Else
                                    AddDebug("--> ERROR: No Server Name, Hash Value", True)
                                End If

                            ' ifnotmd5 inverts ifmd5 in both the literal-hash form and the
                            ' CheckMD5 form.
                            Case Is = "ifnotmd5"
                                lastIfline = LineNumber
                                TestText = "IF NOT MD5Hash " & Part2 & " " & Part2e
                                If Len(Part2) > 0 And Len(Part2e) > 0 Then
                                    Part2 = Prune(Part2, "'""")
                                    Part2e = Prune(Part2e, "'""")
                                    CurrentFile = Part2
                                    If Strings.Left(Part2e, 1) = "#" Then
                                        tmpString = CreateMD5Sum(Part2)
                                        ' The Len check means a file that cannot be hashed counts
                                        ' as FAILED here, not as "hash differs".
                                        If Len(tmpString) > 0 And UCase("#" & tmpString) <> UCase(Part2e) Then
                                            TestExists = 1
                                            AddDebug("#" & LastMD5Hash & " " & UCase(Part2e) & " - OK", True)
                                            AddText(Part3)
                                        Else
                                            AddDebug(Part2 & " (#" & LastMD5Hash & ") " & UCase(Part2e) & " - FAILED", True)
                                            TestExists = -1
                                        End If
                                    Else
                                        If CheckMD5(Part2, Part2e) = False Then
                                            AddDebug(Part2 & " " & Part2e & " #" & LastMD5Hash & " - OK", True)
                                            TestExists = 1
                                            AddText(Part3)
                                        Else
                                            AddDebug(Part2 & " " & Part2e & " - FAILED", True)
                                            TestExists = -1
                                        End If
                                    End If
                                Else
                                    AddDebug("--> ERROR: No Server Name, Hash Value", True)
                                End If

                            ' These settings ignore TestExists, so an IF cannot make them
                            ' conditional. The database command's subcommands further down set the
                            ' same fields.
                            Case Is = "databasetype"
                                ' The type is stored upper-cased; server, name, table and user
                                ' name are stored exactly as written.
                                DatabaseType = UCase(Part2)
                                AddDebug("Database Connection Type: " & Part2, True)
                                ResetIF()

                            Case Is = "databaseserver"
                                DatabaseServer = Part2
                                AddDebug("SERVER: " & Part2, True)
                                ResetIF()

                            Case Is = "databasename"
                                DatabaseName = Part2
                                AddDebug("NAME: " & Part2, True)
                                ResetIF()

                            Case Is = "databasetable"
                                DatabaseTable = Part2
                                AddDebug("TABLE: " & Part2, True)
                                ResetIF()

                            Case Is = "databaseusername"
                                DatabaseUsername = Part2
                                AddDebug("USERNAME: " & Part2, True)
                                ResetIF()

                            Case Is = "databasepassword"
                                AddDebug("PASSWORD: ******** (Encrypted)", True)
                                ' The stored password is the decrypted form. The log line never
                                ' shows it.
                                DatabasePassword = DecryptPassword(Part2)
                                ResetIF()

                            ' Here the field name is Part2 and the value Part3. The "database row"
                            ' and "database field" subcommands take the name from Part2e instead.
                            Case Is = "databaseaddvalue"
                                DatabaseAddValue(Part2, Part3)
                                ResetIF()

                            Case Is = "databaseaddrow"
                                DatabaseAddRow()
                                ResetIF()

                            Case Is = "databaseresetrow"
                                DatabaseResetRow()
                                ResetIF()

                            ' The database command picks a subcommand from the lower-cased Part2
                            ' and takes the value from Part2e. Unlike the stand-alone
                            ' databasetype-style commands, these refuse an empty value and log NO
                            ' ACTION. A Part2 that matches no subcommand falls through with no log
                            ' line and no ResetIF.
                            Case Is = "database"
                                Select Case LCase(Part2)
                                    Case Is = "type"
                                        If Len(Part2e) > 0 Then
                                            DatabaseType = UCase(Part2e)
                                            AddDebug("TYPE      :" & Part2e, True)
                                        Else
                                            AddDebug("--> NO ACTION: Missing Command Line Values - FAILED (Type BLANK)", True)
                                        End If
                                        ResetIF()

                                    Case Is = "server"
                                        If Len(Part2e) > 0 Then
                                            DatabaseServer = Part2e
                                            AddDebug("SERVER    :" & Part2e, True)
                                        Else
                                            AddDebug("--> NO ACTION: Missing Command Line Values - FAILED (Server BLANK)", True)
                                        End If
                                        ResetIF()

                                    Case Is = "name"
                                        If Len(Part2e) > 0 Then
                                            DatabaseName = Part2e
                                            AddDebug("NAME      :" & Part2e, True)
                                        Else
                                            AddDebug("--> NO ACTION: Missing Command Line Values - FAILED (Name BLANK)", True)
                                        End If
                                        ResetIF()

                                    Case Is = "table"
                                        If Len(Part2e) > 0 Then
                                            DatabaseTable = Part2e
                                            AddDebug("TABLE     :" & Part2e, True)
                                        Else
                                            AddDebug("--> NO ACTION: Missing Command Line Values - FAILED (Table BLANK)", True)
                                        End If
                                        ResetIF()

                                    Case Is = "username"
                                        If Len(Part2e) > 0 Then
                                            DatabaseUsername = Part2e
                                            AddDebug("USERNAME  :" & Part2e, True)
                                        Else
                                            AddDebug("--> NO ACTION: Missing Command Line Values - FAILED (Username BLANK)", True)
                                        End If
                                        ResetIF()

                                    Case Is = "password"
                                        If Len(Part2e) > 0 Then
                                            DatabasePassword = DecryptPassword(Part2e)
                                            AddDebug("PASSWORD  :******** (Encrypted)", True)
                                        Else
                                            AddDebug("--> NO ACTION: Missing Command Line Values - FAILED (Password BLANK)", True)
                                        End If
                                        ResetIF()

                                    ' addrow also shows Part3 after the row is added, which the
                                    ' stand-alone databaseaddrow does not.
                                    Case Is = "addrow"
                                        DatabaseAddRow()
                                        AddText(Part3)
                                        ResetIF()

                                    Case Is = "resetrow"
                                        DatabaseResetRow()
                                        ResetIF()

                                    ' row and field take identical paths, both passing Part2e and
                                    ' Part3 to DatabaseAddValue.
                                    Case Is = "row"
                                        If Len(Part2e) > 0 And Len(Part3) > 0 Then
                                            ' """""" is two double-quote characters. It lets a
                                            ' script pass "" as an explicit empty value despite
                                            ' the length check.
                                            If Part3 = """""" Then Part3 = ""
                                            DatabaseAddValue(Part2e, Part3)
                                        Else
                                            AddDebug("--> NO ACTION: Missing Correct Command Line Values - FAILED (ROW: " & Part2e & ", VALUE: " & Part3 & ")", True)
                                        End If
                                        ResetIF()

                                    Case Is = "field"
                                        If Len(Part2e) > 0 And Len(Part3) > 0 Then
                                            If Part3 = """""" Then Part3 = ""
                                            DatabaseAddValue(Part2e, Part3)
                                        Else
                                            AddDebug("--> NO ACTION: Missing Correct Command Line Values - FAILED (FIELD: " & Part2e & ", VALUE: " & Part3 & ")", True)
                                        End If
                                        ResetIF()

                                    ' DatabaseSelectResult keeps this result for later ifselect
                                    ' and ifnotselect lines. select does not call ResetIF, so an
                                    ' IF pending before it still governs the next command.
                                    Case Is = "select"
                                        If Len(Part2e) > 0 Then
                                            DatabaseSelectResult = DatabaseSelect(Part2e)
                                            AddDebug(Part2e, True)
                                        Else
                                            AddDebug("--> NO ACTION: Missing Correct Command Line Values - FAILED (SQL Select BLANK)", True)
                                        End If

                                    ' For example, after a select that returned "yes", "database
                                    ' ifselect yes" passes and "database ifselect no" fails. With
                                    ' no value, any non-empty result passes. Nothing is shown on
                                    ' screen.
                                    Case Is = "ifselect"
                                        lastIfline = LineNumber
                                        AddDebug(Part2e, True)
                                        TestExists = -1
                                        If Len(Part2e) > 0 Then
                                            If DatabaseSelectResult = Part2e Then TestExists = 1
                                        Else
                                            If Len(DatabaseSelectResult) > 0 Then TestExists = 1
                                        End If

                                    ' ifnotselect is the exact negation. With a value it passes
                                    ' when the stored result differs, and with no value it passes
                                    ' when the result is empty.
                                    Case Is = "ifnotselect"
                                        lastIfline = LineNumber
                                        AddDebug(Part2e, True)
                                        TestExists = -1
                                        If Len(Part2e) > 0 Then
                                            If DatabaseSelectResult <> Part2e Then TestExists = 1
                                        Else
                                            If Len(DatabaseSelectResult) = 0 Then TestExists = 1
                                        End If

                                End Select

                            ' end obeys TestExists, so "ifserver X" followed by "end" stops the
                            ' script only when X answers. EndScript does not break the loop; it
                            ' turns the remaining lines into empty commands.
                            Case Is = "end"
                                AddDebug(Part1, True)
                                If TestExists = 0 Or TestExists = 1 Then
                                    AddDebug("Force Script to Finish - OK", True)
                                    EndScript = True
                                End If
                                ResetIF()

                            ' endif clears TestExists directly, so it ends an IF block whatever
                            ' ResetIF does.
                            Case Is = "endif", "}"
                                ' The log line shows the file line of the most recent IF, counted
                                ' as described at the top of the loop.
                                AddDebug("(" & lastIfline & ")", True)
                                IFEnabled = False
                                TestExists = 0
                                ResetIF()

                            ' if and ifnot pass the whole Part2 to EvaluateIf and set TestExists
                            ' from its Boolean result. Unlike the other tests that show Part3 on
                            ' success, they also write Part3 to the log.
                            Case Is = "if"
                                lastIfline = LineNumber
                                If EvaluateIf(Part2) = True Then
                                    AddDebug(Part2 & " - TRUE", True)
                                    TestExists = 1
                                Else
                                    AddDebug(Part2 & " - FALSE", True)
                                    TestExists = -1
                                End If
                                ' Part3 is shown and logged only when the condition holds.
                                If Len(Part3) > 0 And TestExists = 1 Then
                                    AddText(Part3)
                                    AddDebug(Part3, True)
                                End If

                            ' ifnot shows and logs Part3 when EvaluateIf returns False, the
                            ' reverse of if.
                            Case Is = "ifnot"
                                lastIfline = LineNumber
                                If EvaluateIf(Part2) = False Then
                                    AddDebug(Part2 & " - TRUE", True)
                                    TestExists = 1
                                Else
                                    AddDebug(Part2 & " - FALSE", True)
                                    TestExists = -1
                                End If
                                If Len(Part3) > 0 And TestExists = 1 Then
                                    AddText(Part3)
                                    AddDebug(Part3, True)
                                End If

                            Case Else
                                ' An empty command, such as a line after EndScript, logs nothing.
                                ' It still resets any pending IF.
                                If Trim(Part1) <> "" Then AddDebug("-->" & Part1 & " Command Unknown", True)
                                ResetIF()

                        End Select

                        ' This runs after every non-blank line and overwrites anything a case put
                        ' into PreviousPart2, such as heading, greeting or uservar5. It stores
                        ' Part2 as the case left it, after any pruning or path expansion. The
                        ' one-argument forms of iffilesize and iffoldersize use it as the name to
                        ' report.
                        PreviousPart2 = Part2

                    Else
                        ' Each blank line passes an empty message to AddDebug and leaves
                        ' TestExists and PreviousPart2 untouched.
                        AddDebug("", True)

                    End If

                Next

                ' COMPLETED is set only after the last line. An error escaping the loop leaves
                ' CurrentCommand on the failing command.
                CurrentCommand = "COMPLETED"
                ' PreviousCommand is cleared once the last line has been handled.
                PreviousCommand = ""

                ' The closing line is written only when the command file existed. If inifile is
                ' missing, this method logs nothing after the variables step.
                AddDebug("Script Engine Completed. " & Date.Now.ToString("yyyy/MM/dd"), True)

            End If

        Else
            ' DebugFile is forced on so the skip is recorded even though no "debug true" line has
            ' been read.
            DebugFile = True
            ' CurrentCommand goes straight to COMPLETED, so for an administrator it never takes
            ' READVARIABLES or any command name.
            CurrentCommand = "COMPLETED"
            PreviousCommand = ""

            AddDebug("User is Domain Administrator. " + ProgramName + " has not executed.", False)

        End If

        ' End stops the process at once, so logs and files must be flushed before this point.
        Me.Hide()
        End

    End Sub

End Class
