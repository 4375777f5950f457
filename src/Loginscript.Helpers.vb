Imports System.IO
Imports System.IO.Compression
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports Microsoft.Win32.TaskScheduler

Partial Public Class Loginscript
    Inherits System.Windows.Forms.Form

#Region "settings"

    ''' <summary>
    ''' Reads name=value lines from the config file: height, width, color (a colour name) and
    ''' logfilepath. Names ignore case, unknown lines are skipped and a missing file keeps the
    ''' defaults.
    ''' </summary>
    Private Sub ReadCFGFile(ByVal strFileName As String)
        Dim settings As cfg
        Dim pos As Integer
        Dim value As String
        settings.height = Me.Height
        settings.Width = Me.Width
        settings.color = ""
        If My.Computer.FileSystem.FileExists(strFileName) Then
            Try
                For Each line As String In IO.File.ReadAllLines(strFileName)
                    pos = InStr(line, "=")
                    If pos > 1 Then
                        value = Trim(Mid(line, pos + 1))
                        Select Case LCase(Trim(Mid(line, 1, pos - 1)))
                            Case "height"
                                If Val(value) > 0 Then settings.height = Val(value)
                            Case "width"
                                If Val(value) > 0 Then settings.Width = Val(value)
                            Case "color"
                                settings.color = value
                            Case "logfilepath"
                                logfilepath = value
                        End Select
                    End If
                Next
            Catch ex As Exception
                PreDebugText = PreDebugText & " ERROR: " & strFileName & " " & ex.Message & " - FAILED" & vbCrLf
            End Try
        End If
        Me.Height = settings.height
        Me.Width = settings.Width
        If Color.FromName(settings.color).IsKnownColor Then Me.BackColor = Color.FromName(settings.color)
    End Sub

#End Region

#Region "text and numbers"

    ''' <summary>
    ''' Compares two values with =, &lt;&gt;, !=, &gt;, &lt;, &gt;= or &lt;=. Two numbers compare as
    ''' numbers, anything else as text. An unknown operator gives False. A value in quotes, as
    ''' the commands take their second value, is compared without them.
    ''' </summary>
    Public Function ifcompare(ByVal Value1 As Object, ByVal Value2 As Object, ByVal Operation As String) As Boolean
        Dim result As Integer
        Value1 = Prune(CStr(Value1), """'")
        Value2 = Prune(CStr(Value2), """'")
        If IsNumeric(Value1) And IsNumeric(Value2) Then
            result = CDbl(Value1).CompareTo(CDbl(Value2))
        Else
            result = StrComp(CStr(Value1), CStr(Value2), CompareMethod.Binary)
        End If
        Select Case Trim(Operation)
            Case "="
                Return result = 0
            Case "<>", "!="
                Return result <> 0
            Case ">"
                Return result > 0
            Case "<"
                Return result < 0
            Case ">="
                Return result >= 0
            Case "<="
                Return result <= 0
        End Select
        Return False
    End Function

    Public Function ifgreater(ByVal Value1 As Object, ByVal Value2 As Object) As Boolean
        Return ifcompare(Value1, Value2, ">")
    End Function

    Public Function ifless(ByVal Value1 As Object, ByVal Value2 As Object) As Boolean
        Return ifcompare(Value1, Value2, "<")
    End Function

    ''' <summary>
    ''' Returns Value2 when Value equals Value1, else Value1.
    ''' </summary>
    Private Function Opposite(ByVal Value As Object, ByVal Value1 As Object, ByVal Value2 As Object) As Object
        If Value = Value1 Then Return Value2
        Return Value1
    End Function

    ''' <summary>
    ''' Returns the text between the first two marks, or "" when there are fewer than two.
    ''' </summary>
    Private Function Extract(ByVal strValue As String, ByVal strMark As String) As String
        Dim first As Integer = InStr(strValue, strMark)
        Dim second As Integer = 0
        If first > 0 Then second = InStr(first + 1, strValue, strMark)
        If second = 0 Then Return ""
        Return Mid(strValue, first + 1, second - first - 1)
    End Function

    ''' <summary>
    ''' Gives a byte count in the largest unit that keeps it at 1 or more, with up to two decimals,
    ''' for example 1536 gives "1.5 KB".
    ''' </summary>
    Public Function FormatToHumanReadableFileSize(ByVal FileSize As Long) As String
        Dim units() As String = {"B", "KB", "MB", "GB", "TB"}
        Dim size As Double = FileSize
        Dim unit As Integer = 0
        While size >= 1024 And unit < UBound(units)
            size = size / 1024
            unit += 1
        End While
        Return Math.Round(size, 2) & " " & units(unit)
    End Function

    ''' <summary>
    ''' Keeps only the characters of the Whitelist.
    ''' </summary>
    Private Function StripNonASCii(ByVal strValue As String) As String
        Dim result As String = ""
        For Each c As Char In strValue
            If InStr(Whitelist, c) > 0 Then result &= c
        Next
        Return result
    End Function

    ''' <summary>
    ''' The part of a path after the last backslash or slash.
    ''' </summary>
    Private Function GetFileName(ByVal strPath As String) As String
        Return Mid(strPath, Math.Max(InStrRev(strPath, "\"), InStrRev(strPath, "/")) + 1)
    End Function

    ''' <summary>
    ''' The part of a path before the last backslash or slash, "" when there is none.
    ''' </summary>
    Private Function GetFolderName(ByVal strPath As String) As String
        Dim pos As Integer = Math.Max(InStrRev(strPath, "\"), InStrRev(strPath, "/"))
        If pos = 0 Then Return ""
        Return Mid(strPath, 1, pos - 1)
    End Function

    Private Function GetDateTimeUTC() As String
        Return Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' This machine's offset from UTC, for example "UTC+01:00".
    ''' </summary>
    Private Function GetDateTimeZone() As String
        Dim offset As TimeSpan = TimeZoneInfo.Local.GetUtcOffset(Date.Now)
        Return "UTC" & If(offset < TimeSpan.Zero, "-", "+") & offset.ToString("hh\:mm")
    End Function

#End Region

#Region "files"

    ''' <summary>
    ''' Names the encoding from the byte order mark; a file without one is "ASCII".
    ''' </summary>
    Public Function DetectEncoding(ByVal strFileName As String) As String
        Dim bom(3) As Byte
        Try
            Using fs As New FileStream(strFileName, FileMode.Open, FileAccess.Read)
                fs.Read(bom, 0, 4)
            End Using
        Catch
        End Try
        If bom(0) = &HEF And bom(1) = &HBB And bom(2) = &HBF Then Return "UTF-8"
        If bom(0) = &HFF And bom(1) = &HFE And bom(2) = 0 And bom(3) = 0 Then Return "UTF-32"
        If bom(0) = &HFF And bom(1) = &HFE Then Return "Unicode"
        If bom(0) = &HFE And bom(1) = &HFF Then Return "BigEndianUnicode"
        Return "ASCII"
    End Function

    ''' <summary>
    ''' The bytes of the files in a folder, and in its subfolders when recursive, leaving out the
    ''' files with the excluded extension. -1 when the folder cannot be read.
    ''' </summary>
    Public Function GetDirectorySize(ByVal strFolder As String, ByVal strExclude As String, ByVal bRecursive As Boolean) As Long
        Dim size As Long = 0
        Try
            For Each strFile As String In Directory.GetFiles(strFolder)
                If Len(strExclude) = 0 Or LCase(Path.GetExtension(strFile)) <> LCase(strExclude) Then
                    size += New FileInfo(strFile).Length
                End If
            Next
            If bRecursive Then
                For Each strSubFolder As String In Directory.GetDirectories(strFolder)
                    size += Math.Max(GetDirectorySize(strSubFolder, strExclude, True), 0)
                    Application.DoEvents()
                Next
            End If
        Catch
            Return -1
        End Try
        Return size
    End Function

    Private Sub CopyDirectory(ByVal strSource As String, ByVal strTarget As String)
        CurrentFolder = strTarget
        EnableLongTimeFunction = True
        Try
            My.Computer.FileSystem.CopyDirectory(strSource, strTarget, True)
            AddDebug(strSource & " to " & strTarget & " - OK " & AddDebugText(), True)
            AddText(Part3)
        Catch ex As Exception
            AddDebug("--> ERROR: " & strSource & " to " & strTarget & " " & ex.Message & " - FAILED", True)
        End Try
        Application.DoEvents()
        EnableLongTimeFunction = False
    End Sub

    Private Function UnziptoDirectory(ByVal strZipFile As String, ByVal strFolder As String, ByVal bOverwrite As Boolean) As Boolean
        Dim target As String
        Try
            Using archive As ZipArchive = ZipFile.OpenRead(strZipFile)
                For Each entry As ZipArchiveEntry In archive.Entries
                    target = Path.Combine(strFolder, entry.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    If Len(entry.Name) > 0 Then entry.ExtractToFile(target, bOverwrite)
                Next
            End Using
            Return True
        Catch ex As Exception
            AddDebug("--> ERROR: " & strZipFile & " " & ex.Message, True)
        End Try
        Return False
    End Function

    Private Sub DeleteFile(ByVal strFileName As String)
        Try
            My.Computer.FileSystem.DeleteFile(strFileName)
        Catch ex As Exception
            AddDebug("--> ERROR: Could not delete file '" & strFileName & "' " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' The file's MD5 hash as hex, also kept in LastMD5Hash; "" when the file cannot be read.
    ''' </summary>
    Private Function CreateMD5Sum(ByVal strFileName As String) As String
        LastMD5Hash = ""
        Try
            Using hasher As MD5 = MD5.Create(), stream As FileStream = IO.File.OpenRead(strFileName)
                LastMD5Hash = BitConverter.ToString(hasher.ComputeHash(stream)).Replace("-", "")
            End Using
        Catch
        End Try
        Return LastMD5Hash
    End Function

    ''' <summary>
    ''' True when both files can be hashed and their hashes are equal.
    ''' </summary>
    Private Function CheckMD5(ByVal strFileName As String, ByVal strOtherFile As String) As Boolean
        Dim otherhash As String = CreateMD5Sum(strOtherFile)
        Return Len(otherhash) > 0 And CreateMD5Sum(strFileName) = otherhash
    End Function

#End Region

#Region "registry and network"

    ''' <summary>
    ''' The value under HKEY_CURRENT_USER\strKey, "" when it is missing.
    ''' </summary>
    Private Function GetHKCURegistry(ByVal strKey As String, ByVal strName As String) As String
        Dim value As Object = Nothing
        Try
            value = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & strKey, strName, Nothing)
        Catch
        End Try
        If value Is Nothing Then Return ""
        Return value.ToString
    End Function

    ''' <summary>
    ''' Like GetHKCURegistry, then looks in the key's subkeys (a logon session keeps CLIENTNAME in
    ''' a numbered subkey of Volatile Environment).
    ''' </summary>
    Private Function SearchHKCURegistry(ByVal strKey As String, ByVal strName As String) As String
        Dim value As String = GetHKCURegistry(strKey, strName)
        If Len(value) = 0 Then
            Using regkey = My.Computer.Registry.CurrentUser.OpenSubKey(strKey)
                If regkey IsNot Nothing Then
                    For Each subkey As String In regkey.GetSubKeyNames()
                        value = GetHKCURegistry(strKey & "\" & subkey, strName)
                        If Len(value) > 0 Then Exit For
                    Next
                End If
            End Using
        End If
        Return value
    End Function

    Private Function pingserver(ByVal strServer As String, ByVal bShowErrors As Boolean) As Boolean
        Dim status As String
        Try
            Using pinger As New Ping()
                status = pinger.Send(strServer, 2000).Status.ToString
            End Using
        Catch ex As Exception
            status = ex.Message
        End Try
        If status = IPStatus.Success.ToString Then Return True
        If bShowErrors Then AddDebug("--> ERROR: Ping " & strServer & " " & status, True)
        Return False
    End Function

    ''' <summary>
    ''' Maps a drive to a share with net.exe, or removes the mapping. Text is shown on success.
    ''' </summary>
    Private Sub NetUse(ByVal strDrive As String, ByVal strShare As String, ByVal Text As String, ByVal bDelete As Boolean)
        Dim Arguments As String = "use " & strDrive & " """ & strShare & """"
        Dim output As String = ""
        Dim exitcode As Integer = -1
        If bDelete Then Arguments = "use " & strDrive & " /delete"
        AddDebug("net " & Arguments, True)
        Try
            Dim psi As New ProcessStartInfo(Environment.GetEnvironmentVariable("windir") & "\system32\net.exe", Arguments)
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            Dim RunProcess As Process = Process.Start(psi)
            output = RunProcess.StandardOutput.ReadToEnd & RunProcess.StandardError.ReadToEnd
            RunProcess.WaitForExit(20000)
            exitcode = RunProcess.ExitCode
        Catch ex As Exception
            output = ex.Message
        End Try
        If exitcode = 0 Then
            AddDebug(strDrive & " " & If(bDelete, "/delete", strShare) & " - OK " & AddDebugText(), True)
            If Len(Text) > 0 Then AddText(Text)
        Else
            AddDebug(strDrive & " " & If(bDelete, "/delete", strShare) & " - FAILED " & StripNonASCii(Replace(output, vbLf, " ")), True)
        End If
    End Sub

#End Region

#Region "windows services"

    ''' <summary>
    ''' The bytes in the recycle bins of all drives, -1 when the query fails.
    ''' </summary>
    Private Function GetRecycleBinSize() As Long
        Dim info As SHQUERYRBINFO
        info.cbSize = Marshal.SizeOf(info)
        Try
            If SHQueryRecycleBin("", info) = 0 Then Return info.i64Size
        Catch ex As Exception
            AddDebug("--> ERROR: Recycle Bin " & ex.Message, True)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Adds a printer through the spooler and reads the printer list again. Returns "OK" or the
    ''' error.
    ''' </summary>
    Private Function InstallPrinter(ByVal strName As String, ByVal strPort As String, ByVal strDriver As String, ByVal strComment As String, ByVal strLocation As String) As String
        Dim info As New PRINTER_INFO_2
        Dim result As String
        info.pPrinterName = strName
        info.pPortName = strPort
        info.pDriverName = strDriver
        info.pComment = strComment
        info.pLocation = strLocation
        info.pPrintProcessor = "WinPrint"
        info.pDatatype = "RAW"
        Try
            Dim hPrinter As IntPtr = AddPrinter(IntPtr.Zero, 2, info)
            If hPrinter <> IntPtr.Zero Then
                ClosePrinter(hPrinter)
                result = "OK"
                Printers = GetAllPrinters()
            Else
                result = New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error()).Message
            End If
        Catch ex As Exception
            result = ex.Message
        End Try
        If result = "OK" Then
            AddDebug("New Printer " & strName & " (" & strPort & ") - OK " & AddDebugText(), True)
        Else
            AddDebug("--> ERROR: New Printer " & strName & " (" & strPort & ") " & result & " - FAILED", True)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Deletes the scheduled task when it exists; True when it was deleted.
    ''' </summary>
    Private Function RemoveScheduledTask(ByVal strTaskName As String) As Boolean
        Try
            Using ts As New TaskService()
                If ts.GetTask(strTaskName) IsNot Nothing Then
                    ts.RootFolder.DeleteTask(strTaskName)
                    Return True
                End If
            End Using
        Catch ex As Exception
            AddDebug("--> ERROR: Scheduled Task " & strTaskName & " " & ex.Message, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes a VBScript that starts the program elevated through Shell.Application's ShellExecute
    ''' with the "runas" verb.
    ''' </summary>
    Private Sub createUACScript(ByVal FiletoRun As String, ByVal ScriptFile As String)
        Try
            file = My.Computer.FileSystem.OpenTextFileWriter(ScriptFile, False, System.Text.Encoding.ASCII)
            file.WriteLine("Set objShell = CreateObject(""Shell.Application"")")
            file.WriteLine("objShell.ShellExecute """ & FiletoRun & """, """", """", ""runas"", 1")
            file.Close()
        Catch ex As Exception
            AddDebug("--> ERROR: Could not create " & ScriptFile & " " & ex.Message, True)
        End Try
    End Sub

#End Region

End Class
