Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Public Class ValueTests

    ' C11: getmd5, ifmd5 and ifnotmd5 with a #hash and with a second file; a file that cannot be
    ' hashed never counts as equal nor, with a #hash, as different.
    <Fact>
    Public Sub Md5HashesCompareWithAHashOrAFile()
        ' Start only creates Folder's subfolders when it runs, so Folder must exist here before
        ' the test files are written.
        Dim run As New ScriptRun()
        Directory.CreateDirectory(run.Folder)
        ' none.txt is never written, so it stands for a file that cannot be hashed.
        Dim a As String = run.Folder & "/a.txt", b As String = run.Folder & "/b.txt", c As String = run.Folder & "/c.txt", none As String = run.Folder & "/none.txt"
        File.WriteAllText(a, "abc")
        File.WriteAllText(b, "abc")
        File.WriteAllText(c, "xyz")
        ' Each test line is followed by a display line. That display reaches the log only if the
        ' test passed, so the presence or absence of its text is the result of the test.
        Dim log As String = run.Start(String.Join(vbCrLf, {"debug true", "getmd5 " & a,
            "ifmd5 " & a & " ""#900150983cd24fb0d6963f7d28e17f72""", "display hash same",
            "ifmd5 " & a & " ""#00""", "display hash wrong",
            "ifnotmd5 " & a & " ""#00""", "display hash differs",
            "ifmd5 """ & a & """ """ & b & """", "display file same",
            "ifnotmd5 """ & a & """ """ & c & """", "display file differs",
            "ifnotmd5 " & none & " ""#00""", "display none differs",
            "ifmd5 """ & none & """ """ & none & """", "display none same"}))

        ' getmd5 logs the hash in upper case.
        Assert.Contains("MD5 Hash: 900150983CD24FB0D6963F7D28E17F72", log)
        ' The lowercase #hash from the script is logged in upper case on both sides of the
        ' comparison.
        Assert.Contains("#900150983CD24FB0D6963F7D28E17F72 #900150983CD24FB0D6963F7D28E17F72 - OK", log)
        ' The file form logs both paths, then the one hash they share.
        Assert.Contains(a & " " & b & " #900150983CD24FB0D6963F7D28E17F72 - OK", log)
        For Each shown In {"hash same", "hash differs", "file same", "file differs"}
            Assert.Contains(shown, log)
        Next
        ' "#00" matches nothing. The missing file is neither different from a hash nor equal to
        ' itself.
        For Each skipped In {"hash wrong", "none differs", "none same"}
            Assert.DoesNotContain(skipped, log)
        Next
    End Sub

    ' C12: the keys and value land in Mono's registry of the run's HOME; ifreg finds a value and
    ' fails on a missing one.
    <Fact>
    Public Sub RegistryKeysAndValuesAreMadeFoundAndDeleted()
        Dim run As New ScriptRun()
        ' ifreg takes the form Key|ValueName; only Colour was set, so the Missing lookup fails and
        ' skips its display.
        Dim log As String = run.Start(String.Join(vbCrLf, {"debug true",
            "hkcu_addsubkey Software\LsTest\Keep", "hkcu_addsubkey Software\LsTest\Gone",
            "hkcu_setvlaue Software\LsTest ""Colour""|Blue", "hkcu_delsubkey Software\LsTest\Gone",
            "ifreg Software\LsTest|Colour", "display reg found",
            "ifreg Software\LsTest|Missing", "display reg missing"}))

        ' The expected path is in lower case under HOME/.mono, so keys made as LsTest\Keep are
        ' checked as lstest/keep.
        Dim key As String = Path.Combine(run.Home, ".mono/registry/CurrentUser/software/lstest")
        Assert.Contains(">Blue</value>", File.ReadAllText(Path.Combine(key, "values.xml")))
        Assert.True(Directory.Exists(Path.Combine(key, "keep")))
        Assert.False(Directory.Exists(Path.Combine(key, "gone")))
        Assert.Contains("reg found", log)
        Assert.DoesNotContain("reg missing", log)
    End Sub

    ' C13: uservar1-5 set, ifuservar1-5 test them, %uservarN% shows them; a uservar after a
    ' failed IF keeps its value.
    <Fact>
    Public Sub UserVariablesAreSetTestedAndShown()
        Dim lines As New List(Of String) From {"debug true"}
        For n = 1 To 5
            lines.Add("uservar" & n & " value" & n)
        Next
        For n = 1 To 5
            lines.Add("ifuservar" & n & " value" & n)
            lines.Add("display v" & n & "=%uservar" & n & "%")
        Next
        ' "ifuservar1 other" compares against value1 and fails, which skips only the next line.
        ' The last display checks that one placeholder is replaced each time it appears.
        lines.AddRange({"ifuservar1 other", "uservar2 changed", "display v2 still %uservar2%", "display twice=%uservar1%-%uservar1%"})
        Dim log As String = New ScriptRun().Start(String.Join(vbCrLf, lines))

        For n = 1 To 5
            Assert.Contains("v" & n & "=value" & n, log)
        Next
        Assert.Contains("v2 still value2", log)
        Assert.Contains("twice=value1-value1", log)
    End Sub

    ' C14 and C26: %NAME% from the environment and (session names) from HKCU\Volatile
    ' Environment, every #name# and $name$; encrypt shows the encoded password.
    <Fact>
    Public Sub PlaceholdersAreReplacedAndEncryptShowsTheEncodedText()
        Dim run As New ScriptRun()
        Directory.CreateDirectory(run.Folder)
        File.WriteAllText(run.Folder & "/a.txt", "abc")
        run.Environment("MYVAR") = "mine"
        ' The log expects [] for %logonserver%, so the value set here in the process environment
        ' is not what fills it.
        run.Environment("LOGONSERVER") = "\\ENVDC"
        Dim log As String = run.Start(String.Join(vbCrLf, {"debug true",
            "mkdir " & run.Folder & "/made", "getfilesize " & run.Folder & "/a.txt",
            "display p $documents$ $downloads$ $pictures$ $favourites$ $filesize$ $foldersize$ $recyclesize$ $desktop$ $file$ $folder$ $prevfilesize$ $prevfoldersize$ [$defaultprinter$]",
            "display f $music$ $videos$ $contacts$",
            "display e %username% %computername% %userprofile% %appdata% %myvar% [%logonserver%]",
            "display t=#time# d=#date# u=#username# l=#longdate# lt=#longtime# dm=#domain# dt=#datetime# fn=#fullusername# i=#idle# c=#clientname# utc=#datetimeutc# z=#timezone#",
            "encrypt secret"}))

        Dim h As String = run.Home
        ' a.txt holds "abc", giving "3 B" for $filesize$; the two following sizes are "0 B".
        ' $file$ and $folder$ are the paths last used by getfilesize and mkdir. The previous sizes
        ' are "0 B", and the default printer is empty.
        Assert.Contains("p " & h & "\Documents " & h & "\Downloads " & h & "\Pictures " & h & "\Favourites 3 B 0 B 0 B " & h & "\Desktop " & run.Folder & "/a.txt " & run.Folder & "/made 0 B 0 B []", log)
        Assert.Contains("f " & h & "\Music " & h & "\Videos " & h & "\Contacts", log)
        ' %computername% is the machine name in upper case. %appdata% is HOME joined with
        ' "/AppData/Roaming", while the $...$ folders above use a backslash.
        Assert.Contains("e " & Environment.UserName & " " & UCase(Environment.MachineName) & " " & h & " " & h & "/AppData/Roaming mine []", log)
        ' Times vary, so a regex is used. The idle count must be 0, the client name empty, and the
        ' time zone written as UTC with a signed offset.
        Assert.Matches("t=\d\d?:\d\d[^=]* d=" & Regex.Escape(Date.Now.ToShortDateString) & " u=" & Environment.UserName &
            " l=" & Regex.Escape(Date.Now.ToLongDateString) & " lt=\d\d?:\d\d:\d\d[^=]* dm=\S+ dt=\d{4}/\d\d/\d\d \d\d:\d\d:\d\d \S+ fn=\S+ i=0 c= utc=\d{4}-\d\d-\d\d \d\d:\d\d:\d\d z=UTC[+-]\d\d:\d\d", log)
        Assert.Contains("Encrypted/Decrypted String secret is ESUDSB", log)
    End Sub

    ' C19: a real ping of this machine and of a name that does not resolve; a failed test skips
    ' the next command.
    <Fact>
    Public Sub IfServerPingsTheServer()
        Dim host As String = LCase(Environment.MachineName)
        Dim log As String = New ScriptRun().Start(String.Join(vbCrLf, {"debug true",
            "ifserver " & host, "display host up", "ifserver no-such-host.invalid", "display bad up",
            "ifnotserver no-such-host.invalid", "display bad down", "ifnotserver " & host, "display host down"}))

        Assert.Contains("Ping Server " & host & " - OK", log)
        Assert.Contains("NOT Ping Server no-such-host.invalid - OK", log)
        Assert.Contains("host up", log)
        Assert.Contains("bad down", log)
        Assert.DoesNotContain("bad up", log)
        Assert.DoesNotContain("host down", log)
    End Sub

    ' C27: CreateSecurePassword is Triple DES keyed by SHA256 and MD5 of the password, Base64.
    <Fact>
    Public Sub SecurePasswordIsTripleDesKeyedByHashesOfThePassword()
        Using form As New Global.Loginscript.Loginscript()
            ' The form's methods are called directly here, without running any script.
            Dim encoded As String = CStr(form.CreateSecurePassword("secret"))
            ' The UTF-16 bytes of the password are both the hash input and the plaintext that
            ' decryption must give back.
            Dim key As Byte() = Text.Encoding.Unicode.GetBytes("secret")
            Using des As New TripleDESCryptoServiceProvider()
                ' SHA256 yields 32 bytes and MD5 yields 16. Triple DES takes a 24-byte key and an
                ' 8-byte IV, so each hash is cut to those lengths.
                des.Key = SHA256.Create().ComputeHash(key).Take(24).ToArray()
                des.IV = MD5.Create().ComputeHash(key).Take(8).ToArray()
                Dim data As Byte() = Convert.FromBase64String(encoded)
                Assert.Equal("secret", Text.Encoding.Unicode.GetString(des.CreateDecryptor().TransformFinalBlock(data, 0, data.Length)))
            End Using
            ' The same password must also validate through the form's own check.
            Assert.True(CBool(form.ValidateSecurePassword("secret")))
        End Using
    End Sub

End Class
