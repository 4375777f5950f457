''' <summary>
''' Runs the program as a user does: stubs/start DIR with a Loginscript.ini of the test's own,
''' under a HOME (registry, profile, log, Trash) and a TEMP of the run's own.
''' </summary>
Public Class ScriptRun
    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "loginscript-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Dir As String = Path.Combine(Folder, "run")
    Public ReadOnly Home As String = Path.Combine(Folder, "home")
    Public ReadOnly Environment As New Dictionary(Of String, String)
    ''' <summary>When set, the run is made by this user id (one with no account here), in its own X server.</summary>
    Public UserId As String = ""
    Public Output As String = ""

    Private Shared Function FindRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(folder, "stubs", "start"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        Return folder
    End Function

    ''' <summary>Writes the script, starts the program and waits for it to end; returns the log.</summary>
    Public Function Start(ini As String, Optional switches As String = "nodomain") As String
        Directory.CreateDirectory(Dir)
        Directory.CreateDirectory(Path.Combine(Folder, "tmp"))
        File.WriteAllText(Path.Combine(Dir, "Loginscript.ini"), ini)
        Dim psi As New ProcessStartInfo("bash", """" & Path.Combine(Root, "stubs", "start") & """ """ & Dir & """ " & switches)
        If UserId <> "" Then
            Process.Start("chown", "-R " & UserId & " " & Folder).WaitForExit()
            psi = New ProcessStartInfo("setpriv", "--reuid=" & UserId & " --regid=" & UserId & " --clear-groups bash " & psi.Arguments)
            psi.EnvironmentVariables.Remove("DISPLAY")
        End If
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("HOME") = Home
        psi.EnvironmentVariables("TMPDIR") = Path.Combine(Folder, "tmp")
        For Each setting In Environment
            psi.EnvironmentVariables(setting.Key) = setting.Value
        Next
        Using program As Process = Process.Start(psi)
            Dim errors = program.StandardError.ReadToEndAsync()
            Output = program.StandardOutput.ReadToEnd() & errors.Result
            Assert.True(program.WaitForExit(120000), "the program did not end")
        End Using
        Return Log
    End Function

    Public ReadOnly Property Log As String
        Get
            Dim logfile As String = Path.Combine(Home, "Documents", "Loginscript.log")
            If Not File.Exists(logfile) Then Return ""
            Return File.ReadAllText(logfile)
        End Get
    End Property
End Class
