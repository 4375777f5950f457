' Stands in for System.Management (WMI) of the .NET Framework, whose Mono build throws
' NotImplementedException. Only the members that GetAllPrinters and CreateNewPrinterPort call,
' with the framework's signatures. The instances of a class are the lines of
' %windir%\system32\wbem\<Class>.txt: name=value pairs split by tabs, \ tab CR LF written as
' \\ \t \r \n; True and False read back as Boolean, any other value as text. Property names
' ignore case, as WMI's do. Only this machine's root\cimv2 is there.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Stores WMI instances as text. ManagementObjectSearcher.Get and ManagementObject.Put both go
''' through Store, which finds the class file without regard to case (creating the wbem folder if
''' needed) and parses or formats its lines. ManagementClass takes its class name from the path, and
''' CreateInstance passes that name to each new object, so Put can reload the file, drop the
''' instance with the same Name and append itself.
''' </summary>
Public Enum ImpersonationLevel
    [Default] = 0
    Anonymous = 1
    Identify = 2
    Impersonate = 3
    [Delegate] = 4
End Enum

Public Class ConnectionOptions
    Public Property Impersonation As ImpersonationLevel
End Class

Public Class ObjectGetOptions
End Class

Public Class ObjectQuery
    Friend QueryString As String
    Public Sub New(ByVal query As String)
        QueryString = query
    End Sub
End Class

Public Class ManagementPath
    Friend Path As String
    Public Sub New(ByVal path As String)
        Me.Path = path
    End Sub
End Class

Public Class ManagementScope
    Dim Path As ManagementPath
    Public Sub New(ByVal path As ManagementPath, ByVal options As ConnectionOptions)
        Me.Path = path
    End Sub
    ' \\server\root\cimv2 or root\cimv2; the server must be this machine (no remote WMI here).
    Public Sub Connect()
        Dim p As String = Replace(Path.Path, "/", "\")
        Dim server As String = "."
        If Mid(p, 1, 2) = "\\" Then
            Dim i As Integer = InStr(3, p & "\", "\")
            server = Mid(p, 3, i - 3)
            p = Mid(p, i + 1)
        End If
        If server <> "." And UCase(server) <> "LOCALHOST" And UCase(server) <> UCase(Environment.MachineName) Then
            ' Both failures here are plain Exceptions, where the framework raises a COMException
            ' for an unreachable server and a ManagementException for a bad namespace.
            Throw New Exception("The RPC server is unavailable.")
        End If
        If UCase(p) <> "ROOT\CIMV2" Then Throw New Exception("Invalid namespace")
    End Sub
End Class

Public Class PropertyData
    Friend Name As String
    Public Property Value As Object
End Class

Public Class PropertyDataCollection
    Friend List As New List(Of PropertyData)
    ''' <summary>
    ''' An unknown property name adds an empty property instead of failing, unlike the framework,
    ''' which throws a ManagementException (Not found).
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyData
        Get
            For Each p As PropertyData In List
                If UCase(p.Name) = UCase(propertyName) Then Return p
            Next
            Dim n As New PropertyData With {.Name = propertyName}
            List.Add(n)
            Return n
        End Get
    End Property
End Class

Public Class ManagementBaseObject
    Friend ClassName As String
    Dim Props As New PropertyDataCollection
    Public ReadOnly Property Properties As PropertyDataCollection
        Get
            Return Props
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            Return Props(propertyName).Value
        End Get
    End Property
    Public Function GetPropertyValue(ByVal propertyName As String) As Object
        Return Props(propertyName).Value
    End Function
End Class

Public Class ManagementObject
    Inherits ManagementBaseObject
    ' Adds the instance to its class's file, in place of the one with the same Name.
    Public Function Put() As ManagementPath
        Dim name As String = CStr(Properties("Name").Value)
        Dim lines As New List(Of String)
        For Each o As ManagementObject In Store.Load(ClassName)
            If UCase(CStr(o.Properties("Name").Value)) <> UCase(name) Then lines.Add(Store.Format(o))
        Next
        lines.Add(Store.Format(Me))
        File.WriteAllLines(Store.FileName(ClassName), lines)
        Return New ManagementPath("\\" & Environment.MachineName & "\root\cimv2:" & ClassName & ".Name=""" & name & """")
    End Function
End Class

Public Class ManagementClass
    Inherits ManagementObject
    Public Sub New(ByVal scope As ManagementScope, ByVal path As ManagementPath, ByVal options As ObjectGetOptions)
        ClassName = Regex.Replace(path.Path, "^.*:|\..*$", "")
    End Sub
    Public Function CreateInstance() As ManagementObject
        Return New ManagementObject With {.ClassName = ClassName}
    End Function
End Class

Public Class ManagementObjectSearcher
    Dim Query As ObjectQuery
    Public Sub New(ByVal query As ObjectQuery)
        Me.Query = query
    End Sub
    ' Understands "SELECT * FROM Class" only.
    Public Function [Get]() As ManagementObjectCollection
        Dim m As Match = Regex.Match(Query.QueryString, "^\s*select\s+\*\s+from\s+(\w+)\s*$", RegexOptions.IgnoreCase)
        If Not m.Success Then Throw New Exception("Invalid query")
        Return New ManagementObjectCollection(Store.Load(m.Groups(1).Value))
    End Function
End Class

Public Class ManagementObjectCollection
    Implements IEnumerable
    Dim Items As List(Of ManagementObject)
    Friend Sub New(ByVal items As List(Of ManagementObject))
        Me.Items = items
    End Sub
    Public Function GetEnumerator() As ManagementObjectEnumerator
        Return New ManagementObjectEnumerator With {.Items = Items}
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Class ManagementObjectEnumerator
        Implements IEnumerator, IDisposable
        Friend Items As List(Of ManagementObject)
        Dim Index As Integer = -1
        Public ReadOnly Property Current As ManagementBaseObject
            Get
                Return Items(Index)
            End Get
        End Property
        Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
            Get
                Return Items(Index)
            End Get
        End Property
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Index = Index + 1
            Return Index < Items.Count
        End Function
        Public Sub Reset() Implements IEnumerator.Reset
            Index = -1
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Class

Friend Module Store
    Function FileName(ByVal cls As String) As String
        Dim windir As String = Environment.GetEnvironmentVariable("windir")
        If Len(windir) = 0 Or Len(cls) = 0 Then Throw New Exception("Invalid class")
        Dim folder As String = Path.Combine(windir, "system32", "wbem")
        Directory.CreateDirectory(folder)
        For Each f As String In Directory.GetFiles(folder, "*.txt")
            If UCase(Path.GetFileName(f)) = UCase(cls & ".txt") Then Return f ' class names ignore case
        Next
        Return Path.Combine(folder, cls & ".txt")
    End Function

    Function Load(ByVal cls As String) As List(Of ManagementObject)
        Dim ret As New List(Of ManagementObject)
        If File.Exists(FileName(cls)) Then
            For Each line As String In File.ReadAllLines(FileName(cls))
                If Trim(line) = "" Then Continue For
                Dim o As New ManagementObject With {.ClassName = cls}
                For Each pair As String In Split(line, vbTab)
                    Dim i As Integer = InStr(pair, "=")
                    If i = 0 Then Continue For
                    Dim v As String = Regex.Replace(Mid(pair, i + 1), "\\(.)", AddressOf Unescape)
                    o.Properties(Mid(pair, 1, i - 1)).Value = If(v = "True" Or v = "False", CObj(CBool(v)), v)
                Next
                ret.Add(o)
            Next
        End If
        Return ret
    End Function

    Function Unescape(ByVal m As Match) As String
        Select Case m.Groups(1).Value
            Case "t" : Return vbTab
            Case "r" : Return vbCr
            Case "n" : Return vbLf
        End Select
        Return m.Groups(1).Value
    End Function

    Function Format(ByVal o As ManagementBaseObject) As String
        Dim line As String = ""
        For Each p As PropertyData In o.Properties.List
            If p.Value Is Nothing Then Continue For
            Dim v As String = Replace(Replace(Replace(Replace(CStr(p.Value), "\", "\\"), vbTab, "\t"), vbCr, "\r"), vbLf, "\n")
            line = line & If(line = "", "", vbTab) & p.Name & "=" & v
        Next
        Return line
    End Function
End Module
