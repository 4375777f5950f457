' Evaluates the condition of a login script IF statement and provides the string helpers it relies
' on. EvaluateIf splits the statement into tokens with GetArgument and expands the object and
' value with PartEnvVar. From the object it decides whether the test concerns a folder, a file,
' the recycle bin, user group membership, quoted text or a number, and records that choice in
' IFType. A single Select Case then applies the comparison operator, sending sizes and plain
' values to ifcompare. The parts and the result live in class fields (IFObject, IFEvaluation,
' IFValue, IFType, IFResult, IFEnabled, filesize, foldersize, OUGroup), so each call overwrites
' whatever the previous one left there.
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Security.AccessControl
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32.TaskScheduler
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Partial Public Class Loginscript
    Inherits Form

    'folder functions



#Region "IF functions"

    'IF statement enabler
    'Interprets the syntaxis in the if command

    Public Function EvaluateIf(ifstatement As String) As Boolean
        Dim ifgroup As String
        Dim bundlefolder As Boolean = False

        ' Both flags are reset first, so a statement that matches no branch returns False and
        ' leaves IFEnabled off.
        IFEnabled = False
        IFResult = False

        ' Arguments are counted from 1 after GetArgument drops the single-space pieces, so in x =
        ' 5 then the object is x, the operator is = and the value is 5, and the fourth token
        ' decides IFEnabled.
        IFObject = GetArgument(ifstatement, " ", 1)
        IFEvaluation = GetArgument(ifstatement, " ", 2)
        IFValue = GetArgument(ifstatement, " ", 3)
        IFType = "anything"

        ' Only a fourth token of THEN (in any case) or { turns IFEnabled on; the result is
        ' computed either way.
        If UCase(GetArgument(ifstatement, " ", 4)) = "THEN" Then IFEnabled = True
        If UCase(GetArgument(ifstatement, " ", 4)) = "{" Then IFEnabled = True

        'basic construction is if exists then, so there needs to be something to check and if it already exists
        If Len(IFObject) > 0 And Len(IFEvaluation) > 0 Then

            'translating the parts into their parameters
            IFObject = PartEnvVar(IFObject)
            IFValue = PartEnvVar(IFValue)

            ' The operators true, false and includes skip every branch, so for them the function
            ' returns False.
            If LCase(IFEvaluation) <> "true" And LCase(IFEvaluation) <> "false" And LCase(IFEvaluation) <> "includes" Then

                ' A dot exactly five characters from the end, as in data.json (length 9, dot at
                ' position 5), makes the object be treated as a path even without a backslash.
                If Len(IFObject) > 4 Then
                    If Mid(IFObject, Len(IFObject) - 4, 1) = "." Then
                        bundlefolder = True
                    End If
                End If

                ' A path that is neither a folder nor a file leaves IFType as anything, so a
                ' comparison operator then falls through to ifcompare on the raw path text.
                If InStr(IFObject, "\") > 0 Or bundlefolder Then

                    ' Quotes are removed only when one pair encloses the whole string, before the
                    ' file system is queried.
                    IFObject = Prune(IFObject, Chr(34) + Chr(39))

                    'wilcard filled filenames cannot be checked here
                    If My.Computer.FileSystem.DirectoryExists(IFObject) Then

                        ' exists sets the result directly; any operator other than contains
                        ' measures the folder with GetDirectorySize, excluding FolderSizeExclude,
                        ' and leaves the comparison to the Select Case below.
                        If LCase(IFEvaluation) = "exists" Then
                            IFType = "folderexists"
                            IFResult = True
                        ElseIf LCase(IFEvaluation) = "contains" Then
                            'folder contains which is not existant in the loginscripts
                        Else
                            'check folder size
                            foldersize = GetDirectorySize(IFObject, FolderSizeExclude, True)
                            IFType = "foldersize"
                        End If
                        'file
                    ElseIf My.Computer.FileSystem.FileExists(IFObject) Then

                        ' exists and exist both mark the file present; contains, contain and ~
                        ' search the file through CheckFile, and the not-contain forms pass that
                        ' outcome through Opposite.
                        If LCase(IFEvaluation) = "exists" Or LCase(IFEvaluation) = "exist" Then
                            IFType = "fileexists"
                            IFResult = True
                        ElseIf LCase(IFEvaluation) = "contains" Or IFEvaluation = "~" Or LCase(IFEvaluation) = "contain" Then
                            IFResult = CheckFile(IFObject, IFValue)
                            IFType = "filecontains"

                        ElseIf LCase(IFEvaluation) = "doesnotcontain" Or IFEvaluation = "!~" Or LCase(IFEvaluation) = "notcontains" Or LCase(IFEvaluation) = "notcontain" Then
                            IFResult = CheckFile(IFObject, IFValue)
                            IFResult = Opposite(IFResult, True, False)
                            IFType = "filenotcontain"
                        Else
                            ' Any other operator takes the file length, so the size comparisons
                            ' below use filesize in place of the path.
                            filesize = CheckFileLength(IFObject)
                            IFType = "filesize"
                        End If
                    End If

                Else
                    ' recyclebin is a reserved object name, and its size is compared exactly like
                    ' a folder's.
                    If LCase(IFObject) = "recyclebin" Then
                        foldersize = GetRecycleBinSize()
                        IFType = "foldersize"

                    ElseIf LCase(IFObject) = "user" Then

                        'OU or domain check
                        If InStr(IFValue, "OU=") Or InStr(IFValue, "OU =") Or InStr(IFValue, "DC =") Or InStr(IFValue, "DC=") Then

                            ' A value naming an OU or DC is expanded by GetOUGroups into group
                            ' names; membership in any one of them counts, looked up in UserGroup
                            ' as a lowercase domain\group key.
                            OUGroup = GetOUGroups(IFValue)

                            If LCase(IFEvaluation) = "notin" Then
                                For Each ifgroup In OUGroup
                                    If UserGroup.Contains(LCase(DomainName) + "\" + LCase(ifgroup)) Then
                                        IFResult = True
                                        Exit For
                                    End If
                                Next
                                ' notin reuses the same membership scan and then hands the outcome
                                ' to Opposite.
                                IFResult = Opposite(IFResult, True, False)
                                IFType = "notinougroup"

                            ElseIf LCase(IFEvaluation) = "in" Then
                                For Each ifgroup In OUGroup
                                    If UserGroup.Contains(LCase(DomainName) + "\" + LCase(ifgroup)) Then
                                        IFResult = True
                                        Exit For
                                    End If
                                Next
                                IFType = "inougroup"
                            End If
                        Else
                            ' Without OU or DC in the value, it is taken as a single group name
                            ' under DomainName.
                            If LCase(IFEvaluation) = "notin" Then
                                If UserGroup.Contains(LCase(DomainName) + "\" + LCase(IFValue)) Then
                                    IFResult = True
                                End If
                                IFResult = Opposite(IFResult, True, False)
                                IFType = "notinadgroup"
                            ElseIf LCase(IFEvaluation) = "in" Then
                                If UserGroup.Contains(LCase(DomainName) + "\" + LCase(IFValue)) Then
                                    IFResult = True
                                End If
                                IFType = "inadgroup"
                            End If
                        End If
                    Else
                        ' Any other object is compared as text when either side still holds a
                        ' double quote, and otherwise as a number through ifcompare.
                        If InStr(IFValue, Chr(34)) > 0 Or InStr(IFObject, Chr(34)) > 0 Then
                            IFType = "text"
                        Else
                            IFType = "number"
                        End If
                    End If
                End If

                ' Operators such as exists, contains, in or notin match no Case here, so the
                ' results set above are kept as they are.
                Select Case Trim(IFEvaluation)
                    Case "="
                        ' Sizes computed above replace the object on the left; text equality is a
                        ' direct string compare, and everything else goes to ifcompare.
                        If IFType = "filesize" Then
                            IFResult = ifcompare(filesize, IFValue, "=")

                        ElseIf IFType = "foldersize" Then
                            IFResult = ifcompare(foldersize, IFValue, "=")
                        ElseIf IFType = "text" Then
                            If IFObject = IFValue Then
                                IFResult = True
                            End If
                        Else
                            IFResult = ifcompare(IFObject, IFValue, "=")
                        End If

                    Case ">"
                        If IFType = "filesize" Then
                            IFResult = ifcompare(filesize, IFValue, ">")
                        ElseIf IFType = "foldersize" Then
                            IFResult = ifcompare(foldersize, IFValue, ">")
                        Else
                            IFResult = ifcompare(IFObject, IFValue, ">")
                        End If

                    Case "<"
                        If IFType = "filesize" Then
                            IFResult = ifcompare(filesize, IFValue, "<")
                        ElseIf IFType = "foldersize" Then
                            IFResult = ifcompare(foldersize, IFValue, "<")
                        Else
                            IFResult = ifcompare(IFObject, IFValue, "<")
                        End If

                    Case "<="
                        If IFType = "filesize" Then
                            IFResult = ifcompare(filesize, IFValue, "<=")
                        ElseIf IFType = "foldersize" Then
                            IFResult = ifcompare(foldersize, IFValue, "<=")
                        Else
                            IFResult = ifcompare(IFObject, IFValue, "<=")
                        End If

                    Case ">="
                        If IFType = "filesize" Then
                            IFResult = ifcompare(filesize, IFValue, ">=")
                        ElseIf IFType = "foldersize" Then
                            IFResult = ifcompare(foldersize, IFValue, ">=")
                        Else
                            IFResult = ifcompare(IFObject, IFValue, ">=")
                        End If

                    ' != is accepted as a synonym and passed to ifcompare as <>.
                    Case "<>", "!="
                        If IFType = "filesize" Then
                            IFResult = ifcompare(filesize, IFValue, "<>")
                        ElseIf IFType = "foldersize" Then
                            IFResult = ifcompare(foldersize, IFValue, "<>")
                        ElseIf IFType = "text" Then
                            If IFObject <> IFValue Then
                                IFResult = True
                            End If
                        Else
                            IFResult = ifcompare(IFObject, IFValue, "<>")
                        End If
                End Select
            End If
        End If

        Return IFResult
    End Function

#End Region


    'string functions
    Private Function Prune(strValue As String, achar As String) As String

        ' Each character of achar is tried in order, and a pair is removed only when it both opens
        ' and closes the current string; with double then single quote, "'x'" loses both layers, a
        ' two-character '' becomes empty, and a quote on one end only stays.
        Dim part1 As String = strValue
        If Len(achar) > 0 Then

            Dim ix As Integer
            Dim remchar As String

            For ix = 1 To Len(achar) Step 1
                remchar = Mid(achar, ix, 1)

                If Len(part1) > 1 Then
                    If Mid(part1, 1, 1) = remchar And Mid(part1, Len(part1), 1) = remchar Then

                        If Len(part1) > 2 Then

                            ' Mid from position 2 drops the first character and the next line
                            ' drops the last; the over-long length is tolerated by Mid.
                            part1 = Mid(part1, 2, Len(part1))
                            part1 = Mid(part1, 1, Len(part1) - 1)
                        Else
                            part1 = ""
                        End If

                    End If
                End If

            Next
        End If

        Return part1

    End Function

    ''' <summary>
    ''' Removes every occurrence of each character in achar, unlike Prune, which trims only an
    ''' enclosing pair; a string of one character or less is returned unchanged even when it is one
    ''' of those characters.
    ''' </summary>
    Private Function Strip(strValue As String, achar As String) As String

        Dim part1 As String = strValue

        If Len(achar) > 0 Then

            Dim ix As Integer
            Dim remchar As String

            For ix = 1 To Len(achar) Step 1
                remchar = Mid(achar, ix, 1)
                If Len(part1) > 1 Then
                    part1 = part1.Replace(remchar, "")

                End If
            Next
        End If
        Return part1

    End Function


#Region "variable extraction"


    ''' <summary>
    ''' Returns the token at position intReturnObject, counting from 1, while skipping pieces equal
    ''' to strExclude.
    ''' </summary>
    Public Function GetArgument(strObject As String, strExclude As String, intReturnObject As Integer) As String
        Dim strpart1() As String
        Dim returnstr As String = ""
        Dim strtog As String = ""

        ' strobjects holds indexes 0 to 20; collecting stops at index 20, and reaching it makes
        ' the result empty.
        Dim strobjects(20) As String
        Dim x As Integer = 0
        Dim y As Integer = -1

        Dim separators As String
        ' Commas are deleted outright first, so they never separate tokens or appear inside them.
        strtog = Replace(strObject, ",", "", 1, -1, Compare:=vbBinaryCompare)


        'strings,variables,numbers,pathwordings,operators
        separators = "" + Chr(34) + Chr(34) + "(.*?)" + Chr(34) + Chr(34) + "|" +
            Chr(34) + "(.*?)" + Chr(34) + "|" +
            Chr(39) + "(.*?)" + Chr(39) + "|" +
            "(" + Chr(92) + Chr(60) + Chr(92) + Chr(62) + ")|" +
            "(" + Chr(92) + Chr(38) + ")|" +
            "(" + Chr(92) + Chr(62) + Chr(92) + Chr(61) + ")|" +
            "(" + Chr(92) + Chr(60) + Chr(92) + Chr(61) + ")|" +
            "(" + Chr(92) + Chr(62) + ")|" +
            "(" + Chr(92) + Chr(60) + ")|" +
            "(" + Chr(92) + Chr(33) + Chr(92) + Chr(61) + ")|" +
            "(" + Chr(92) + Chr(61) + ")|" +
            "(" + Chr(92) + Chr(123) + ")|" +
            "(" + Chr(92) + Chr(125) + ")|" +
            Chr(92) + Chr(98) + "(" + Chr(92) + Chr(100) + Chr(43) + "[.]" + Chr(92) + Chr(119) + ")" + Chr(92) + Chr(98) + "|" +
            Chr(92) + Chr(98) + "(" + Chr(92) + Chr(119) + Chr(43) + ")" + Chr(92) + Chr(98) + ""


        ' Padding with spaces gives the boundary patterns an edge at both ends; Regex.Split
        ' returns both the text between matches and each matched capture group, so single spaces
        ' appear between tokens and the strExclude check drops them, while pieces that are not
        ' exactly strExclude, such as an empty string between two touching matches, still count as
        ' tokens.
        strpart1 = System.Text.RegularExpressions.Regex.Split(" " + strtog + " ", separators)

        While (x <= strpart1.Length - 1)

            If strpart1(x) <> strExclude Then

                y += 1
                strobjects(y) = strpart1(x)

                ' The loop stops as soon as the requested token is stored.
                If y = intReturnObject - 1 Or y = 20 Then

                    Exit While
                End If
            End If
            x += 1

        End While


        ' When the statement has fewer tokens than requested, y rests on the last token found and
        ' that token is returned; only a statement with no tokens, or one that reaches index 20,
        ' gives an empty string.
        If y <> -1 And y <> 20 Then
            returnstr = strobjects(y)

        End If

        Return returnstr
    End Function

#End Region


End Class
