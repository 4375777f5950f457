' Extends the login form with a debug dump, printer handling through WMI and helpers that read,
' search and edit text files. The file helpers share one pattern: DetectEncoding labels the file,
' a label of "UTF-8" or "ASCII" means the file is read as UTF-8 and any other label means UTF-16,
' and WriteEncoding picks the matching encoding for writing back. Failures are logged through
' AddDebug, or PreDebugText in ReadVariables, and are not rethrown, so callers see only a False,
' empty or -1 result. Some results are kept in shared members as well as returned: CheckFile sets
' CheckFileCharPOS, ReadVariables refills envariable, and CreateFullDebugFile later writes out
' envariable, dbvariable and pvariable.
Option Explicit On
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Permissions
Imports System.DirectoryServices
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Text
Imports System.Diagnostics
Imports System.Security
Imports System.Management
Imports VB = Microsoft.VisualBasic
Imports System.IO.Compression
Imports System.Drawing.Printing


Partial Public Class Loginscript
    Inherits System.Windows.Forms.Form

    Public Sub CreateFullDebugFile()
        Dim filepath As String = DefaultUserPath & "\debug.txt"
        Try
            ' debug.txt is overwritten on each run. Any exception, such as ADEntry being Nothing,
            ' ends the dump silently, closes the file and can leave it partial or empty.
            file = My.Computer.FileSystem.OpenTextFileWriter(filepath, False)
            file.WriteLine("Name               :" & ProgramName)
            file.WriteLine("Appversion         :" & AppVersion)
            file.WriteLine("DomainUser         :" & DomainUser)
            file.WriteLine("ADEntry            :" & ADEntry.Name)
            file.WriteLine("FullName           :" & FullName)
            file.WriteLine("DomainName         :" & DomainName)
            file.WriteLine("CurrentPath        :" & CurrentPath)
            file.WriteLine("CurrentHour        :" & currentHour)
            file.WriteLine("greeting           :" & Greeting)
            file.WriteLine("ProfilePath        :" & DefaultUserPath)
            file.WriteLine("logfilepath        :" & logfilepath)
            file.WriteLine("LogFile            :" & LogFile)
            file.WriteLine("inifile            :" & inifile)
            file.WriteLine("userisadmin        :" & userisadmin)
            file.WriteLine("hideapp            :" & HideApp)
            file.WriteLine("timeout            :" & timeout)
            file.WriteLine("filesize           :" & filesize)
            file.WriteLine("foldersize         :" & foldersize)
            file.WriteLine("prevfilesize       :" & prevfilesize)
            file.WriteLine("prevfoldersize     :" & prevfoldersize)
            file.WriteLine("recyclesize        :" & recyclesize)

            file.WriteLine("DefaultLogfilePath :" & DefaultLogfilePath)

            ' Each array is walked from index 0 to its upper bound, so an array holding only an
            ' unfilled slot still writes one line with an empty value.
            For i As Integer = 0 To envariable.GetUpperBound(0)
                file.WriteLine("envariable  :" & envariable(i))
            Next
            For i As Integer = 0 To dbvariable.GetUpperBound(0)
                file.WriteLine("dbvariable  :" & dbvariable(i))
            Next
            For i As Integer = 0 To pvariable.GetUpperBound(0)
                file.WriteLine("pvariable   :" & pvariable(i))
            Next
            file.Close()
            ' Lets the form process pending window messages after the file is written.
            Application.DoEvents()
        Catch
            If file IsNot Nothing Then file.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns one PrinterDetails per matching flag and logs a WMI failure instead of throwing, so
    ''' the caller gets whatever entries were collected before the error, possibly none.
    ''' </summary>
    Public Function GetAllPrinters() As List(Of PrinterDetails)
        Dim t As List(Of PrinterDetails) = New List(Of PrinterDetails)
        Try
            Dim oquery As New ObjectQuery("SELECT * FROM Win32_Printer")

            Dim mosearcher As New ManagementObjectSearcher(oquery)
            Dim moc As ManagementObjectCollection = mosearcher.Get()

            For Each mo As ManagementObject In moc
                If mo IsNot Nothing Then
                    ' The network and local flags are tested separately, so a printer reporting
                    ' both adds two entries, one named by its share name and one by its printer
                    ' name.
                    Dim isnetwork As Boolean = CBool(mo("network"))
                    Dim islocal As Boolean = CBool(mo("local"))
                    If isnetwork Then
                        ' For network printers the share name becomes the entry's Name, which
                        ' GetPrinterNames and PrinterDefaultName return later.
                        Dim printershare As String = mo.GetPropertyValue("ShareName")
                        Dim portname As String = mo.GetPropertyValue("PortName")
                        Dim isdef As Boolean = mo.GetPropertyValue("Default")
                        t.Add(New PrinterDetails(printershare, portname, isdef))
                    End If
                    If islocal Then
                        ' For local printers the WMI Name property is used instead, since a local
                        ' printer need not have a share name.
                        Dim printershare As String = mo.GetPropertyValue("Name")
                        Dim portname As String = mo.GetPropertyValue("PortName")
                        Dim isdef As Boolean = mo.GetPropertyValue("Default")
                        t.Add(New PrinterDetails(printershare, portname, isdef))
                    End If
                End If
            Next
            oquery = Nothing
            moc = Nothing
            mosearcher = Nothing
        Catch ex As Exception
            AddDebug("--> ERROR: Printer Listing failed : " & ex.Message, True)
        End Try
        Return t
    End Function


    ''' <summary>
    ''' Creates a Standard TCP/IP port named "IP_" plus the address, using raw printing on port
    ''' 9100, and skips creation when a port with that name already exists.
    ''' </summary>
    Public Sub CreateNewPrinterPort(ByVal IPPort As String)
        Dim PortName As String = "IP_" & IPPort
        'First Check if Port already exists
        Try
            Dim oquery As New ObjectQuery("SELECT * FROM Win32_TCPIPPrinterPort")
            Dim mosearcher As New ManagementObjectSearcher(oquery)
            Dim moc As ManagementObjectCollection = mosearcher.Get()
            For Each mo In moc
                If mo.Properties("Name").Value = PortName Then
                    AddDebug("Printer Port " & PortName & " Already Exists", True)
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            ' If the existence check fails, the error is logged and the code still goes on to try
            ' creating the port.
            AddDebug("--> ERROR: Checking for Printer Port " & PortName & " " & ex.Message, True)
        End Try
        Try
            Dim protocol As Integer = 1
            Dim Queue As String = "TempQueue"
            Dim SNMPEnabled As Boolean = False

            '  Compose the ManagementScope class object, which is used to connect to a WMI namespace
            Dim connectionOptions As ConnectionOptions = New ConnectionOptions()
            connectionOptions.Impersonation = ImpersonationLevel.Impersonate

            '  Specify the machine to work with and prepare management scope
            Dim objectScope As ManagementPath = New ManagementPath("\\" & MachineName & "\root\CIMV2")
            Dim objectPath As ManagementPath = New ManagementPath("Win32_TCPIPPrinterPort")

            '  Compose the ManagementScope class object
            Dim selectedManagementScope As ManagementScope = New ManagementScope(objectScope, connectionOptions)
            selectedManagementScope.Connect()
            '  Compose the ManagementClass class object
            Dim prnport As ManagementClass = New ManagementClass(selectedManagementScope, objectPath, New ObjectGetOptions())

            ' CreateInstance only builds the object in memory, and nothing is created on the
            ' machine until Put succeeds.
            Dim NewObj As ManagementObject = prnport.CreateInstance()
            NewObj.Properties("Name").Value = PortName
            NewObj.Properties("Protocol").Value = protocol
            NewObj.Properties("HostAddress").Value = IPPort

            ' With protocol fixed at 1 this branch always sets port 9100.
            If protocol = 1 Then
                NewObj.Properties("PortNumber").Value = "9100"
            ElseIf protocol = 2 Then
                NewObj.Properties("ByteCount").Value = SNMPEnabled
                NewObj.Properties("Queue").Value = Queue
            End If
            Try
                ' A failing Put is logged and ends the method, so the success message appears only
                ' after the port has been saved.
                NewObj.Put()
            Catch ex As Exception
                AddDebug("--> ERROR: '" & ex.Message & "' Creating Printer Port " & PortName, True)
                Exit Sub
            End Try
            AddDebug("Created New Printer Port " & PortName & " " & IPPort & " - OK", True)
        Catch ex As Exception
            AddDebug("--> ERROR: '" & ex.Message & "' Creating Printer Port " & PortName, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a List(Of String) of the Name values in list order, although the declaration has no
    ''' return type.
    ''' </summary>
    Private Function GetPrinterNames(ByVal temp As List(Of PrinterDetails))
        Dim ret As List(Of String) = New List(Of String)
        For Each p As PrinterDetails In temp
            ret.Add(p.Name)
        Next
        Return ret
    End Function

    Private Function GetPrinterDetails(ByVal temp As List(Of PrinterDetails))
        Dim ret As List(Of String) = New List(Of String)
        For Each p As PrinterDetails In temp
            ret.Add(p.Name & " (" & p.Port & ")")
        Next
        Return ret
    End Function

    ''' <summary>
    ''' True as soon as any entry is flagged default, and False for an empty list.
    ''' </summary>
    Private Function PrinterDefault(ByVal temp As List(Of PrinterDetails)) As Boolean
        Dim ret As Boolean = False
        For Each p As PrinterDetails In temp
            If p.isDefault Then
                ret = True
                Exit For
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Returns the name of the first entry flagged default, or an empty string when none is.
    ''' </summary>
    Private Function PrinterDefaultName(ByVal temp As List(Of PrinterDetails)) As String
        Dim ret As String = ""
        For Each p As PrinterDetails In temp
            If p.isDefault Then
                ret = p.Name
                Exit For
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Shows a text file line by line in the form's text area through AddText and copies each
    ''' non-blank line into the debug log. An option of "NOBLANKS", in any case, hides empty lines
    ''' from the display only.
    ''' </summary>
    Public Sub DisplayFile(ByVal strFileName As String, ByVal anoption As String)
        ' Prune is given the single and double quote characters, so a quoted path can be passed
        ' in.
        Dim fname As String = Prune(strFileName, "'""")
        Dim filedata As String = ""
        Dim fileEncoding As String = ""
        If My.Computer.FileSystem.FileExists(fname) Then
            fileEncoding = DetectEncoding(fname)
            Try
                If fileEncoding = "UTF-8" Or fileEncoding = "ASCII" Then
                    filedata = System.IO.File.ReadAllText(fname, System.Text.Encoding.UTF8)
                Else
                    filedata = System.IO.File.ReadAllText(fname, System.Text.Encoding.Unicode)
                End If
            Catch ex As Exception
                AddDebug("--> ERROR: " & ex.Message & " - FAILED", True)
            End Try
            If Len(filedata) > 0 Then
                ' Lines are split on Environment.NewLine, so a file using bare line feeds arrives
                ' as one long line.
                Dim fileLines() As String = Split(filedata, Environment.NewLine)
                For Each fileLine As String In fileLines
                    ' Removes every character outside the printable ASCII range from space to
                    ' tilde, so tabs and accented letters vanish, and a line made only of them
                    ' becomes blank.
                    fileLine = System.Text.RegularExpressions.Regex.Replace(fileLine, "[^ -~]", "")
                    If UCase(anoption) = "NOBLANKS" Then
                        If Trim(fileLine) <> "" Then
                            AddText(fileLine)
                        End If
                    Else
                        AddText(fileLine)
                    End If
                    ' The debug copy skips blank lines whatever the option says.
                    If Trim(fileLine) <> "" Then
                        AddDebug(fileLine, True)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when strFindText occurs in the file and stores its 1-based character position
    ''' in CheckFileCharPOS, which is reset to 0 first so a miss or a missing file leaves 0.
    ''' </summary>
    Public Function CheckFile(ByVal strFileName As String, ByVal strFindText As String) As Boolean
        Dim bReturn As Boolean = False
        Dim pos As Long
        Dim fileEncoding As String = ""
        Dim filedata As String = ""
        CheckFileCharPOS = 0
        If My.Computer.FileSystem.FileExists(strFileName) Then
            fileEncoding = DetectEncoding(strFileName)
            Try
                If fileEncoding = "UTF-8" Or fileEncoding = "ASCII" Then
                    filedata = System.IO.File.ReadAllText(strFileName, System.Text.Encoding.UTF8)
                Else
                    filedata = System.IO.File.ReadAllText(strFileName, System.Text.Encoding.Unicode)
                End If
            Catch ex As Exception
                AddDebug("--> ERROR: " & ex.Message & " - FAILED", True)
            End Try
            If Len(filedata) > 0 Then
                ' InStr with the default binary comparison is case-sensitive; for example,
                ' searching "abc" for "b" gives 2, and searching it for "B" gives 0.
                pos = InStr(1, filedata, strFindText)
                If pos > 0 Then
                    CheckFileCharPOS = pos
                    bReturn = True
                End If
            End If
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' The encoding a file read as fileEncoding is written back in: UTF-8 without a BOM, or UTF-16.
    ''' </summary>
    Private Function WriteEncoding(ByVal fileEncoding As String) As System.Text.Encoding
        ' Only the two labels that were read as UTF-8 are written back as UTF-8; every other
        ' label, including an empty one, gets UTF-16 to match the Unicode read in the callers.
        If fileEncoding = "UTF-8" Or fileEncoding = "ASCII" Then Return New System.Text.UTF8Encoding(False)
        Return System.Text.Encoding.Unicode
    End Function

    ''' <summary>
    ''' Inserts strAddText before or after each occurrence of strFindText and rewrites the file.
    ''' Action is "BEFORE" or "AFTER", optionally followed by a space and "FORCE". Without FORCE,
    ''' nothing is done when the file already contains strAddText, so repeated runs do not add it
    ''' again.
    ''' </summary>
    Public Function AddToFile(ByVal strFileName As String, ByVal strFindText As String, ByVal strAddText As String, ByVal Action As String) As Boolean
        Dim bReturn As Boolean = False
        Dim pos As Integer
        Dim addoptions As String = ""
        Dim strBefore As String
        Dim strAfter As String
        Dim StartPos As Integer = 1
        Dim fileEncoding As String = ""
        Dim filedata As String = ""
        Dim tmppos As Integer
        If My.Computer.FileSystem.FileExists(strFileName) Then
            fileEncoding = DetectEncoding(strFileName)
            Try
                If fileEncoding = "UTF-8" Or fileEncoding = "ASCII" Then
                    filedata = System.IO.File.ReadAllText(strFileName, System.Text.Encoding.UTF8)
                Else
                    filedata = System.IO.File.ReadAllText(strFileName, System.Text.Encoding.Unicode)
                End If
            Catch ex As Exception
                AddDebug("--> ERROR: " & ex.Message & " - FAILED", True)
            End Try
            ' Splits the option off Action, for example "after force" gives tmppos 6, addoptions
            ' "FORCE" and Action "after", which the later UCase match accepts.
            tmppos = InStr(Action, " ")
            If tmppos > 1 Then
                If tmppos < Len(Action) Then
                    addoptions = Trim(UCase(Mid(Action, tmppos + 1, Len(Action))))
                End If
                Action = Trim(Mid(Action, 1, tmppos - 1))
            End If
            If Len(filedata) > 0 Then
                pos = InStr(1, filedata, strAddText)
                If pos = 0 Or addoptions = "FORCE" Then
                    StartPos = 1
                    Do
                        ' Each search starts at StartPos, which moves past the last insertion so
                        ' the same occurrence is not found again.
                        pos = InStr(StartPos, filedata, strFindText)
                        If pos > 0 Then
                            strBefore = ""
                            strAfter = ""
                            Select Case UCase(Action)
                                Case "BEFORE"
                                    strBefore = Mid(filedata, 1, pos - 1)
                                    strAfter = Mid(filedata, pos, Len(filedata))
                                Case "AFTER"
                                    ' For AFTER the split point is just past the match; for
                                    ' example, in "x=1;y=2" with find ";" the text divides into
                                    ' "x=1;" and "y=2".
                                    strBefore = Mid(filedata, 1, pos + Len(strFindText) - 1)
                                    strAfter = Mid(filedata, pos + Len(strFindText), Len(filedata))
                            End Select
                            ' Both sides must be non-empty, so a match at the very start (BEFORE)
                            ' or very end (AFTER) of the file is skipped, and an unknown Action
                            ' leaves both empty and only advances.
                            If Len(strBefore) > 0 And Len(strAfter) > 0 And Len(strAddText) > 0 Then
                                filedata = (strBefore & strAddText & strAfter)
                                ' Continuing the example with add text "z", the data becomes
                                ' "x=1;zy=2" and the next search starts at 4 + 1 + 1 = 6.
                                StartPos = pos + Len(strAddText) + 1
                                bReturn = True
                            Else
                                StartPos = pos + 1
                            End If
                        End If
                    Loop Until pos = 0 Or StartPos >= Len(filedata)
                    ' The result reports that an insertion was made, not that the file was saved.
                    ' The file is written back in the encoding it was read with.
                    If bReturn Then
                        Try
                            System.IO.File.WriteAllText(strFileName, filedata, WriteEncoding(fileEncoding))
                        Catch ex As Exception
                            AddDebug("--> ERROR: " & ex.Message & " - FAILED", True)
                        End Try
                    End If
                End If
            Else
            End If
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Replaces every occurrence of strFindText with strReplaceText and rewrites the file when at
    ''' least one replacement was made. DetectEncoding and the read run without an existence check;
    ''' a read failure is logged and leaves the data empty, so the method returns False.
    ''' </summary>
    Public Function UpdateFile(ByVal strFileName As String, ByVal strFindText As String, ByVal strReplaceText As String) As Boolean
        Dim bReturn As Boolean = False
        Dim pos As Integer
        Dim StartPos As Integer = 1
        Dim strBefore As String
        Dim strAfter As String
        Dim fileEncoding As String = ""
        Dim filedata As String = ""
        fileEncoding = DetectEncoding(strFileName)

        Try
            If fileEncoding = "UTF-8" Or fileEncoding = "ASCII" Then
                filedata = System.IO.File.ReadAllText(strFileName, System.Text.Encoding.UTF8)
            Else
                filedata = System.IO.File.ReadAllText(strFileName, System.Text.Encoding.Unicode)
            End If
        Catch ex As Exception
            AddDebug("--> ERROR: " & ex.Message & " - FAILED", True)
        End Try
        If Len(filedata) > 0 Then
            Do
                pos = InStr(StartPos, filedata, strFindText)
                ' A match at position 1 is only stepped over, so text at the very start of the
                ' file is never replaced.
                If pos > 1 Then
                    strBefore = Mid(filedata, 1, pos - 1)
                    strAfter = Mid(filedata, pos + Len(strFindText), Len(filedata))
                    ' A match that ends the file, or an empty replacement, is also skipped, so
                    ' this method cannot delete text.
                    If Len(strBefore) > 0 And Len(strAfter) > 0 And Len(strReplaceText) > 0 Then
                        filedata = (strBefore & strReplaceText & strAfter)
                        ' For example, "aXb" with X replaced by "YY" becomes "aYYb" and StartPos
                        ' moves to 2 + 2 = 4, which equals the length and ends the loop.
                        StartPos = pos + Len(strReplaceText)
                        bReturn = True
                    Else
                        StartPos = pos + 1
                    End If
                ElseIf pos = 1 Then
                    StartPos = pos + 1
                End If
            Loop Until pos = 0 Or StartPos >= Len(filedata)
            If bReturn Then
                Try
                    ' The file is written back in the encoding it was read with: UTF-8 without a
                    ' BOM, or UTF-16.
                    System.IO.File.WriteAllText(strFileName, filedata, WriteEncoding(fileEncoding))
                Catch ex As Exception
                    AddDebug("--> ERROR: " & ex.Message & " - FAILED", True)
                End Try
            End If
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Copies a file to strNewFileName after passing its text through PartEnvVar, keeping the
    ''' source encoding. Returns True only when the new file was written; an empty or unreadable
    ''' source writes nothing.
    ''' </summary>
    Public Function UpdateAndCopyFile(ByVal strFileName As String, ByVal strNewFileName As String) As Boolean
        Dim bReturn As Boolean = False
        Dim fileEncoding As String = ""
        Dim filedata As String = ""
        fileEncoding = DetectEncoding(strFileName)
        Try
            If fileEncoding = "UTF-8" Or fileEncoding = "ASCII" Then
                filedata = System.IO.File.ReadAllText(strFileName, System.Text.Encoding.UTF8)
            Else
                filedata = System.IO.File.ReadAllText(strFileName, System.Text.Encoding.Unicode)
            End If
        Catch ex As Exception
            AddDebug("--> ERROR: " & ex.Message & " - FAILED", True)
        End Try
        If Len(filedata) > 0 Then
            filedata = PartEnvVar(filedata)
            Try
                System.IO.File.WriteAllText(strNewFileName, filedata, WriteEncoding(fileEncoding))
                bReturn = True
            Catch ex As Exception
                AddDebug("--> ERROR: " & ex.Message & " - FAILED", True)
            End Try
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Logs a failed command with its parameters in brackets, for example "COMMAND FAILED: copy (a)
    ''' (b) (c)".
    ''' </summary>
    Public Sub AddDebugCMD(ByVal P1 As String, ByVal P2 As String, ByVal P2e As String, ByVal P3 As String)
        AddDebug("COMMAND FAILED: " & P1 & " (" & P2 & ") (" & P2e & ") (" & P3 & ")", True)
    End Sub

    ''' <summary>
    ''' Refills envariable from a file with the lines that are longer than two characters and both
    ''' start and end with a percent sign, for example "%USERNAME%". A missing or empty file leaves
    ''' the current array unchanged.
    ''' </summary>
    Public Sub ReadVariables(ByVal strFileName As String)
        Dim ReadValue As String = ""
        Dim endchar As String
        Dim Marker As Integer
        Dim arr As Array
        Dim fileEncoding As String = ""
        If My.Computer.FileSystem.FileExists(strFileName) Then
            fileEncoding = DetectEncoding(strFileName)
            Try
                If fileEncoding = "UTF-8" Or fileEncoding = "ASCII" Then
                    ReadValue = System.IO.File.ReadAllText(strFileName, System.Text.Encoding.UTF8)
                Else
                    ReadValue = System.IO.File.ReadAllText(strFileName, System.Text.Encoding.Unicode)
                End If
            Catch ex As Exception
                ' Read errors go to PreDebugText rather than AddDebug, and the empty text that
                ' follows skips the parse.
                PreDebugText = PreDebugText & " ERROR: " + strFileName + " " & ex.Message & " - FAILED" & vbCrLf
            End Try
            Marker = 0
            If Len(ReadValue) > 0 Then
                ' Resets the array before filling it, so a file with no matching lines leaves a
                ' single empty slot, which CreateFullDebugFile then writes as one empty entry.
                ReDim envariable(0)
                arr = ReadValue.Split(vbCrLf)
                For Each element As String In arr
                    If Len(element) > 2 Then
                        ' A leading line-feed character is removed before the first and last
                        ' characters are compared.
                        If Mid(element, 1, 1) = vbLf Then
                            element = Mid(element, 2, Len(element))
                        End If
                        endchar = Mid(element, 1, 1)
                        ' Lines whose first and last characters match but are not "%" are ignored
                        ' by the Select.
                        If Mid(element, Len(element), 1) = endchar Then
                            Select Case endchar
                                Case "%"
                                    ReDim Preserve envariable(Marker)
                                    envariable(Marker) = element
                                    Marker = Marker + 1
                            End Select
                        End If
                    End If
                Next
            End If
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Counts exact, case-sensitive matches of ch, for example "a,b,c" with "," gives 2.
    ''' </summary>
    Public Function CountCharacter(ByVal value As String, ByVal ch As Char) As Integer
        Dim MyCount As Integer = 0
        For Each c As Char In value
            If c = ch Then MyCount += 1
        Next
        Return MyCount
    End Function

    ''' <summary>
    ''' Returns the file size in bytes, or -1 when FileLen fails, for example on a missing file,
    ''' which keeps that case apart from an empty file that gives 0.
    ''' </summary>
    Public Function CheckFileLength(ByVal strFileName As String) As Long
        Dim fileLength As Long = -1
        Try
            'Try and get the filelength
            fileLength = FileLen(strFileName)
        Catch
        End Try
        Return fileLength
    End Function
End Class
