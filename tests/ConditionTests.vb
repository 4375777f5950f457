''' <summary>
''' Checks the script engine's condition commands against a fixed set of files, which the
''' constructor builds in the run's folder. Each test hands Check a script, the log lines it
''' expects, and the lines that must be absent. In the expected logs, a failed condition leaves the
''' command after it marked as NO ACTION and FAILED.
''' </summary>
Public Class ConditionTests
    ' a.txt holds 11 bytes; sub holds b.pst (20 bytes, left out by default) and c.dat (10 bytes).
    Private ReadOnly run As New ScriptRun()

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(run.Folder, "sub"))
        File.WriteAllText(Path.Combine(run.Folder, "a.txt"), "hello world")
        File.WriteAllText(Path.Combine(run.Folder, "sub", "b.pst"), New String("x"c, 20))
        File.WriteAllText(Path.Combine(run.Folder, "sub", "c.dat"), New String("x"c, 10))
    End Sub

    ''' <summary>Runs the lines after "debug true" with @ as the scratch folder; checks the log.</summary>
    Private Function Check(lines As String(), has As String(), Optional hasNot As String() = Nothing) As String
        ' @ is replaced by the scratch folder in the script and in each expected line, but not in
        ' the hasNot lines, so those must not contain it.
        Dim log As String = run.Start("debug true" & vbCrLf & String.Join(vbCrLf, lines).Replace("@", run.Folder))
        For Each t In has
            Assert.Contains(t.Replace("@", run.Folder), log)
        Next
        ' A missing hasNot list counts as empty.
        For Each t In If(hasNot, {})
            Assert.DoesNotContain(t, log)
        Next
        Return log
    End Function

    <Fact>
    Public Sub IfTestsFilesFoldersSizesAndValues()
        ' a.txt is 11 bytes, and sub counts as 10 because b.pst is left out, so both size
        ' comparisons hold; none.txt is missing, so the last mkdir is logged as skipped.
        Check({"if ""@\a.txt"" exists", "display Yes1", "if ""@\sub"" exists", "display Yes2",
               "if ""@\a.txt"" contains ""world""", "display Yes3",
               "if ""@\a.txt"" notcontains ""world""", "display Not1",
               "if ""@\a.txt"" = 11", "display Yes4", "if ""@\sub"" = 10", "display Yes5",
               "if 10 > 9", "display Yes6", "if ""b"" <> ""b""", "display Not2",
               "ifnot abc = abd", "display Yes7", "ifnot ""@\a.txt"" exists", "display Not3",
               "ifnot ""abc"" = ""abc""", "display Not4",
               "if ""@\none.txt"" exists", "mkdir ""@\made"""},
              {"Yes1", "Yes2", "Yes3", "Yes4", "Yes5", "Yes6", "Yes7", "MKDIR                --> NO ACTION:  - FAILED"},
              {"Not1", "Not2", "Not3", "Not4"})
    End Sub

    <Fact>
    Public Sub IfComparesWithGreaterOrEqualAndLessOrEqual()
        Check({"if 9 >= 9", "display Yes1", "if 9 <= 10", "display Yes2", "if 10 <= 9", "display Not1",
               "if 9 >= 10", "display Not2"}, {"Yes1", "Yes2"}, {"Not1", "Not2"})
    End Sub

    <Fact>
    Public Sub IfcompareIfgreaterAndIfless()
        ' ifless 10 "9" fails, so the mkdir after it is skipped; ifgreater with only one value is
        ' rejected as missing values.
        Check({"ifcompare 10 ""9"" | >", "ifgreater 10 ""9""", "ifless 10 ""9""", "mkdir ""@\made""", "ifgreater 10"},
              {"IFCOMPARE            10 > ""9"" - OK", "IFGREATER            Size 10 is Greater Than ""9"" - OK",
               "IFLESS               Size 10 is Less than ""9"" - FAILED",
               "MKDIR                --> NO ACTION: Is 10 < ""9"" - FAILED",
               "IFGREATER            --> NO ACTION: Missing Correct Command Line Values - FAILED"})
    End Sub

    <Fact>
    Public Sub QuotedNumbersCompareAsNumbers()
        ' The quoted values compare as numbers: 9 < 10 passes even though "9" sorts after "10" as
        ' text, and sub's 10 bytes are not greater than 15.
        Check({"ifless 9 ""10""", "ifgreater 5 ""10""", "ifcompare abc ""abc"" | =",
               "iflessfilesize ""@\a.txt"" ""100""", "iffoldersize ""@\sub"" ""15"""},
              {"Size 9 is Less Than ""10"" - OK", "Size 5 is Greater Than ""10"" - FAILED", "abc = ""abc"" - OK",
               "a.txt Size 11 B is Less Than 100 - OK", "Folder Size 10 B is Greater Than 15 - FAILED"})
    End Sub

    <Fact>
    Public Sub IffileIfnotfileIfdirectoryIfnotdirectoryIfcd()
        ' After cd, the relative name c.dat resolves against @/sub, which the log shows as
        ' @/sub\c.dat.
        Check({"iffile ""@\a.txt""", "ifnotfile ""@\none.txt""", "iffolder ""@\sub""", "ifnotdirectory @\none",
               "cd @/sub", "ifcd @/sub", "iffile c.dat", "ifdirectory ""@\none""", "mkdir ""@\made"""},
              {"File @\a.txt Exists - TRUE", "File @\none.txt NOT Found - OK", "Directory @\sub Exists - TRUE",
               "Directory @\none NOT Found - TRUE", "Current Directory @/sub - TRUE", "File @/sub\c.dat Exists - TRUE",
               "Directory @\none Exists - FALSE", "--> NO ACTION: IF Directory @\none Exists - FAILED"})
    End Sub

    ''' <summary>
    ''' Trace: a.txt is 11 B, above 10 but not below it. sub first measures 10 B with b.pst left
    ''' out, and the four size variables all show 10 B after that measure. After foldersizeexclude
    ''' .dat, only b.pst counts, so sub measures 20 B, which exceeds 15.
    ''' </summary>
    <Fact>
    Public Sub FileAndFolderSizes()
        ' The one-argument forms compare the size the get command found; the exclusion applies to
        ' the next measure.
        Check({"getfilesize ""@\a.txt""", "iffilesize 10", "iflessfilesize 10", "getfoldersize ""@\sub""",
               "display sizes $downloadssize$ $desktopsize$ $documentssize$ $picturessize$", "iffoldersize 10",
               "foldersizeexclude .dat", "getfoldersize ""@\sub""", "iffoldersize 15", "getfilesize"},
              {"Found Size of File @\a.txt is 11 B", "a.txt Size 11 B  is Greater Than 10 - OK",
               "Size 11 B is Less Than 10 - FAILED", "Found Size of Folder @\sub is 10 B", "sizes 10 B 10 B 10 B 10 B",
               "Folder Size 10 B is Greater Than 10 - FAILED", "Found Size of Folder @\sub is 20 B",
               "Folder Size 20 B is Greater Than  15 - OK",
               "GETFILESIZE          --> NO ACTION: Missing Correct Command Line Values - FAILED"})
    End Sub

End Class
