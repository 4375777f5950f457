Imports System.Reflection

Public Class GroupTests

    ' G: with nodomain the group list is empty: every "in" test fails, every "not in" passes.
    <Fact>
    Public Sub GroupCommandsWithoutADomain()
        ' ifgroup, ifonegroup and ifnotgroup each gate the display line after them. The single
        ' check that no skip text appears covers all five gated displays. Script Engine Completed
        ' shows that the group, OU and LDAP listing commands let the run finish.
        Dim log As String = New ScriptRun().Start(String.Join(vbCrLf, {"debug true",
            "ifgroup Staff", "display skip1", "ifgroup Staff,Admins", "display skip2",
            "ifonegroup Staff", "display skip3", "ifonegroup Staff,Admins", "display skip4",
            "ifnotgroup Staff", "display shown1", "ifnotgroup Staff,Admins", "display shown2",
            "displaygroups", "getougroup OU=Staff,DC=corp", "displayougroups", "ldapinfo",
            "if user in Staff", "display skip5", "if user notin Staff", "display shown3"}))

        Assert.Contains("Users Active Directory Groups", log)
        Assert.Contains("No Groups have been retrieved.", log)
        Assert.Contains("user in Staff - FALSE", log)
        Assert.Contains("user notin Staff - TRUE", log)
        Assert.Contains("shown1", log)
        Assert.Contains("shown2", log)
        Assert.Contains("shown3", log)
        Assert.DoesNotContain("skip", log)
        Assert.Contains("Script Engine Completed.", log)
    End Sub

    ' G: EvaluateIf's group and OU rules with a group list of the test's own.
    <Fact>
    Public Sub EvaluateIfMatchesGroupsAndOUs()
        Using form As New Global.Loginscript.Loginscript()
            ' The form's private fields are set through reflection, so EvaluateIf is tested
            ' without a real directory lookup.
            Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
            Dim type As Type = GetType(Global.Loginscript.Loginscript)
            ' The list holds one entry with a domain prefix in lower case. STAFF matching it shows
            ' the group name is compared after the prefix and without regard to case.
            type.GetField("UserGroup", flags).SetValue(form, New List(Of String) From {"corp\staff"})
            type.GetField("DomainName", flags).SetValue(form, "CORP")
            type.GetField("noDomain", flags).SetValue(form, True)

            Assert.True(form.EvaluateIf("user in STAFF"))
            Assert.False(form.EvaluateIf("user in Admins"))
            Assert.False(form.EvaluateIf("user notin Staff"))
            Assert.True(form.EvaluateIf("user notin Admins"))
            ' With this list an OU path matches nothing, so in gives false and notin gives true.
            Assert.False(form.EvaluateIf("user in OU=Staff,DC=corp"))
            Assert.True(form.EvaluateIf("user notin OU=Staff,DC=corp"))
        End Using
    End Sub

End Class
