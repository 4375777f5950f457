''' <summary>
''' Tests the script's database commands, with each run's database files created and read back
''' through the sqlite3 command-line program. Every test gets a new ScriptRun from NewRun, which
''' gives the run a port and an empty visits table in the logins database. Header then writes the
''' script's connection lines for that same port, so a test must pass both the same number. The
''' script runs once through Start. The returned log is checked for the SQL it reports, and Sqlite
''' reads the stored rows back from run.Dir\sqlserver.
''' </summary>
Public Class DatabaseTests

    ' ESUDSB is "secret" (the stand-in's password) in the script's encoded form.
    Private Shared Function Header(port As Integer, Optional name As String = "logins", Optional table As String = "visits") As String
        Return String.Join(vbCrLf, {"debug true", "database type mssql", "database server 127.0.0.1," & port,
            "database name " & name, "database table " & table, "database username loginscript", "database password ESUDSB"})
    End Function

    ''' <summary>
    ''' Runs one statement through sqlite3 on run.Dir\sqlserver\&lt;name&gt;.db, creating the folder
    ''' first, and returns standard output. In sqlite3's default list mode each row prints as its
    ''' columns joined by | and ends with a line feed, so two rows come back as who|machine, vbLf,
    ''' who|machine, vbLf.
    ''' </summary>
    Private Shared Function Sqlite(run As ScriptRun, name As String, sql As String) As String
        Dim folder As String = Path.Combine(run.Dir, "sqlserver")
        Directory.CreateDirectory(folder)
        Dim psi As New ProcessStartInfo("sqlite3", """" & Path.Combine(folder, name & ".db") & """ """ & sql & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Using program As Process = Process.Start(psi)
            ' Reading all output before WaitForExit keeps a large result from filling the pipe and
            ' stalling the wait.
            Dim rows As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return rows
        End Using
    End Function

    Private Shared Function NewRun(port As Integer) As ScriptRun
        Dim run As New ScriptRun()
        ' The run reads the port from SQLSERVER_PORT, while Header puts the same number on the
        ' script's server line after 127.0.0.1.
        run.Environment("SQLSERVER_PORT") = port.ToString()
        ' The table must exist before the script starts so that addrow has somewhere to insert.
        ' Its two columns match the who and machine fields the tests set.
        Sqlite(run, "logins", "CREATE TABLE visits (who TEXT, machine TEXT)")
        Return run
    End Function

    <Fact>
    Public Sub WritesRowsWithBothCommandForms()
        Dim run As ScriptRun = NewRun(14371)
        ' audit.seen is made up front because the joined-form commands later point the connection
        ' at that database and table.
        Sqlite(run, "audit", "CREATE TABLE seen (who TEXT, machine TEXT)")
        ' The first half uses the spaced forms (database field, database row, database addrow)
        ' against logins.visits. The second half switches every setting with the joined forms and
        ' adds rows with databaseaddvalue. Each resetrow starts a fresh row, so the second row
        ' holds only its own values.
        Dim log As String = run.Start(String.Join(vbCrLf, {Header(14371),
            "database field who |alice", "database field machine |pc1", "database addrow |saved",
            "database resetrow", "database row who |bob", "database row machine |pc2", "database addrow",
            "databasetype MSSQL", "databaseserver 127.0.0.1,14371", "databasename audit", "databasetable seen",
            "databaseusername loginscript", "databasepassword ESUDSB", "databaseresetrow",
            "databaseaddvalue who |carol", "databaseaddvalue machine |pc3", "databaseaddrow",
            "databaseresetrow", "databaseaddvalue who |dave", "databaseaddvalue machine |pc4", "databaseaddrow"}))

        ' The insert names the columns in brackets and binds them as numbered parameters, one per
        ' field, in the order the fields were set.
        Assert.Contains("SQL : INSERT INTO visits ([who],[machine]) VALUES (@p0,@p1)", log)
        ' Both rows are stored in the order they were added, showing that row and field fill a row
        ' the same way.
        Assert.Equal("alice|pc1" & vbLf & "bob|pc2" & vbLf, Sqlite(run, "logins", "SELECT * FROM visits"))
        Assert.Equal("carol|pc3" & vbLf & "dave|pc4" & vbLf, Sqlite(run, "audit", "SELECT * FROM seen"))
    End Sub

    <Fact>
    Public Sub SelectsAValueAndComparesIt()
        Dim run As ScriptRun = NewRun(14372)
        ' With these two seeded rows the select below matches exactly one row for one name and
        ' none for the other.
        Sqlite(run, "logins", "INSERT INTO visits VALUES ('amy', 'pc1'), ('bob', 'pc2')")
        ' With a value, ifselect runs the next line only when the last selected value equals it,
        ' and ifnotselect only when it differs. Without a value they test whether the select
        ' returned anything at all.
        Dim log As String = run.Start(String.Join(vbCrLf, {Header(14372),
            "database select SELECT machine FROM visits WHERE who = 'bob'",
            "database ifselect pc2", "display same pc2", "database ifselect pc9", "display same pc9",
            "database ifnotselect pc9", "display differs pc9", "database ifnotselect pc2", "display differs pc2",
            "database ifselect", "display has a value",
            "database select SELECT machine FROM visits WHERE who = 'zed'",
            "database ifselect", "display zed has one", "database ifnotselect", "display zed has none"}))

        Assert.Contains("SQL : SELECT machine FROM visits WHERE who = 'bob' = pc2", log)
        Assert.Contains("same pc2", log)
        Assert.DoesNotContain("same pc9", log)
        Assert.Contains("differs pc9", log)
        Assert.DoesNotContain("differs pc2", log)
        Assert.Contains("has a value", log)
        ' A select with no match logs nothing after the equals sign, and afterwards only the
        ' ifnotselect branch runs.
        Assert.Contains("SQL : SELECT machine FROM visits WHERE who = 'zed' = " & vbLf, log)
        Assert.DoesNotContain("zed has one", log)
        Assert.Contains("zed has none", log)
    End Sub

    <Fact>
    Public Sub RowsWithoutFieldsOneFieldOrAWrongPassword()
        Dim run As ScriptRun = NewRun(14373)
        ' The first addrow has no fields and is refused. The second inserts only who. After the
        ' password changes, the third insert fails to log in, yet the script still reaches display
        ' done.
        Dim log As String = run.Start(String.Join(vbCrLf, {Header(14373),
            "database addrow", "database field who |solo", "database addrow",
            "database password ESUDSC", "database resetrow", "database field who |eve", "database addrow",
            "display done"}))

        Assert.Contains("--> ERROR: Saving Database Record - No Database Columns Defined.", log)
        Assert.Contains("SQL : INSERT INTO visits ([who]) VALUES (@p0)", log)
        Assert.Contains("--> ERROR: Could not save database record", log)
        Assert.Contains("Login failed for user 'loginscript'.", log)
        Assert.Contains("DISPLAY              done", log)
        ' Only the one-field row is stored. Its machine column is empty, so sqlite3 prints nothing
        ' after the bar.
        Assert.Equal("solo|" & vbLf, Sqlite(run, "logins", "SELECT * FROM visits"))
    End Sub

End Class
