Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms

Public Class ProgramTests

    ' Load (run in-process: Shown runs the script and calls End) lays the window out from the cfg.
    <Fact>
    Public Sub LoadLaysOutTheWindowFromTheCfgFile()
        Dim cfg As String = Path.GetTempFileName()
        File.WriteAllLines(cfg, {"HEIGHT=400", "width = 600", "color=Red", "noise", "depth=9"})
        Dim type As Type = GetType(Global.Loginscript.Loginscript), flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Using form As New Global.Loginscript.Loginscript()
            type.GetField("cfgFile", flags).SetValue(form, cfg)
            type.GetField("noDomain", flags).SetValue(form, True) ' the test host has no nodomain switch
            type.GetMethod("Loginscript_Load", flags).Invoke(form, {form, EventArgs.Empty})
            Dim heading As Control = form.Controls("Heading"), text As Control = form.Controls("ScriptText"), version As Control = form.Controls("Version")
            Assert.Equal(New Size(600, 400), form.Size)
            Assert.Equal(Color.Red.ToArgb(), form.BackColor.ToArgb())
            Dim h As Integer = heading.Height ' 25 as Load sets it; Mono keeps a one-line box's own height
            Assert.Equal(New Rectangle(5, 5, 590, h), heading.Bounds)
            Assert.Equal(New Rectangle(5, 5 + h, 590, 390 - h), text.Bounds)
            Assert.Matches("^Version \d\.\d $", version.Text)
            Assert.Equal(text.Bottom - version.Height - 1, version.Top)
            Assert.Equal(595 - version.Width, version.Left)
            Assert.False(heading.Enabled Or text.Enabled Or version.Enabled)
        End Using
        File.Delete(cfg)
    End Sub

End Class
