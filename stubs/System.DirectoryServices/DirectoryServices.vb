' Stand-in for System.DirectoryServices, for running Loginscript under Mono.
' Mono's DirectoryEntry refuses the WinNT:// provider, and the form's field initializer looks the
' user up with it (New DirectoryEntry("WinNT://" & DomainUser)), so without this the window is
' never made. Placed beside Loginscript.exe, this assembly is loaded in place of Mono's own.
' Only the members the program calls, with the framework's signatures:
' - WinNT://[domain/]user: the local account from this machine's account database, /etc/passwd.
'   Name is the account name; Properties("FullName") is the comment (GECOS) field up to its
'   first comma, which may be empty. An unknown account fails to bind (COMException).
' - LDAP:// paths: there is no domain controller here, so binding fails as on a machine outside
'   a domain: Properties, Name and DirectorySearcher.FindAll throw COMException.
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices

Namespace System.DirectoryServices

    Public Class DirectoryEntry
        Inherits Component

        Private Const PasswdFile As String = "/etc/passwd"
        Private ReadOnly entryPath As String
        Private entryName As String
        Private entryProperties As PropertyCollection

        Public Sub New(path As String)
            entryPath = If(path, "")
        End Sub

        Friend ReadOnly Property Path As String
            Get
                Return entryPath
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Bind()
                Return entryName
            End Get
        End Property

        Public ReadOnly Property Properties As PropertyCollection
            Get
                Bind()
                Return entryProperties
            End Get
        End Property

        ''' <summary>Binds on first use, as the framework does; throws when the object can't be found.</summary>
        Friend Sub Bind()
            If entryProperties IsNot Nothing Then Return
            If entryPath.StartsWith("WinNT:", StringComparison.OrdinalIgnoreCase) Then
                BindLocalUser(entryPath.Substring(6).TrimStart("/"c))
            ElseIf entryPath.StartsWith("LDAP:", StringComparison.OrdinalIgnoreCase) Then
                Throw New COMException("The specified domain either does not exist or could not be contacted.", &H8007054B)
            Else
                Throw New COMException("Unknown error (0x80005000)", &H80005000)
            End If
        End Sub

        ''' <summary>rest is [domain/][machine/]user[,class]; the last part is the account.</summary>
        Private Sub BindLocalUser(rest As String)
            Dim comma As Integer = rest.IndexOf(","c)
            If comma >= 0 Then rest = rest.Substring(0, comma)
            Dim user As String = rest.Substring(rest.LastIndexOf("/"c) + 1)
            Dim found As String() = Nothing
            If user <> "" AndAlso File.Exists(PasswdFile) Then
                For Each line As String In File.ReadAllLines(PasswdFile)
                    Dim fields As String() = line.Split(":"c)
                    If fields.Length < 5 Then Continue For
                    If fields(0) = user Then
                        found = fields
                        Exit For
                    End If
                    ' Windows account names ignore case; an exact match still wins.
                    If found Is Nothing AndAlso String.Equals(fields(0), user, StringComparison.OrdinalIgnoreCase) Then found = fields
                Next
            End If
            If found Is Nothing Then
                Throw New COMException("The user name could not be found.", &H800708AD)
            End If
            entryName = found(0)
            entryProperties = New PropertyCollection()
            entryProperties("Name").Add(found(0))
            entryProperties("FullName").Add(found(4).Split(","c)(0))
        End Sub
    End Class

    Public Class PropertyCollection
        Private ReadOnly values As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New()
        End Sub

        ''' <summary>A property the entry doesn't have gives an empty collection, whose Value is Nothing.</summary>
        Default Public ReadOnly Property Item(propertyName As String) As PropertyValueCollection
            Get
                Dim result As PropertyValueCollection = Nothing
                If Not values.TryGetValue(propertyName, result) Then
                    result = New PropertyValueCollection()
                    values(propertyName) = result
                End If
                Return result
            End Get
        End Property
    End Class

    Public Class PropertyValueCollection
        Inherits CollectionBase

        Friend Sub New()
        End Sub

        Friend Sub Add(value As Object)
            InnerList.Add(value)
        End Sub

        ''' <summary>Nothing when empty, the value when single, else all values as an array.</summary>
        Public ReadOnly Property Value As Object
            Get
                If Count = 0 Then Return Nothing
                If Count = 1 Then Return InnerList(0)
                Return InnerList.ToArray()
            End Get
        End Property
    End Class

    Public Class DirectorySearcher
        Inherits Component

        Private ReadOnly root As DirectoryEntry

        Public Sub New(searchRoot As DirectoryEntry)
            root = searchRoot
        End Sub

        Public Property Filter As String = "(objectClass=*)"

        ''' <summary>Binds the search root first, so an LDAP search fails here as it does off a domain.</summary>
        Public Function FindAll() As SearchResultCollection
            If root Is Nothing Then Throw New COMException("The specified domain either does not exist or could not be contacted.", &H8007054B)
            root.Bind()
            Throw New NotSupportedException("The provider does not support searching and cannot search " & root.Path & ".")
        End Function
    End Class

    Public Class SearchResultCollection
        Inherits MarshalByRefObject
        Implements IEnumerable, IDisposable

        Private ReadOnly results As New List(Of SearchResult)

        Friend Sub New()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return results.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SearchResult
        Private ReadOnly resultPath As String

        Friend Sub New(path As String)
            resultPath = path
        End Sub

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return New DirectoryEntry(resultPath)
        End Function
    End Class

End Namespace
