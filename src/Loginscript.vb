' Sets up a login-script window. Load reads case-insensitive command-line switches first, then the
' configuration file, and only then settles the log file path, starts the timer, collects group
' memberships and printers, and lays out the three text boxes. Most fields hold state shared with
' the rest of the class, such as paths, timeouts, parsed script parts, database settings and IF
' state. Load fills in the run settings before the timer's first tick.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Text.RegularExpressions

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Loginscript
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Load splits this string to show only its first two numeric parts.
    ''' </summary>
    Dim AppVersion As String = My.Application.Info.Version.ToString 'get application version
    ''' <summary>
    ''' The WinNT provider expects DOMAIN/user, so the backslash from the account name is turned
    ''' into a slash. The directory lookup of FullName happens in Load, even with the nodomain
    ''' switch; when the directory can't be reached, FullName stays empty.
    ''' </summary>
    Dim DomainUser As String = WindowsIdentity.GetCurrent().Name.Replace("\", "/")
    ''' <summary>
    ''' Built when the form is created, but queried only in Load.
    ''' </summary>
    Dim ADEntry As New DirectoryServices.DirectoryEntry("WinNT://" & DomainUser)
    Dim FullName As String = ""
    Dim DomainName As String = UCase(System.Environment.UserDomainName)
    Dim MachineName As String = UCase(System.Environment.MachineName)
    Dim CurrentPath As String = My.Computer.FileSystem.CurrentDirectory
    ''' <summary>
    ''' The two-digit 24-hour text goes through Val, so "09" becomes 9; the range is 0 to 23.
    ''' </summary>
    Dim currentHour As Integer = Val(System.DateTime.Now.ToString("HH"))
    Dim Greeting As String
    Dim DebugFile As Boolean = False
    Dim TestExists As Integer = 0
    Dim file As Object
    Dim filesize As Long
    Dim prevfilesize As Long
    Dim foldersize As Long
    Dim prevfoldersize As Long
    Dim downloadssize As Long
    Dim documentssize As Long
    Dim picturessize As Long
    Dim desktopsize As Long
    Dim recyclesize As Long
    Dim folderName As String
    Dim Drive As String
    Dim ProgramName As String = Application.ExecutablePath
    ''' <summary>
    ''' If USERFOLDER is not set, the concatenation leaves just "\Documents". Load checks for that
    ''' value and replaces it.
    ''' </summary>
    Dim DefaultLogfilePath As String = Environment.GetEnvironmentVariable("USERFOLDER") & "\Documents"
    Dim logfilepath As String = DefaultLogfilePath
    ''' <summary>
    ''' Keeps the executable's folder and base name, so C:\Tools\Login.exe gives C:\Tools\Login.cfg.
    ''' The ini and env file names below are built the same way.
    ''' </summary>
    Dim cfgFile As String = ProgramName.Replace(".exe", ".cfg")
    Dim LogFile As String
    Dim UserGroup As List(Of String)
    Dim OUGroup As List(Of String)
    Dim userisadmin As Boolean = False
    ''' <summary>
    ''' In milliseconds, so 30000 is 30 seconds. A numeric command-line argument above 1000
    ''' overrides it, and Load uses it as Timer1's interval.
    ''' </summary>
    Dim timeout As Integer = 30000
    ''' <summary>
    ''' A VB array bound is the upper index, so envariable holds 11 slots (0 to 10). The next three
    ''' arrays hold 12, 20 and 6.
    ''' </summary>
    Dim envariable(10) As String
    Dim dbvariable(11) As String
    Dim pvariable(19) As String
    Dim uservar(5) As String
    Dim curdir As String = My.Computer.FileSystem.CurrentDirectory
    Dim success As Boolean
    ''' <summary>
    ''' For example, "C:" and "\Users\a" give "C:\Users\a". Load uses this as the fallback base for
    ''' the log folder.
    ''' </summary>
    Dim DefaultUserPath As String = Environment.GetEnvironmentVariable("HOMEDRIVE") & Environment.GetEnvironmentVariable("HOMEPATH")
    Dim FileName As String
    Dim LineNumber As Integer
    Dim MaxLineNumber As Integer = 999
    Dim PrevLineNumber As Integer
    Dim aPart As String
    Dim Part1, Part2, Part2e, Part3, PartX As String
    Dim TestText As String
    Dim Part2notrim As String
    Dim argsplit() As String
    Dim MAXargsplit As Integer
    Dim DatabaseServer As String
    Dim DatabaseName As String
    Dim DatabaseTable As String
    Dim DatabaseUsername As String
    Dim DatabasePassword As String
    Dim DatabaseType As String
    Dim DatabaseColumn() As String
    Dim DatabaseValue() As String
    Dim DatabaseSelectResult As String
    Dim HideApp As Boolean = False
    Dim FullDebug As Boolean = False
    Dim inifile As String = ProgramName.Replace(".exe", ".ini")
    Dim envfile As String = ProgramName.Replace(".exe", ".env")
    Dim dateFromString As Date
    Dim DateString As String
    Private Const LoginBorder As Integer = 5
    Dim tmpString As String
    Dim Useridle As String = "0"
    Dim PreviousPart2 As String
    Dim PreviousResult As String
    Dim CachedLog As String
    Dim MaxPart1Length As Integer = 20
    Dim CurrentCommand As String
    Dim PreviousCommand As String
    Dim FileSizeExclude As String = ""
    Dim FolderSizeExclude As String = ".pst"
    Dim IncreasedTimeout As String = "3"
    Dim Outcome As String = ""
    Dim EndScript As Boolean = False
    Dim CheckFileCharPOS As Long
    Dim IFEnabled As Boolean = False
    Dim IFEvaluation As String = ""
    Dim IFObject As String = ""
    Dim IFValue As String = ""
    Dim IFType As String = ""
    Dim IFResult As Boolean = False
    Dim CurrentMD5Hash As String = ""
    Dim LDAPDN As String = ""
    Dim CurrentFile As String = ""
    Dim CurrentFolder As String = ""
    Dim EnableLongTimeFunction As Boolean = False
    Dim TimerRetries As Integer = 0
    Dim noDomain As Boolean = False
    Dim Encoding As String = ""
    Dim PreDebugText As String = ""
    Dim ReadEncoding As System.Text.Encoding = New System.Text.ASCIIEncoding
    Dim lastIfline As String = ""
    Dim checkAdmin As Boolean = True
    Dim LastMD5Hash As String = ""


    ''' <summary>
    ''' ANSI shell entry point that fills the structure with the size and item count of a drive's
    ''' recycle bin.
    ''' </summary>
    Private Declare Ansi Function SHQueryRecycleBin Lib "shell32.dll" Alias "SHQueryRecycleBinA" (ByVal pszRootPath As String, ByRef pSHQueryRBInfo As SHQUERYRBINFO) As Long
    ''' <summary>
    ''' Bit flags that can be combined with Or to empty the recycle bin without a prompt, progress
    ''' window or sound.
    ''' </summary>
    Private Const SHERB_NOCONFIRMATION As Long = &H1
    Private Const SHERB_NOPROGRESSUI As Long = &H2
    Private Const SHERB_NOSOUND As Long = &H4
    Private Const Whitelist = "1234567890qwertyuiopasdfghjklzxcvbnmQWERTYUIOPASDFGHJKLZXCVBNM `~!@#$%^&*()_-=+[]{};:""'|\<>?/ –"
    Public Const CCHDEVICENAME = 32
    Public Const CCHFORMNAME = 32
    Dim Printers As List(Of PrinterDetails)

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ScriptText As System.Windows.Forms.TextBox
    Friend WithEvents Heading As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Version As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Level 2 means the PRINTER_INFO_2 layout. The returned handle is IntPtr.Zero on failure, and
    ''' with SetLastError the cause can be read through Marshal.GetLastWin32Error. A valid handle is
    ''' released with ClosePrinter.
    ''' </summary>
    <DllImport("winspool.drv", EntryPoint:="AddPrinterA", CharSet:=CharSet.Ansi, SetLastError:=True, exactspelling:=True)>
    Private Shared Function AddPrinter(ByVal pName As IntPtr, ByVal Level As Int32, ByRef pPrinter As PRINTER_INFO_2) As IntPtr
    End Function


    <DllImport("winspool.drv", EntryPoint:="ClosePrinter", CharSet:=CharSet.Ansi, SetLastError:=True, exactspelling:=True)>
    Private Shared Function ClosePrinter(ByVal hPrinter As IntPtr) As Int32
    End Function

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Loginscript_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim o() As String
        Try
            FullName = ADEntry.Properties("FullName").Value
        Catch
        End Try
        ' Switches may come in any order. If more than one numeric argument qualifies, the last
        ' one sets the timeout.
        For Each v As String In My.Application.CommandLineArgs
            If LCase(v) = "hide" Then
                ' Hides the window and pumps messages at once, so it does not flash before the
                ' layout code runs.
                Me.Hide()
                Me.Visible = False
                Application.DoEvents()
                HideApp = True
            End If
            If LCase(v) = "nodomain" Then noDomain = True
            If LCase(v) = "debug" Then FullDebug = True
            If LCase(v) = "noadmin" Then checkAdmin = False
            If IsNumeric(v) Then
                ' "60000" sets 60 seconds, while "500" is ignored and the 30000 default stays.
                If Val(v) > 1000 Then timeout = CInt(Val(v))
            End If
        Next
        ' Runs after the switches are parsed, and the fallback check below sees whatever log path
        ' is in place once the file has been read.
        ReadCFGFile(cfgFile)
        ' With USERFOLDER unset and no other path set, the log moves to
        ' HOMEDRIVE/HOMEPATH\Documents. The change is noted in PreDebugText.
        If logfilepath = "\Documents" Then
            logfilepath = DefaultUserPath & "\Documents"
            PreDebugText = PreDebugText & "Default Logfile path is not found - Changing Log File Path to " & logfilepath & vbCrLf
        End If
        ' For example, logfilepath D:\Logs and program C:\Tools\Login.exe give D:\Logs\Login.log.
        LogFile = logfilepath & "\" & Path.GetFileName(ProgramName).Replace(".exe", ".log")
        ' Started before the group and printer lookups, so their time counts toward the first
        ' interval.
        Timer1.Interval = timeout
        Timer1.Start()
        If Not noDomain Then
            UserGroup = GetGroups(UCase(System.Environment.UserName))
        Else
            ' An empty list keeps the Contains test below working, and it leaves userisadmin
            ' False.
            UserGroup = New List(Of String)
        End If
        Printers = GetAllPrinters()
        ' Skipped on one named computer or with the noadmin switch. Contains is case-sensitive, so
        ' a group entry must exactly equal the lower-cased text "domain\domain admins".
        If UCase(System.Environment.GetEnvironmentVariable("COMPUTERNAME")) <> "EXAMPLE-PC01" And checkAdmin Then
            If UserGroup.Contains(LCase(DomainName & "\Domain Admins")) Then userisadmin = True
        End If
        Heading.AutoSize = False
        Heading.Height = 25
        Heading.Left = LoginBorder
        Heading.Top = LoginBorder
        ' There is a LoginBorder margin on each side, so the width is reduced by two of them.
        Heading.Width = Me.Width - 2 * LoginBorder
        Heading.Enabled = False
        ScriptText.Left = LoginBorder
        ScriptText.Top = LoginBorder + Heading.Height
        ' Height 400 gives 400 - 10 - 25 = 365, with the top at 5 + 25 = 30, so the text box fills
        ' the space below the heading.
        ScriptText.Height = Me.Height - 2 * LoginBorder - Heading.Height
        ScriptText.Width = Me.Width - 2 * LoginBorder
        ScriptText.Enabled = False
        o = Regex.Split(AppVersion, "(\d+\.\d+)")
        If o.Count() > 1 Then
            Version.Text = "Version " & o(1) & " "
        Else
            Version.Text = "Version 1.0 "
        End If
        Version.Height = 10
        ' Places the version box in the bottom-right corner inside ScriptText, one pixel above its
        ' lower edge.
        Version.Top = ScriptText.Top + ScriptText.Height - Version.Height - 1
        Version.Left = ScriptText.Left + ScriptText.Width - Version.Width
        Version.Enabled = False
    End Sub
End Class
