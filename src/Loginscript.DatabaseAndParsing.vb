Imports System.Data.SqlClient

Partial Public Class Loginscript
    Inherits Form

    '2.2.0 New Database Parameters


    Public Sub ResetIF()
        'Called to reset If statements
        If IFEnabled = False Then
            ' With no IF block open, the test state is cleared so a later line does not see the
            ' result of an earlier one; inside a block it is kept.
            TestExists = 0
            TestText = ""
        End If
        ' Lets the form process pending window messages so it stays responsive between script
        ' lines.
        Application.DoEvents()
    End Sub

    Public Function MaxCharGroup(ByVal StartLength As Integer, strGroup As List(Of String)) As Integer
        'Find the Max Length of a group of strings
        Dim TestMax As Integer
        ' The result never drops below StartLength: StartLength 5 with {"abc", "abcdefg"} gives 7,
        ' and Nothing gives 5.
        TestMax = StartLength
        If strGroup Is Nothing Then Return TestMax
        For Each strTest In strGroup
            If Len(strTest) > TestMax Then
                TestMax = Len(strTest)
            End If
        Next
        Return TestMax
    End Function

    Private Function DatabaseSelect(strValue)
        'Runs the SQL and returns the first column of the first row as text
        Dim result As String = ""
        ' Only the MSSQL type runs a query; any other DatabaseType returns "" without touching the
        ' network.
        If DatabaseType = "MSSQL" Then
            ' Uses SQL Server authentication with the configured user and password, never the
            ' Windows logon.
            Dim DatasourceString = "Data Source=" & DatabaseServer & " ; Initial Catalog=" & DatabaseName & " ; User ID =" & DatabaseUsername & " ; Password=" & DatabasePassword & " ; Integrated Security=False ;"
            Try
                Using connection As New SqlConnection(DatasourceString)
                    connection.Open()
                    Using command As New SqlCommand(strValue, connection)
                        ' ExecuteScalar gives the first column of the first row; Convert.ToString
                        ' turns no row or a DBNull into "".
                        result = Convert.ToString(command.ExecuteScalar())
                    End Using
                End Using
                AddDebug("SQL : " & strValue & " = " & result, True)
            Catch ex As Exception
                AddDebug("--> ERROR: Could not read database record", True)
                AddDebug(strValue, True)
                AddDebug(ex.Message, True)
            End Try
        End If
        Return result
    End Function

    Private Sub DatabaseAddValue(strcolumn, strValue)
        'Add Column & Value to the Column()    and Value() arrays
        Dim columnpos As Integer
        columnpos = -1
        ' DatabaseColumn and DatabaseValue are parallel arrays; a column already present has its
        ' value overwritten instead of being added twice.
        If Not (DatabaseColumn Is Nothing) Then columnpos = Array.FindIndex(DatabaseColumn, Function(v) v = strcolumn)
        If columnpos >= 0 Then
            DatabaseValue(columnpos) = strValue
            AddDebug("FIELD     :" & DatabaseColumn(columnpos) & vbTab & " VALUE :" & strValue, True)
        Else
            ' Both arrays grow together by one slot, keeping the same index for a column and its
            ' value.
            If DatabaseColumn Is Nothing Then
                ReDim DatabaseColumn(0)
                ReDim DatabaseValue(0)
            Else
                ReDim Preserve DatabaseColumn(UBound(DatabaseColumn) + 1)
                ReDim Preserve DatabaseValue(UBound(DatabaseValue) + 1)
            End If
            DatabaseColumn(UBound(DatabaseColumn)) = strcolumn
            DatabaseValue(UBound(DatabaseValue)) = strValue
            AddDebug("FIELD     :" & strcolumn & vbTab & " VALUE :" & strValue, True)
        End If
    End Sub

    Private Sub DatabaseResetRow()
        'Called afte a new row is written to the DB
        Array.Clear(DatabaseColumn, 0, DatabaseColumn.Length)
        Array.Clear(DatabaseValue, 0, DatabaseValue.Length)
    End Sub

    Private Sub DatabaseAddRow()
        'Called to write a row to the DB
        Dim SQLCMD As String
        Dim SQLValues As String
        If DatabaseType = "MSSQL" Then
            AddDebug("Connection using MSSQL Driver", True)
            If Not (DatabaseColumn Is Nothing) Then
                SQLCMD = ""
                SQLValues = ""
                For pos = 0 To UBound(DatabaseColumn)
                    If Len(DatabaseColumn(pos)) > 0 Then
                        ' Column names go in square brackets with any "]" doubled, so a name with
                        ' spaces or brackets stays one identifier.
                        SQLCMD = SQLCMD & "[" & Replace(DatabaseColumn(pos), "]", "]]") & "]"
                        ' Parameter names reuse the array index, so @p2 always belongs to
                        ' DatabaseColumn(2) even when earlier slots are empty.
                        SQLValues = SQLValues & "@p" & pos
                        If pos < UBound(DatabaseColumn) Then
                            SQLCMD = SQLCMD & ","
                            SQLValues = SQLValues & ","
                        End If
                    End If
                Next
                Dim bDBError As Boolean = False
                Dim DatasourceString = "Data Source=" & DatabaseServer & " ; Initial Catalog=" & DatabaseName & " ; User ID =" & DatabaseUsername & " ; Password=" & DatabasePassword & " ; Integrated Security=False ;"
                Dim InsertData As String = "INSERT INTO " & DatabaseTable & " (" & SQLCMD & ") VALUES (" & SQLValues & ")"
                Dim command As New SqlCommand()
                Dim connection As New SqlConnection()
                Try
                    connection = New SqlConnection(DatasourceString)
                    connection.Open()
                    command.Connection = connection
                    command.CommandText = InsertData
                    For pos = 0 To UBound(DatabaseColumn)
                        ' Values are bound as parameters, and a Nothing value is sent as "" rather
                        ' than as a missing parameter.
                        If Len(DatabaseColumn(pos)) > 0 Then command.Parameters.AddWithValue("@p" & pos, If(DatabaseValue(pos), ""))
                    Next
                    command.ExecuteNonQuery()
                Catch ex As Exception
                    AddDebug("--> ERROR: Could not save database record", True)
                    ' The connection string is logged with the password replaced by asterisks.
                    AddDebug(Replace(DatasourceString, "Password=" & DatabasePassword, "Password=*****"), True)
                    AddDebug(InsertData, True)
                    AddDebug(ex.Message, True)
                    bDBError = True
                Finally
                    ' The statement is logged as successful only when no exception was caught.
                    If bDBError = False Then AddDebug("SQL : " & InsertData, True)
                    If Not connection Is Nothing Then
                        connection.Close()
                    End If
                End Try
            Else
                AddDebug("--> ERROR: Saving Database Record - No Database Columns Defined.", True)
            End If
        End If

    End Sub

    Private Function DecryptPassword(password As String)
        Dim result As String
        result = ""
        If Len(password) > 0 Then
            Dim key As String
            Dim i, pos As Integer
            Dim shortenchar As Integer
            ' Asc reads only the first character of the length as text: length 8 gives "8", code
            ' 56, and length 12 gives "1", code 49.
            shortenchar = Asc(CStr(Len(password)))
            key = ""
            ' Each character code is XORed with that one number; the output has the same length,
            ' so running the result through again gives back the input.
            For i = 1 To Len(password)
                pos = Asc(Mid(password, i, 1))
                'shortens the ascii code of the character
                key = key & Chr(pos Xor shortenchar)
            Next i
            result = key
        End If
        DecryptPassword = result
    End Function

    Private Sub DisplayEncrypted(password As String)
        Dim strData As String
        strData = DecryptPassword(password)
        ' Because the transform undoes itself, the same call shows the encoded form of a plain
        ' password or the plain form of an encoded one.
        AddDebug("Encrypted/Decrypted String " & password & " is " & strData, True)
        Debug.WriteLine("Password Encoded:  " & strData)
    End Sub

    Private Sub CreatePassword(password As String)
        Dim strData As String
        strData = DecryptPassword(password)
        ' After both lines are printed, the End statement that follows stops the whole
        ' application.
        Debug.WriteLine("Password Encoded: " & strData)
        Debug.WriteLine("Password Decoded: " & password)
        End
    End Sub

    Function CreateSecurePassword(password As String)
        'Create a Secure Password using 3 DES Triple Encryption
        Dim secure As New Simple3Des(password)
        Return secure.EncryptData(password)
    End Function

    Function ValidateSecurePassword(password As String)
        'Test the 3 DES (Triple DES Encryption to check the password is valid
        Dim secure As New Simple3Des(password)
        ' The password is also the key here, so this is True when encrypting and then decrypting
        ' it returns the same text.
        If secure.DecryptData(secure.EncryptData(password)) = password Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub Getcommand(line)

        ' Every call starts with 101 empty slots and MAXargsplit at 0, meaning no comma list was
        ' found.
        ReDim argsplit(100)
        MAXargsplit = 0

        If Len(Trim(line)) = 0 Then
            ' An empty line returns here and leaves Part1, Part2, Part2e and Part3 as the previous
            ' line set them.
            Exit Sub
        End If
        Dim spacepos As Integer
        Dim ifpos As Integer
        Dim TempPart2 As String

        spacepos = InStr(line, " ")
        ' Example: in `copyfile "c:\a b" "d:\x"|Copied`, Part1 becomes copyfile and Part2 the
        ' rest; a line starting with a space or having no space goes to the Else branch.
        If spacepos > 1 Then 'RUN ..... - this is the minimum variant
            Part1 = Mid(line, 1, (spacepos - 1))
            Part2 = Trim(Mid(line, (spacepos + 1), Len(line)))
            Part2notrim = Mid(line, (spacepos + 1), Len(line))
            TempPart2 = Part2
            Part2e = ""
            Part3 = ""
            ifpos = InStr(Part2, "|")

            'Check for IF Statements
            If ifpos > 1 And ifpos < (Len(Part2) - 1) Then  'IF Statement
                Part2 = Trim(Mid(TempPart2, 1, (ifpos - 1)))
                Part2notrim = Mid(TempPart2, 1, (ifpos - 1))
                Part3 = Mid(TempPart2, ifpos + 1, Len(TempPart2))
            End If

            ' Values with OU= or DC= are never split on commas, since such distinguished names
            ' contain commas themselves; quoted values are not split either.
            If InStr(Part2, "OU=") = 0 And InStr(Part2, "DC=") = 0 Then
                If Not Mid(Part2, 1, 1) = Chr(34) And Not Strings.Right(Part2, 1) = Chr(34) Then

                    If InStr(Part2, ",") <> 0 Then 'Data contains a comma
                        ' Split replaces the 101-slot array with one that holds exactly the
                        ' comma-separated pieces.
                        argsplit = Part2.Split(",")
                        MAXargsplit = CountCharacter(Part2, ",") + 1
                    End If
                End If
            End If

            If UCase(Part1) = "IF" Or UCase(Part1) = "IFNOT" Then
                ' Outside an open block the condition is returned whole, untrimmed, and without
                ' variable expansion; EvaluateIf expands its own parts.
                If Len(Part2) > 0 And Not IFEnabled Then
                    Part2 = Part2notrim
                    Exit Sub
                End If
            End If

            If Len(Part2) > 0 Then
                If Not Mid(Part2, 1, 1) = Chr(34) And Not Mid(Part2, 1, 1) = "'" Then
                    'Find the end of the data if there is no opening Speech marks
                    Dim EndData As Integer
                    ' An unquoted first argument ends before the first space followed by a quote,
                    ' so in `c:\x "y"` Part2 is c:\x and Part2e is "y".
                    EndData = InStr(2, Part2, Chr(32) & Chr(34))
                    If EndData = 0 Then
                        'Try to find a single speech mark
                        EndData = InStr(2, Part2, Chr(32) & "'")
                    End If
                    If EndData > 1 Then
                        Part2e = Trim(Mid(Part2, (EndData + 1), Len(Part2)))
                        Part2notrim = Mid(Part2, 1, (EndData - 1))
                        Part2 = Trim(Mid(Part2, 1, (EndData - 1)))
                    End If
                ElseIf Mid(Part2, 1, 1) = "'" Then
                    Dim EndData As Integer
                    ' A single-quoted argument ends at the next single quote, and Part2 keeps both
                    ' quotes.
                    EndData = InStr(2, Part2, "'")
                    If EndData > 1 Then
                        Part2e = Trim(Mid(Part2, (EndData + 1), Len(Part2)))
                        Part2notrim = Mid(Part2, 1, (EndData))
                        Part2 = Trim(Mid(Part2, 1, EndData))
                    End If
                ElseIf Mid(Part2, 1, 1) = Chr(34) Then
                    'Find the end of the data when speech marks are opening
                    Dim EndData As Integer
                    ' In the example this finds the quote, space and quote at position 8, giving
                    ' Part2 `"c:\a b"` and Part2e `"d:\x"`; the +2 skips the quote and the space.
                    EndData = InStr(2, Part2, Chr(34) & " " & Chr(34))
                    If EndData = 0 Then
                        EndData = InStr(2, Part2, Chr(34) & " '")
                    End If
                    If EndData > 2 Then
                        Part2e = Trim(Mid(Part2, (EndData + 2), Len(Part2)))
                        Part2notrim = Mid(Part2, 1, (EndData))
                        Part2 = Trim(Mid(Part2, 1, EndData))
                    Else

                        'When there are no speech marks
                        EndData = InStr(2, Part2, Chr(34))
                        If EndData = 0 Then
                            EndData = InStr(2, Part2, " ")
                        End If
                        If EndData > 2 Then
                            Part2e = Trim(Mid(Part2, (EndData + 1), Len(Part2)))
                            Part2notrim = Mid(Part2, 1, (EndData))
                            Part2 = Trim(Mid(Part2, 1, EndData))
                        End If

                    End If
                End If
            End If

            If LCase(Part1) = "database" Then
                'Database has 2 parameters so we need to split part2
                Dim EndData As Integer
                ' Moves everything after the first word of Part2 in front of Part2e: Part2 "column
                ' value" gives Part2 "column" and Part2e "value".
                EndData = InStr(2, Part2, " ")
                If EndData > 2 Then
                    Part2e = Trim(Mid(Part2, (EndData + 1), Len(Part2)) & " " & Part2e)
                    Part2notrim = Mid(Part2, 1, (EndData))
                    Part2 = Trim(Mid(Part2, 1, EndData))
                End If
            End If

            Select Case LCase(Part1)
                Case "updatefile", "run", ",runas", "runapp", "iffilesize", "iflessfilesize", "getfilesize", "getfoldersize", "iffoldersize", "iffile", "ifnotfile", "newfile", "delfile", "appendfile", "mkdir", "rmdir", "ifnotdirectory", "ifdirectory", "checkfile", "ifcheckfile", "copyfile", "addtofilebefore", "addtofileafter", "cd", "ifserver", "ifnotserver", "copyfolder", "copydirectory"
                    If Len(Part2) > 0 Then

                        'DO NOT CHANGE !!!
                        ' Remove Speech Marks from the string.  This can be annoying as people do use them to surround Directory names if there are spaces
                        Part2notrim = Prune(Part2notrim, "'" & Chr(34))
                        Part2 = Prune(Part2, "'" & Chr(34))
                    End If
                    If Len(Part2e) > 0 Then
                        ' When Part2e holds a single quote next to a double quote, only single
                        ' quotes are pruned, so the inner double quotes survive.
                        If InStr(Part2e, "'" & Chr(34)) <> 0 Then
                            Part2e = Prune(Part2e, "'")
                        Else
                            Part2e = Prune(Part2e, "'" & Chr(34))
                        End If
                    End If
                    If Len(Part3) > 0 And LCase(Part1) <> "runas" Then
                        Part3 = Prune(Part3, "'" & Chr(34))
                    End If
            End Select

            If Len(Part3) > 0 Then
                ' Take care of environmental variables
                Part3 = PartEnvVar(Part3)
            End If

            ' Values of two characters or fewer are not passed through PartEnvVar.
            If Len(Part2) > 2 Then
                Part2 = PartEnvVar(Part2)
                Part2notrim = PartEnvVar(Part2notrim)
            End If

            If Len(Part2e) > 2 Then
                Part2e = PartEnvVar(Part2e)
            End If

            If MAXargsplit > 0 Then
                For mpos = 0 To MAXargsplit - 1
                    argsplit(mpos) = PartEnvVar(argsplit(mpos))
                Next
            End If


            'OTHER OPTIONS NOT IN AN IF STATEMENT
            'Check that IF is not missed - PUT IT LAST - IT WILL AUTMATICALLY THEN FAIL AS NO 'IF' command
            If Mid(Trim(Part1), 1, 1) = "'" Then
                Part2 = Mid(Part1, 2, Len(Part1))
                Part2notrim = Mid(Part1, 2, Len(Part1))
                Part1 = "'"
            End If
        Else
            ' A single-word line becomes the whole command; PartX is reset only in this branch.
            Part1 = line
            Part2 = ""
            Part2notrim = ""
            Part2e = ""
            Part3 = ""
            PartX = ""

            'Check that IF is not missed - PUT IT LAST - IT WILL AUTMATICALLY THEN FAIL AS NO 'IF' command
            If Mid(Trim(Part1), 1, 1) = "'" Then
                Part1 = "'"
            End If
            If Len(Part1) > 1 Then
                ' A single word starting with // is also a comment, and the text after the slashes
                ' goes to Part2.
                If Mid(Part1, 1, 2) = "//" Then
                    Part2 = Mid(Part1, 3, Len(Part1))
                    Part2notrim = Mid(Part1, 3, Len(Part1))
                    Part1 = "//"
                End If
            End If
        End If

    End Sub

End Class
