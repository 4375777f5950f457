' Runs external programs and scripts for the login script and looks up Windows and directory group
' membership. RunFileResult, RunFile and RunApp share one dispatch step: a .vbs or .wsf path is
' handed to cscript, a .bat or .cmd path to cmd /C, and a .ps1, .psm1 or .psd1 path to powershell
' -File, with the caller's arguments appended after the quoted script path. RunFileResult returns
' the filtered output, RunFile only logs it, RunApp starts the program without waiting, and
' RunFileAs starts it under another account through PowerShell. GetGroups, GetLDAPDN and
' GetOUGroups return empty results when noDomain is set, and Check2ndlevelGroups matches names
' from GetOUGroups against the lowercased "domain\group" list from GetGroups.
Imports System.Security.Principal

Partial Public Class Loginscript
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the program hidden, reads its standard output and returns the non-blank output lines,
    ''' trimmed and joined by line breaks. Lines holding the script host banner text are left out of
    ''' the result. With suppress True, the debug log gets only the missing-script error. The result
    ''' is an empty string when the file is missing or writes nothing.
    ''' </summary>
    Public Function RunFileResult(ByVal FileName As String, ByVal Arguments As String, ByVal suppress As Boolean) As Object

        ' The result starts empty because the join below tests its length to decide whether a line
        ' break goes before the next line.
        RunFileResult = ""

        Dim i As Integer = 0
        ' Arguments is overwritten with the interpreter's command line, so the caller's own
        ' arguments are kept here and appended after the script path.
        Dim nofilearguments As String = Arguments
        Dim scriptfile As String = ""

        Dim bValid As Boolean = True

        ' The extension tests need at least five characters, and the .psm1 and .psd1 tests take
        ' the last five. Shorter names skip the dispatch and are run as given.
        If FileName.Length > 4 Then

            ' A name that already contains cscript.exe is not wrapped again. VB's Or and And
            ' evaluate both sides, so every Substring here runs, which is safe only because of the
            ' length test above.
            If (FileName.Substring(FileName.Length - 4) = ".vbs" Or FileName.Substring(FileName.Length - 4) = ".wsf") And InStr(LCase(FileName), "cscript.exe") = 0 Then
                Arguments = FileName

                ' The full path under windir is preferred. The bare name is used only when the
                ' file is not there.
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\cscript.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\cscript.exe"
                Else
                    FileName = "cscript.exe"
                End If

                scriptfile = Arguments
                If InStr(LCase(Arguments), "//NoLogo") = 0 Then
                    ' Example: FileName C:\s\a.vbs with Arguments "x y" becomes
                    ' windir\system32\cscript.exe with Arguments //NoLogo "C:\s\a.vbs" x y.
                    Arguments = "//NoLogo """ & Arguments & """" & " " & nofilearguments
                End If
            ElseIf (FileName.Substring(FileName.Length - 4) = ".bat" Or FileName.Substring(FileName.Length - 4) = ".cmd") And InStr(LCase(FileName), "cmd.exe") = 0 Then
                Arguments = FileName
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe"
                Else
                    FileName = "cmd.exe"
                End If
                ' Prune is applied with a double quote before the path is wrapped in quotes of its
                ' own, and scriptfile takes the pruned path for the existence check.
                Arguments = Prune(Arguments, """")
                scriptfile = Arguments
                ' Example: C:\s\b.bat with Arguments "1" gives cmd.exe with /C "C:\s\b.bat" 1.
                Arguments = "/C " & """" & Arguments & """" & " " & nofilearguments

            ElseIf (FileName.Substring(FileName.Length - 4) = ".ps1" Or FileName.Substring(FileName.Length - 5) = ".psm1" Or FileName.Substring(FileName.Length - 5) = ".psd1") And InStr(LCase(FileName), "powershell.exe") = 0 Then
                Arguments = FileName
                ' The lookup order is system32, then SysWOW64, then the bare name powershell.exe.
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe"
                Else
                    If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe") Then
                        FileName = Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe"
                    Else
                        FileName = "powershell.exe"
                    End If
                End If
                Arguments = Prune(Arguments, """")
                scriptfile = Arguments
                ' Example: C:\s\c.ps1 with Arguments "-Mode A" gives -NoLogo -File "C:\s\c.ps1"
                ' -Mode A, so the trailing words go to the script.
                Arguments = "-NoLogo -File " & """" & Arguments & """" & " " & nofilearguments

            End If

        End If

        ' Whitespace-only arguments become Nothing, so no arguments are passed and the "Arg ->"
        ' log line is skipped, because Len(Nothing) is 0.
        If Len(Trim(Arguments)) = 0 Then
            Arguments = Nothing
        End If

        Dim output As String
        Dim err As String

        output = ""
        err = ""

        If Len(scriptfile) > 0 Then
            If Not My.Computer.FileSystem.FileExists(scriptfile) Then
                bValid = False
            End If
        End If

        If My.Computer.FileSystem.FileExists(FileName) Then
            If Not suppress Then
                If Len(FileName) > 0 Then
                    AddDebug("Run ->" & FileName, True)
                End If

                If Len(Arguments) > 0 Then
                    AddDebug("Arg ->" & Arguments, True)
                End If
            End If

            If bValid Then
                Dim psi As New ProcessStartInfo
                psi.FileName = FileName
                psi.Arguments = Arguments
                ' Only standard output is redirected. err can therefore hold only the message of a
                ' failed read, never the program's error stream.
                psi.RedirectStandardOutput = True

                psi.WindowStyle = ProcessWindowStyle.Hidden
                ' UseShellExecute must be False for the output redirection to work.
                psi.UseShellExecute = False
                psi.CreateNoWindow = True
                Dim RunProcess As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)

                ' ReadToEnd blocks until the program closes its output, so this loop normally runs
                ' once.
                Do Until RunProcess.StandardOutput.EndOfStream
                    Try
                        output = RunProcess.StandardOutput.ReadToEnd
                    Catch ex As System.Exception
                        err = ex.Message
                    End Try

                Loop

                ' The output has already been read to its end, so this only bounds the wait for
                ' exit, at 20 seconds.
                RunProcess.WaitForExit(20000)
                Application.DoEvents()
                RunProcess.Dispose()

                i = 0
                If Len(output) > 0 Then
                    ' The output is split on CR LF. Text that uses bare LF line ends stays as one
                    ' line.
                    Dim iArray() As String = Split(output, Environment.NewLine, -1, vbBinaryCompare)
                    For Each line In iArray
                        i = i + 1
                        ' The first line is logged with "Out ->" even when it is blank. Later
                        ' lines get an indented prefix, and blank ones are skipped.
                        If i = 1 Then
                            If Not suppress Then
                                AddDebug("Out ->" & StripNonASCii(line), True)
                            End If
                        Else
                            If Trim(line) <> "" And Not suppress Then
                                AddDebug("    ->" & StripNonASCii(line), True)
                            End If
                        End If

                        If Len(Trim(line)) > 0 Then
                            ' Banner lines are still logged above but are left out of the returned
                            ' text.
                            If InStr(line, "Windows Script Host Version") = 0 And InStr(line, "Microsoft Corporation") = 0 Then
                                ' The line break goes only between kept lines. For example, "a",
                                ' "" and "b" give "a", a line break, then "b".
                                If Len(RunFileResult) > 0 Then
                                    RunFileResult += vbNewLine
                                End If

                                RunFileResult += Trim(line)
                            End If
                        End If
                    Next
                End If

                i = 0
                If Len(err) > 0 Then
                    Dim iArray() As String = Split(err, Environment.NewLine, -1, vbBinaryCompare)
                    For Each line In iArray
                        i = i + 1
                        If i = 1 Then
                            If Not suppress Then
                                AddDebug("Err ->" & Trim(line), True)
                            End If
                        Else
                            If Trim(line) <> "" And Not suppress Then
                                AddDebug("    ->" & Trim(line), True)
                            End If
                        End If
                    Next
                End If
            Else
                ' This error is logged even when suppress is True.
                AddDebug("--> ERROR: Cant Find File '" & scriptfile & "'", True)
            End If

        Else
            If Not suppress Then
                AddDebug("Run -> File '" & FileName & "' Does not Exist!", True)
            End If

        End If

    End Function

    ''' <summary>
    ''' Runs FiletoRun as UserName through PowerShell Start-Process. It logs the command, then
    ''' logs the program's output read back from a temp file.
    ''' </summary>
    Public Sub RunFileAs(ByVal UserName As String, ByVal FiletoRun As String, ByVal EncryptedPass As String, ByVal Arguments As String)

        Dim UnPass As String = DecryptPassword(EncryptedPass)
        Dim psExe As String = ""
        Dim scriptexists As Boolean = False
        Dim nofilearguments As String = Arguments

        ' scriptfile is used only for the existence check. FiletoRun, as given, is what follows
        ' -FilePath in the command.
        Dim scriptfile As String = Prune(FiletoRun, """")
        ' Every call uses this one fixed file name in %temp%, and it is deleted after its text is
        ' read.
        Dim tempfile As String = Environment.GetEnvironmentVariable("temp") & "\loginscript.tmp"
        Dim tempfiletext As String = ""

        If My.Computer.FileSystem.FileExists(scriptfile) Then scriptexists = True

        If Len(nofilearguments) > 0 Then
            nofilearguments = " " & LTrim(nofilearguments) & " "
        End If

        If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe") Then
            psExe = Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe"
        Else
            If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe") Then
                psExe = Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe"
            Else
                psExe = "powershell.exe"
            End If
        End If

        ' Single quotes are doubled for PowerShell single-quoted strings, and double quotes get a
        ' backslash so they survive inside the outer double-quoted -command value. Example:
        ' O'Brien becomes O''Brien.
        Dim SafeUser As String = Replace(Replace(UserName, "'", "''"), """", "\""")
        ' The same escaping is used because the arguments go inside '...' after -ArgumentList.
        Dim SafeArguments As String = Replace(Replace(Trim(nofilearguments), "'", "''"), """", "\""")

        ' The started program's output reaches tempfile through Start-Process, because it runs as
        ' another account and does not write to this powershell.exe's redirected stream.
        ' Start-Process is called without -Wait, so the outer shell may finish before the program
        ' does. The password is not on the command line, where other processes can read it: the
        ' shell reads it from its standard input.
        Arguments = "-NoLogo -command " & """" & " " & "&{&'Start-Process'" &
                    " " & "-Credential" &
                    " " & "(New-Object System.Management.Automation.PSCredential (" & "'" & SafeUser & "'" &
                    " " & "," &
                    " " & "(ConvertTo-SecureString " & "([Console]::In.ReadLine())" &
                    " " & "-AsPlainText -Force)))" &
                    " " & "-FilePath" &
                    " " & FiletoRun &
                    If(Len(SafeArguments) > 0, " " & "-ArgumentList" & " " & "'" & SafeArguments & "'", "") &
                    " " & "-WindowStyle Hidden" &
                    " " & "-RedirectStandardOutput" &
                    " " & "'" & tempfile & "'" & "}" & """"

        If Len(psExe) > 0 Then
            AddDebug("RunAS ->" & psExe, True)
        End If
        ' The logged command holds no password, because the password travels through standard
        ' input.
        If Len(Arguments) > 0 Then
            AddDebug("Arg ->" & Arguments, True)
        End If


        ' scriptexists is reused below to mean that the temp file was read.
        If scriptexists Then

            If Len(psExe) > 0 Then

                Dim i As Integer = 0

                Dim psi As New ProcessStartInfo
                psi.FileName = psExe
                psi.Arguments = Arguments
                psi.RedirectStandardOutput = True
                psi.RedirectStandardError = True
                ' Standard input is redirected so that the [Console]::In.ReadLine() inside the
                ' command receives the password.
                psi.RedirectStandardInput = True

                psi.WindowStyle = ProcessWindowStyle.Hidden
                psi.UseShellExecute = False
                psi.CreateNoWindow = True
                Dim RunProcess As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
                ' The process has to be started before its input can be written. Closing the input
                ' after the single line ends what ReadLine can receive.
                RunProcess.StandardInput.WriteLine(UnPass)
                RunProcess.StandardInput.Close()

                ' Waits up to 25 seconds. A shell that is still running is asked to close if it
                ' responds, and is killed if it does not.
                RunProcess.WaitForExit(25000)
                Application.DoEvents()

                If Not RunProcess.HasExited Then
                    If RunProcess.Responding Then
                        RunProcess.CloseMainWindow()
                    Else
                        RunProcess.Kill()
                    End If
                End If
                RunProcess.Dispose()

                ' The program was started by Start-Process and is not tracked here, so a
                ' one-second pause gives it time to create the temp file.
                System.Threading.Thread.Sleep(1000)
                Application.DoEvents()

                If My.Computer.FileSystem.FileExists(tempfile) Then

                    ' The read is retried up to 10 times, one second apart, for example while the
                    ' running program still holds the file open.
                    Dim trycount As Integer = 0
                    scriptexists = False
                    Do
                        Try
                            ' The file is read as UTF-8.
                            tempfiletext = IO.File.ReadAllText(tempfile, System.Text.Encoding.UTF8)
                            scriptexists = True
                        Catch
                            System.Threading.Thread.Sleep(1000)
                            trycount += 1
                        End Try
                    Loop Until trycount = 10 Or scriptexists

                    i = 0
                    If Len(tempfiletext) > 0 Then

                        ' The output is logged in the same Out-and-indent format as RunFile.
                        ' Nothing is returned.
                        Dim iArray() As String = Split(tempfiletext, Environment.NewLine, -1, vbBinaryCompare)
                        For Each line In iArray
                            i = i + 1
                            If i = 1 Then
                                AddDebug("Out ->" & StripNonASCii(line), True)
                            Else
                                If Trim(line) <> "" Then
                                    AddDebug("    ->" & StripNonASCii(line), True)
                                End If
                            End If
                        Next

                    End If
                    ' The temp file is deleted even when all ten reads failed, so the next call
                    ' starts with no old file.
                    DeleteFile(tempfile)
                Else
                    AddDebug("--> ERROR: Could not create temp file " & tempfile, True)
                End If

            End If
        Else
            AddDebug("--> ERROR: Cant Find File '" & FiletoRun & "'", True)
        End If

    End Sub

    ''' <summary>
    ''' Uses the same dispatch as RunFileResult but always logs and returns nothing. It waits up to
    ''' 25 seconds, and a failed start is logged rather than thrown.
    ''' </summary>
    Public Sub RunFile(ByVal FileName As String, ByVal Arguments As String)

        Dim i As Integer = 0
        Dim bValid As Boolean = True
        Dim nofilearguments As String = Arguments
        Dim scriptfile As String = ""

        If FileName.Length > 4 Then

            If (FileName.Substring(FileName.Length - 4) = ".vbs" Or FileName.Substring(FileName.Length - 4) = ".wsf") And InStr(LCase(FileName), "cscript.exe") = 0 Then
                Arguments = FileName

                ' The cscript.exe test repeats the one in the branch condition above, so this
                ' choice depends only on the file existing under windir.
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\cscript.exe") And InStr(LCase(FileName), "cscript.exe") = 0 Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\cscript.exe"
                Else
                    FileName = "cscript.exe"
                End If

                scriptfile = Arguments
                If InStr(LCase(Arguments), "//NoLogo") = 0 Then
                    Arguments = "//NoLogo """ & Arguments & """" & " " & nofilearguments
                End If
            ElseIf (FileName.Substring(FileName.Length - 4) = ".bat" Or FileName.Substring(FileName.Length - 4) = ".cmd") And InStr(LCase(FileName), "cmd.exe") = 0 Then
                Arguments = FileName
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe"
                Else
                    FileName = "cmd.exe"
                End If
                Arguments = Prune(Arguments, """")
                scriptfile = Arguments
                Arguments = "/C " & """" & Arguments & """" & " " & nofilearguments
            ElseIf (FileName.Substring(FileName.Length - 4) = ".ps1" Or FileName.Substring(FileName.Length - 5) = ".psm1" Or FileName.Substring(FileName.Length - 5) = ".psd1") And InStr(LCase(FileName), "powershell.exe") = 0 Then
                Arguments = FileName
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe"
                Else
                    If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe") Then
                        FileName = Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe"
                    Else
                        FileName = "powershell.exe"
                    End If
                End If
                Arguments = Prune(Arguments, """")
                scriptfile = Arguments
                Arguments = "-NoLogo -File " & """" & Arguments & """" & " " & nofilearguments
            End If
        End If

        ' Whitespace-only arguments become Nothing, so no arguments are passed and no "Arg ->"
        ' line is logged.
        If Len(Trim(Arguments)) = 0 Then
            Arguments = Nothing
        End If


        If Len(FileName) > 0 Then
            AddDebug("Run ->" & FileName, True)
        End If

        If Len(Arguments) > 0 Then
            AddDebug("Arg ->" & Arguments, True)
        End If

        ' Only script paths are checked here. A missing plain program surfaces as the
        ' Process.Start exception caught below.
        If Len(scriptfile) > 0 Then
            If Not My.Computer.FileSystem.FileExists(scriptfile) Then
                bValid = False
            End If
        End If

        If bValid Then

            If Len(FileName) > 0 Then

                Dim output As String = ""
                Dim err As String = ""

                Dim psi As New ProcessStartInfo
                psi.FileName = FileName
                psi.Arguments = Arguments
                psi.RedirectStandardOutput = True

                psi.WindowStyle = ProcessWindowStyle.Hidden
                psi.UseShellExecute = False
                psi.CreateNoWindow = True
                Dim RunProcess As System.Diagnostics.Process
                ' A failed start, such as a missing program or a bare interpreter name that cannot
                ' be found, is logged with its message, and the method returns.
                Try
                    RunProcess = System.Diagnostics.Process.Start(psi)
                Catch ex As System.Exception
                    AddDebug("--> ERROR: " & FileName & " " & ex.Message & " - FAILED", True)
                    Exit Sub
                End Try

                ' ReadToEnd blocks until the program closes its output, so this loop normally runs
                ' once.
                Do Until RunProcess.StandardOutput.EndOfStream
                    Try
                        output = RunProcess.StandardOutput.ReadToEnd
                    Catch ex As System.Exception
                        ' ex.ToString includes the stack trace, which is why the error text is
                        ' split into lines below.
                        err = ex.ToString
                    End Try

                Loop

                RunProcess.WaitForExit(25000)
                Application.DoEvents()
                RunProcess.Dispose()

                i = 0
                If Len(output) > 0 Then
                    ' The output is split on CR LF. Each piece is passed through StripNonASCii
                    ' before it is logged.
                    Dim iArray() As String = Split(output, Environment.NewLine, -1, vbBinaryCompare)
                    For Each line In iArray
                        i = i + 1
                        If i = 1 Then
                            AddDebug("Out ->" & StripNonASCii(line), True)
                        Else
                            If Trim(line) <> "" Then
                                AddDebug("    ->" & StripNonASCii(line), True)
                            End If
                        End If
                    Next
                End If

                i = 0
                If Len(err) > 0 Then
                    Dim iArray() As String = Split(err, Environment.NewLine, -1, vbBinaryCompare)
                    For Each line In iArray
                        i = i + 1
                        If i = 1 Then
                            AddDebug("Err ->" & StripNonASCii(line), True)
                        Else
                            If Trim(line) <> "" Then
                                AddDebug("    ->" & StripNonASCii(line), True)
                            End If
                        End If
                    Next
                End If

            End If

        Else
            AddDebug("--> ERROR: Cant Find File '" & scriptfile & "'", True)
        End If

    End Sub

    ''' <summary>
    ''' Starts the program and returns at once without waiting for it; its output is dropped.
    ''' </summary>
    Public Sub RunApp(ByVal FileName As String, ByVal Arguments As String)

        Dim nofilearguments As String = Arguments
        Dim scriptfile As String = ""

        Dim bValidFileName As Boolean = True

        If FileName.Length > 4 Then

            If (FileName.Substring(FileName.Length - 4) = ".vbs" Or FileName.Substring(FileName.Length - 4) = ".wsf") And InStr(LCase(FileName), "cscript.exe") = 0 Then
                Arguments = FileName

                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\cscript.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\cscript.exe"
                Else
                    FileName = "cscript.exe"
                End If

                If InStr(LCase(Arguments), "//NoLogo") = 0 Then
                    ' Example: C:\s\a.vbs with Arguments "x" gives //NoLogo "C:\s\a.vbs" x.
                    Arguments = "//NoLogo """ & Arguments & """" & " " & nofilearguments
                End If
            ElseIf (FileName.Substring(FileName.Length - 4) = ".bat" Or FileName.Substring(FileName.Length - 4) = ".cmd") And InStr(LCase(FileName), "cmd.exe") = 0 Then

                Arguments = FileName
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe"
                Else
                    FileName = "cmd.exe"
                End If
                Arguments = Prune(Arguments, """")
                Arguments = "/C " & """" & Arguments & """" & " " & nofilearguments

            ElseIf (FileName.Substring(FileName.Length - 4) = ".ps1" Or FileName.Substring(FileName.Length - 5) = ".psm1" Or FileName.Substring(FileName.Length - 5) = ".psd1") And InStr(LCase(FileName), "powershell.exe") = 0 Then
                Arguments = FileName
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe"
                Else
                    If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe") Then
                        FileName = Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe"
                    Else
                        FileName = "powershell.exe"
                    End If
                End If
                Arguments = Prune(Arguments, """")
                scriptfile = Arguments
                Arguments = "-NoLogo -File " & """" & Arguments & """" & " " & nofilearguments
            End If
        End If

        ' Whitespace-only arguments become Nothing, so the program starts with none.
        If Len(Trim(Arguments)) = 0 Then
            Arguments = Nothing
        End If

        If Len(FileName) > 0 Then
            AddDebug("Run ->" & FileName, True)
        End If

        If Len(Arguments) > 0 Then
            AddDebug("Arg ->" & Arguments, True)
        End If

        If Len(scriptfile) > 0 Then
            If Not My.Computer.FileSystem.FileExists(scriptfile) Then
                bValidFileName = False
            End If
        End If

        If bValidFileName Then
            ' No wait, exit timeout or Dispose follows, so the method returns as soon as the
            ' program is running.
            Dim RunProcess As New Process
            With RunProcess.StartInfo
                .FileName = FileName
                .Arguments = Arguments
                .UseShellExecute = False
                .RedirectStandardError = True
                .RedirectStandardInput = True
                .RedirectStandardOutput = True
                .WindowStyle = ProcessWindowStyle.Normal
            End With
            ' A failed start is not caught here, so the exception goes to the caller.
            RunProcess.Start()
            ' The output is read and dropped as it comes, so a program that writes much does not
            ' stall on a full pipe.
            RunProcess.BeginOutputReadLine()
            ' No handlers are attached, so the error lines read here are discarded too.
            RunProcess.BeginErrorReadLine()
            Application.DoEvents()
        Else
            AddDebug("--> ERROR: Cant Find File '" & scriptfile & "'", True)
        End If

    End Sub

    ''' <summary>
    ''' Waits one second per loop, calling DoEvents each time so the form keeps painting. A count of
    ''' zero or less returns at once.
    ''' </summary>
    Public Sub slowdown(ByVal SecondstoPause As Integer)
        'slowdown will wait for the number of seconds defined in the SecondstoPause variable
        Dim i As Integer
        For i = 1 To SecondstoPause
            System.Threading.Thread.Sleep(1000)
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Returns the account's group names in "domain\group" form, lowercased and sorted. The
    ''' WindowsIdentity constructor takes a user principal name, and its exceptions are not caught
    ''' here. Groups that cannot be translated to an account name are skipped. When noDomain is set,
    ''' the list is empty.
    ''' </summary>
    Private Function GetGroups(userName As String) As List(Of String)
        Dim result As New List(Of String)

        If Not noDomain Then
            Dim wi As WindowsIdentity = New WindowsIdentity(userName)
            For Each group As IdentityReference In wi.Groups
                Try
                    result.Add(LCase(group.Translate(GetType(NTAccount)).ToString()))
                Catch ex As System.Exception
                End Try

            Next
            result.Sort()
            Application.DoEvents()
        End If

        GetGroups = result
    End Function

    ''' <summary>
    ''' Reads defaultNamingContext from RootDSE, the domain's distinguished name in the form
    ''' DC=...,DC=.... Any failure, or noDomain, gives an empty string.
    ''' </summary>
    Private Function GetLDAPDN() As String
        Dim dom As String = ""
        If Not noDomain Then
            Try
                Using rootDirectoryEntry As DirectoryServices.DirectoryEntry = New DirectoryServices.DirectoryEntry("LDAP://RootDSE")
                    dom = rootDirectoryEntry.Properties("defaultNamingContext").Value.ToString
                End Using
            Catch
            End Try

        End If

        GetLDAPDN = dom
    End Function

    Private Function GetOUGroups(ou As String) As List(Of String)
        Dim result As New List(Of String)
        If Not noDomain Then
            Try
                'retrieve groups from the given OU
                Dim directoryEntry As New System.DirectoryServices.DirectoryEntry("LDAP://" & ou)
                Dim ADSearcher As New System.DirectoryServices.DirectorySearcher(directoryEntry)

                ADSearcher.Filter = "(objectCategory=group)"

                Dim groupsEO As System.DirectoryServices.SearchResultCollection = ADSearcher.FindAll()
                For Each group As System.DirectoryServices.SearchResult In groupsEO
                    ' GetDirectoryEntry is called for each test and each read, and results with no
                    ' name attribute are skipped.
                    If Not group.GetDirectoryEntry.Properties("name").Value Is Nothing Then
                        ' The name attribute is kept as is; the callers lower its case when they
                        ' compare it with UserGroup.
                        result.Add(group.GetDirectoryEntry.Properties("name").Value.ToString)
                    End If
                Next
                result.Sort()

                Application.DoEvents()
            Catch ex As System.Exception
                AddDebug("--> ERROR: " & ou & " " & ex.Message & " - FAILED", True)
            End Try
        End If
        GetOUGroups = result
    End Function

    ''' <summary>
    ''' Returns True as soon as any name in grps, prefixed with DomainName and a backslash and then
    ''' lowercased, is in usrgrps. Example: DomainName CORP and group Sales give corp\sales.
    ''' Contains is case-sensitive, so usrgrps must be lowercase, as GetGroups produces it. An empty
    ''' grps gives False.
    ''' </summary>
    Private Function Check2ndlevelGroups(grps As List(Of String), usrgrps As List(Of String)) As Boolean

        Check2ndlevelGroups = False

        For Each grp As String In grps
            If usrgrps.Contains(LCase(DomainName & "\" & grp)) Then
                Check2ndlevelGroups = True
                Exit For
            End If
        Next

    End Function

End Class
