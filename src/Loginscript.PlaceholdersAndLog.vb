' Expands placeholder tokens in script text, shows script output on the form, writes a timestamped
' debug log and ends the run when the script timer fires. PartEnvVar makes four passes in a fixed
' order: %USERVARn% slots, then other %NAME% variables, then #name# identities, then $name$
' folder, size and file tokens. Later passes see the output of earlier ones. AddDebug formats each
' log line with a time, a line-number column and a command column. It writes straight to LogFile
' when DebugFile is True, and otherwise buffers lines in CachedLog until a later call can write
' them. PrevLineNumber, PreviousCommand, PreDebugText and CachedLog carry state from one AddDebug
' call to the next.
Imports System.Net.NetworkInformation
Imports System.DirectoryServices
Imports System.IO.Compression
Imports System.Management
Imports System.Math
Imports System.Security.Cryptography
Imports System.Threading
Imports Microsoft.Win32
Imports Microsoft.Win32.TaskScheduler
Imports System.Runtime.InteropServices
Imports System.Globalization.CultureInfo


Partial Public Class Loginscript
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns strPart with every recognised token replaced. Unrecognised #, $ and %USERVAR tokens
    ''' become empty text, while unmatched text is left as it is.
    ''' </summary>
    Private Function PartEnvVar(ByVal strPart As Object) As String
        Dim i, pvar, loc As Integer
        Dim str1 As String
        Dim bFound As Boolean = False
        Dim varName As String
        Dim strReplace As String = ""
        Dim strContent As String

        strContent = strPart

        If InStr(strContent, "%") > 0 Then
            ' Inside this pass a runtime error skips the failing statement and does not raise an
            ' exception.
            On Error Resume Next

            Do
                bFound = False
                ' After each replacement the scan restarts from the first envariable entry, and
                ' the Do loop ends only when a full scan replaces nothing.
                For i = 0 To envariable.GetUpperBound(0)
                    loc = InStr(LCase(strContent), LCase(envariable(i)))
                    If loc > 0 Then
                        ' The first and last characters of the entry are dropped, so "%USERVAR3%"
                        ' gives str1 = "USERVAR3".
                        str1 = UCase(Mid(envariable(i), 2, Len(envariable(i)) - 2))
                        If UCase(Mid(str1, 1, Len(str1) - 1)) = ("USERVAR") Then
                            ' Mid from the last position returns the final character, so
                            ' "USERVAR3" gives 3. Val of a non-digit gives 0, and anything above 5
                            ' is mapped to 0, so only uservar slots 0 to 5 are read.
                            pvar = Val(Mid(str1, Len(str1), Len(str1)))
                            If pvar > 5 Then pvar = 0
                            If loc = 1 Then
                                ' Len(str1)+2 skips the token and both delimiters. For
                                ' "%USERVAR3%b", loc 1 and length 8, the tail starts at position
                                ' 11, which is "b".
                                strContent = uservar(pvar) & Mid(strContent, loc + Len(str1) + 2, Len(strContent))
                                bFound = True
                            Else
                                If loc > 1 Then
                                    ' For "a%USERVAR3%b" (loc 2), "a" is kept, uservar(3) is
                                    ' inserted and the tail starts at position 12, which is "b".
                                    strContent = Mid(strContent, 1, loc - 1) & uservar(pvar) & Mid(strContent, loc + Len(str1) + 2, Len(strContent))
                                    bFound = True
                                Else
                                    bFound = False
                                End If
                            End If
                        Else
                            bFound = False
                        End If
                    Else
                        bFound = False
                    End If
                    If bFound Then Exit For
                Next
            Loop Until bFound = False
            On Error GoTo 0
        End If

        If InStr(strContent, "%") > 0 Then
            On Error Resume Next
            Do
                bFound = False
                If InStr(strContent, "%") > 0 Then
                    ' Extract is given a lowercased copy, so the name found is lowercase. The Text
                    ' comparison at the Replace below still matches the token in its original
                    ' case.
                    str1 = Extract(LCase(strContent), "%")
                    If Len(str1) > 0 Then
                        Select Case UCase(str1)
                            Case "USERNAME", "APPDATA", "HOMEDRIVE", "HOMEPATH", "LOCALAPPDATA", "LOGONSERVER", "USERDNSDOMAIN", "USERDOMAIN", "USERPROFILE", "USERDOMAIN_ROAMINGPROFILE"
                                ' These ten names are read from HKCU\Volatile Environment; any
                                ' other name is read from the process environment.
                                strReplace = GetHKCURegistry("Volatile Environment", UCase(str1))
                            Case Else
                                strReplace = System.Environment.GetEnvironmentVariable(str1)
                        End Select

                        ' Replaces every occurrence, case-insensitively, starting at the first
                        ' character. The loop ends once no % remains or Extract returns an empty
                        ' name.
                        strContent = Replace(strContent, "%" & str1 & "%", strReplace, 1, -1, CompareMethod.Text)
                        bFound = True
                    Else
                        bFound = False
                    End If
                End If
            Loop Until bFound = False
            On Error GoTo 0
        End If

        'Process Special Identities
        If InStr(strContent, "#") <> 0 Then
            pvar = dbvariable.GetUpperBound(0)
            On Error Resume Next
            ' The whole content is lowercased from here on, so dbvariable entries must be
            ' lowercase to be found by the case-sensitive InStr and Replace.
            strContent = LCase(strContent)
            For i = 0 To pvar
                loc = InStr(strContent, dbvariable(i))
                If loc > 0 Then
                    varName = Prune(dbvariable(i), "#")
                    strReplace = ""

                    Select Case LCase(varName)
                        Case "date"
                            ' The date and time tokens use the current culture's short and long
                            ' formats. Only datetime uses a fixed pattern, with a 12-hour clock
                            ' and AM/PM.
                            strReplace = Date.Now.ToShortDateString

                        Case "longdate"
                            strReplace = Date.Now.ToLongDateString

                        Case "username"
                            strReplace = Environment.UserName

                        Case "time"
                            strReplace = Date.Now.ToShortTimeString

                        Case "longtime"
                            strReplace = Date.Now.ToLongTimeString

                        Case "domain"
                            strReplace = DomainName

                        Case "datetime"
                            strReplace = Date.Now.ToString("yyyy/MM/dd hh:mm:ss tt")

                        Case "datetimeutc"
                            strReplace = GetDateTimeUTC()

                        Case "timezone"
                            strReplace = GetDateTimeZone()

                        Case "fullusername"
                            strReplace = FullName

                        Case "idle"
                            If Trim(Useridle) = "" Then
                                ' A blank idle value is stored back as "0", so the token never
                                ' expands to empty text.
                                Useridle = "0"
                            End If

                            strReplace = Useridle

                        Case "clientname"
                            strReplace = SearchHKCURegistry("Volatile Environment", "CLIENTNAME")

                        ' An unrecognised name leaves strReplace empty, so the token is removed
                        ' from the text.
                        Case Else
                    End Select
                    ' Uses a case-sensitive Replace of the exact dbvariable entry, which matches
                    ' because both the entry and the content are lowercase.
                    strContent = Replace(strContent, dbvariable(i), strReplace, 1, -1, CompareMethod.Binary)
                End If
            Next
            On Error GoTo 0
        End If


        If InStr(strContent, "$") <> 0 Then
            pvar = pvariable.GetUpperBound(0)
            bFound = False
            For i = 0 To pvar
                ' The search here is case-insensitive, but the Replace at the end of this block is
                ' case-sensitive. A token therefore only changes when its case matches the
                ' pvariable entry exactly.
                loc = InStr(LCase(strContent), LCase(pvariable(i)))
                If loc > 0 Then
                    str1 = Extract(LCase(strContent), "$")
                    varName = Prune(pvariable(i), "$")

                    strReplace = ""

                    Select Case LCase(varName)
                        Case "documents"
                            ' Each folder token expands to empty text when DefaultUserPath is
                            ' empty.
                            If Len(DefaultUserPath) > 0 Then
                                strReplace = DefaultUserPath & "\Documents"
                            End If


                        Case "pictures"
                            If Len(DefaultUserPath) > 0 Then
                                strReplace = DefaultUserPath & "\Pictures"
                            End If


                        Case "downloads"
                            If Len(DefaultUserPath) > 0 Then
                                strReplace = DefaultUserPath & "\Downloads"
                            End If


                        Case "favourites"
                            If Len(DefaultUserPath) > 0 Then
                                strReplace = DefaultUserPath & "\Favourites"
                            End If


                        Case "desktop"
                            If Len(DefaultUserPath) > 0 Then
                                strReplace = DefaultUserPath & "\Desktop"
                            End If


                        Case "music"
                            If Len(DefaultUserPath) > 0 Then
                                strReplace = DefaultUserPath & "\Music"
                            End If


                        Case "videos"
                            If Len(DefaultUserPath) > 0 Then
                                strReplace = DefaultUserPath & "\Videos"
                            End If


                        Case "contacts"
                            If Len(DefaultUserPath) > 0 Then
                                strReplace = DefaultUserPath & "\Contacts"
                            End If

                        Case "filesize"
                            strReplace = FormatToHumanReadableFileSize(filesize)

                        Case "prevfilesize"
                            strReplace = FormatToHumanReadableFileSize(prevfilesize)

                        Case "foldersize"
                            strReplace = FormatToHumanReadableFileSize(foldersize)

                        Case "prevfoldersize"
                            strReplace = FormatToHumanReadableFileSize(prevfoldersize)

                        Case "defaultprinter"
                            strReplace = PrinterDefaultName(Printers)

                        Case "recyclesize"
                            strReplace = FormatToHumanReadableFileSize(recyclesize)

                        Case "downloadssize"
                            ' A zero size falls back to foldersize and is stored back, so later
                            ' expansions reuse that value.
                            If downloadssize = 0 Then
                                downloadssize = foldersize
                            End If
                            strReplace = FormatToHumanReadableFileSize(downloadssize)

                        Case "desktopsize"
                            If desktopsize = 0 Then
                                desktopsize = foldersize
                            End If
                            strReplace = FormatToHumanReadableFileSize(desktopsize)

                        Case "documentssize"
                            If documentssize = 0 Then
                                documentssize = foldersize
                            End If
                            strReplace = FormatToHumanReadableFileSize(documentssize)

                        Case "picturessize"
                            If picturessize = 0 Then
                                picturessize = foldersize
                            End If
                            strReplace = FormatToHumanReadableFileSize(picturessize)


                        Case "file"
                            strReplace = CurrentFile

                        Case "folder"
                            strReplace = CurrentFolder
                    End Select
                    ' Any $ name with no matching case also leaves strReplace empty and removes
                    ' the token.
                    strContent = Replace(strContent, pvariable(i), strReplace, 1, -1, CompareMethod.Binary)
                End If
            Next
        End If

        Return strContent
    End Function


    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim Tout As String

        If EnableLongTimeFunction = True Then
            ' In long-running mode each tick only counts. With IncreasedTimeout 3, ticks 1 to 3
            ' return here and tick 4 stops the timer and logs.
            TimerRetries = TimerRetries + 1
            If TimerRetries < CInt(IncreasedTimeout) + 1 Then
                Exit Sub
            End If
        End If

        Timer1.Stop()
        ' Str puts a leading space before a positive number, which the Trim calls in the messages
        ' remove. For example, 30000 ms gives "30 secs".
        Tout = Str(timeout / 1000) & " secs"

        If EnableLongTimeFunction = True Then
            AddDebug("COPYFILE or FOLDERSIZE Function Timed Out After " & TimerRetries & " Retries of " & Trim(Tout), True)
        Else
            AddDebug("Script Timed Out After " & Trim(Tout), True)
        End If

        ' The form is hidden before End stops the whole process, so nothing after this line runs.
        Me.Hide()

        End
    End Sub

    ''' <summary>
    ''' Returns Part3 trimmed and prefixed with "|", or empty text when Part3 is blank.
    ''' </summary>
    Public Function AddDebugText() As String
        Dim result As String = ""

        If Len(Trim(Part3)) > 0 Then
            result = "|" & Trim(Part3)
        End If

        Return result
    End Function
    Public Sub AddText(ByVal Text As String)

        If Len(Text) > 0 Then
            ' A literal pair of double quotes or of single quotes is shown as an empty line.
            If Text = """""" Then
                Text = ""
            End If

            If Text = "''" Then
                Text = ""
            End If

            If ScriptText.Text = "" Then
                ' The first entry gets only a leading space, and each later one starts on a new
                ' line.
                ScriptText.Text = " " & Text
            Else
                ScriptText.AppendText(vbLf & " " & Text & vbCr)
                Application.DoEvents()
            End If
        End If
        ' Places the caret at the start of the newest text and scrolls it into view. DoEvents
        ' repaints the box during long scripts.
        ScriptText.SelectionStart = ScriptText.Text.Length - Len(Text)
        ScriptText.ScrollToCaret()
        ScriptText.Refresh()
        Application.DoEvents()
    End Sub

    Public Sub CreateLogFile()
        If DebugFile = True Then
            Try
                ' Opening with append False creates the file or empties an existing one.
                file = My.Computer.FileSystem.OpenTextFileWriter(LogFile, False)
                file.Close()
            Catch ex As Exception
                ' The error text is kept in PreDebugText so that the next written debug line
                ' carries it.
                PreDebugText = PreDebugText & " ERROR Creating Log file '" & LogFile & "' " & ex.Message
            End Try

            Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' When appendfile is False the log file is emptied before this line is written.
    ''' </summary>
    Public Sub AddDebug(ByVal Text As String, ByVal appendfile As Boolean)

        Dim str1, str2 As String

        If PrevLineNumber = LineNumber Then
            If LineNumber < MaxLineNumber Then
                ' When the line number repeats, the column is blank and as wide as MaxLineNumber's
                ' digits (plus one at or past the maximum), so follow-on lines stay aligned.
                str1 = Space(Len(CStr(MaxLineNumber)))
            Else
                str1 = Space(Len(CStr(MaxLineNumber)) + 1)
            End If
        Else
            If LineNumber < MaxLineNumber Then
                str1 = Microsoft.VisualBasic.Right("   " & LineNumber.ToString, Len(CStr(MaxLineNumber)))
            Else
                str1 = LineNumber
            End If
        End If

        If CurrentCommand = PreviousCommand Then
            ' A repeated command leaves the command column blank; a new command is uppercased,
            ' padded to MaxPart1Length and remembered.
            str2 = Space(MaxPart1Length)
        Else
            str2 = UCase(CurrentCommand).PadRight(MaxPart1Length, " ")
            PreviousCommand = CurrentCommand
        End If

        If DebugFile = True Then
            Try
                file = My.Computer.FileSystem.OpenTextFileWriter(LogFile, appendfile)

                ' Lines buffered while DebugFile was off are written first. Each already ends in
                ' vbCrLf, so WriteLine leaves an empty line after the block.
                If Len(CachedLog) > 0 Then
                    file.WriteLine(CachedLog)
                    CachedLog = ""
                End If


                If Trim(Text) <> "" Then
                    ' PreDebugText goes only on lines with text. A blank Text is logged as "-",
                    ' and its PreDebugText is still cleared at the end of the call.
                    file.WriteLine(PreDebugText & DateTime.Now.ToString("HH:mm:ss") & " " & str1 & " " & str2 & " " & Text)
                Else
                    file.WriteLine(DateTime.Now.ToString("HH:mm:ss") & " " & str1 & " -")
                End If
                file.Close()
            Catch ex As Exception
                ' On a write failure the file is closed, the current line and PreDebugText are
                ' dropped, success is set False, and the call returns without rethrowing.
                If file IsNot Nothing Then file.Close()
                PreDebugText = ""
                PrevLineNumber = LineNumber
                success = False
                Application.DoEvents()
                Exit Sub
            End Try
        Else
            If Trim(Text) <> "" Then
                ' Buffered lines never include PreDebugText.
                CachedLog = CachedLog & DateTime.Now.ToString("HH:mm:ss") & " " & str1 & " " & str2 & " " & Text & vbCrLf
            Else
                CachedLog = CachedLog & DateTime.Now.ToString("HH:mm:ss") & " " & str1 & " -" & vbCrLf
            End If
        End If

        Application.DoEvents()
        ' PreDebugText is cleared and PrevLineNumber updated after every successful call, which
        ' drives the column blanking on the next call.
        PreDebugText = ""
        PrevLineNumber = LineNumber
    End Sub

    ''' <summary>
    ''' Returns the first line of Text that contains FindText, splitting on Environment.NewLine, or
    ''' empty text when no line matches.
    ''' </summary>
    Public Function FindString(ByVal Text As String, ByVal FindText As String) As String
        Dim ReturnValue As String = ""
        Dim Lines() As String = Text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)

        For Each line As String In Lines
            If InStr(line, FindText) > 0 Then
                ReturnValue = line
                Exit For
            End If
        Next

        Return ReturnValue
    End Function
End Class
