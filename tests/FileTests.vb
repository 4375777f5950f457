''' <summary>
''' Exercises the script's file commands in a scratch folder that the constructor fills: a src tree
''' with t.txt and deep\d.txt, an empty dst folder, and a template tmpl.txt. xUnit creates a new
''' instance for each test, so each test gets its own ScriptRun and fresh files. Check puts debug
''' true in front of the given lines, swaps @ for run.Folder, runs the script and asserts that every
''' expected text appears in the log. Text reads a result file back so tests can check its contents.
''' </summary>
Public Class FileTests
    ' src holds t.txt and deep\d.txt; z.zip holds the same two files.
    Private ReadOnly run As New ScriptRun()

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(run.Folder, "src", "deep"))
        Directory.CreateDirectory(Path.Combine(run.Folder, "dst"))
        File.WriteAllText(Path.Combine(run.Folder, "src", "t.txt"), "alpha beta gamma")
        File.WriteAllText(Path.Combine(run.Folder, "src", "deep", "d.txt"), "deep")
        ' The template contains %username% so that copyupdatefile can be seen replacing it in the
        ' copy.
        File.WriteAllText(Path.Combine(run.Folder, "tmpl.txt"), "user=%username%")
    End Sub

    ''' <summary>Runs the lines after "debug true" with @ as the scratch folder; checks the log.</summary>
    Private Sub Check(lines As String(), has As String())
        Dim log As String = run.Start("debug true" & vbCrLf & String.Join(vbCrLf, lines).Replace("@", run.Folder))
        For Each t In has
            ' Expected texts get the same @ swap, so a message that quotes a path matches whatever
            ' folder this run uses.
            Assert.Contains(t.Replace("@", run.Folder), log)
        Next
    End Sub

    Private Function Text(name As String) As String
        Return File.ReadAllText(Path.Combine(run.Folder, name))
    End Function

    <Fact>
    Public Sub CheckfileAndIfcheckfile()
        ' checkfile logs OK or NOT FOUND for the text, and reports missing values when it is given
        ' only a file. The failing ifcheckfile turns the following newfile into a no-action line,
        ' so n.txt is never created.
        Check({"checkfile ""@\src\t.txt"" ""beta""", "checkfile ""@\src\t.txt"" ""zeta""", "checkfile ""@\src\t.txt""",
               "ifcheckfile ""@\src\t.txt"" ""gamma""", "display Yes1", "ifcheckfile ""@\src\t.txt"" ""zeta""", "newfile ""@\n.txt"""},
              {"@\src\t.txt Contains Text 'beta' - OK", "@\src\t.txt Does NOT Contain Text 'zeta' - NOT FOUND",
               "Err ->Missing Values (@\src\t.txt) ()", "#12 @\src\t.txt Contains Text 'gamma' - OK", "Yes1",
               "@\src\t.txt Does not Contain Text 'zeta' - NOT FOUND",
               "NEWFILE              --> NO ACTION: If Text File Contains Text 'zeta' - FAILED"})
        Assert.False(File.Exists(Path.Combine(run.Folder, "n.txt")))
    End Sub

    <Fact>
    Public Sub WritesAndUpdatesTextFiles()
        ' addtofileafter a second time adds nothing: the text is in the file already.
        Check({"newfile ""@\n.txt""", "appendfile ""@\n.txt"" ""one two three""", "appendfile ""@\n.txt""",
               "updatefile ""@\n.txt"" ""two""|""2""", "updatefile ""@\none.txt"" ""x""|""y""",
               "addtofileafter ""@\n.txt"" ""2""|""+""", "addtofileafter ""@\n.txt"" ""2""|""+""",
               "addtofilebefore ""@\n.txt"" ""three""|""3=""", "copyupdatefile ""@\tmpl.txt"" ""@\out.txt""",
               "copyupdatefile ""@\no.txt"" ""@\out2.txt"""},
              {"New File @\n.txt - OK", "Append File 'one two three' to @\n.txt - OK", "--> ERROR: No File Name, Text",
               "@\n.txt Replaced Text 'two' WITH '2' - OK", "@\none.txt Text 'x' - NOT FOUND",
               "Text '+' to File @\n.txt AFTER '2' - OK", "Text '+' to File @\n.txt AFTER 2 - FAILED",
               "Text '3=' to File @\n.txt BEFORE 'three' - OK", "Copying @\tmpl.txt to @\out.txt - OK",
               "Source File @\no.txt does not Exist - FAILED"})
        ' n.txt changes step by step: one two three, then two becomes 2 (one 2 three), + goes
        ' after 2 (one 2+ three), the repeat adds nothing, and 3= goes before three. The result is
        ' one 2+ 3=three with a single trailing newline.
        Assert.Equal("one 2+ 3=three" & Environment.NewLine, Text("n.txt"))
        ' In the copy, %username% was replaced with the current user's name.
        Assert.Equal("user=" & Environment.UserName, Text("out.txt"))
    End Sub

    <Fact>
    Public Sub CopiesFilesAndFolders()
        ' copyfile's three destination forms: a bare name (beside the source), a folder, a file path.
        Check({"copyfile ""@\src\t.txt"" ""u.txt""", "copyfile ""@\src\t.txt"" ""@\dst""",
               "copyfile ""@\src\t.txt"" ""@\dst\v.txt""", "copyfile ""@\src\no.txt"" ""@\dst""",
               "copyfiles ""@\src"" ""@\dst2""", "mkdir ""@\dst2""", "copyfiles ""@\src"" ""@\dst2\""",
               "copyfolder ""@\src"" ""@\cf""", "copydirectory ""@\nosrc"" ""@\cf2"""},
              {"@\src\t.txt to @\src\u.txt - OK", "@\src\t.txt to @\dst\t.txt - OK", "@\src\t.txt to @\dst\v.txt - OK",
               "Source @\src\no.txt does not Exist - FAILED", "Destination Folder @\dst2 does not Exist - FAILED",
               "@\src to @\dst2 - OK", "@\src\ to @\cf\ - OK", "Source @\nosrc does not Exist - FAILED"})
        ' A bare destination name puts u.txt next to the source. dst2 received u.txt because that
        ' copy happened before copyfiles ran. copyfolder brings the deep subfolder along with it.
        For Each name In {"src/u.txt", "dst/t.txt", "dst/v.txt", "dst2/u.txt", "cf/deep/d.txt"}
            Assert.True(File.Exists(Path.Combine(run.Folder, name)), name)
        Next
        ' copyfiles copies only the top-level files, so no deep folder appears in dst2.
        Assert.False(Directory.Exists(Path.Combine(run.Folder, "dst2", "deep")))
    End Sub

    <Fact>
    Public Sub MakesRemovesAndUnpacks()
        ' The zip is built from src before the script removes that folder, so unzipfile still has
        ' t.txt and deep\d.txt to extract.
        IO.Compression.ZipFile.CreateFromDirectory(Path.Combine(run.Folder, "src"), Path.Combine(run.Folder, "z.zip"))
        ' After cd into un\deep, the bare name in iffile d.txt resolves in that folder. A cd to a
        ' missing folder logs a change back to run.Dir. profilepath @ makes $documents$ expand to
        ' @\Documents, and a missing profile path is refused.
        Check({"mkdir ""@\mk""", "mkdir ""@\mk""", "rmdir ""@\src""", "rmdir ""@\src""",
               "unzipfile ""@\z.zip"" ""@\un""", "unzipfile ""@\no.zip"" ""@\un2""", "delfile ""@\un\t.txt""",
               "delfile ""@\un\t.txt""", "cd ""@\un\deep""", "iffile d.txt", "cd ""@\none""",
               "profilepath ""@""", "display $documents$", "profilepath ""@\none"""},
              {"New Directory @\mk - OK", "Directory @\mk Already Exists - FAILED", "Remove Directory @\src\ - OK",
               "Directory @\src Already removed or does not exist - OK", "Zip File @\no.zip - FAILED",
               "@\un\t.txt - OK", "@\un\t.txt Not Found - Already Deleted - OK", "@/un/deep - OK",
               "File @/un/deep\d.txt Exists - TRUE", "Changing back to directory " & run.Dir,
               "Setting DefaultUserPath Variable To @", "DISPLAY              @\Documents",
               "DefaultUserPath @\none Does not exist - FAILED"})
        Assert.True(Directory.Exists(Path.Combine(run.Folder, "mk")))
        Assert.False(Directory.Exists(Path.Combine(run.Folder, "src")))
        ' d.txt comes out of the zip with its text intact, while the first delfile removed t.txt
        ' and the second only reports it as already gone.
        Assert.Equal("deep", Text("un/deep/d.txt"))
        Assert.False(File.Exists(Path.Combine(run.Folder, "un", "t.txt")))
    End Sub

End Class
