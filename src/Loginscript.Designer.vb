Partial Public Class Loginscript
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'Load sets the size and position of the text boxes.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Heading = New System.Windows.Forms.TextBox()
        Me.ScriptText = New System.Windows.Forms.TextBox()
        Me.Version = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Heading
        '
        Me.Heading.Name = "Heading"
        Me.Heading.ReadOnly = True
        Me.Heading.TabIndex = 0
        '
        'ScriptText
        '
        Me.ScriptText.Multiline = True
        Me.ScriptText.Name = "ScriptText"
        Me.ScriptText.ReadOnly = True
        Me.ScriptText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.ScriptText.TabIndex = 1
        '
        'Version
        '
        Me.Version.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Version.Name = "Version"
        Me.Version.ReadOnly = True
        Me.Version.TabIndex = 2
        Me.Version.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Loginscript
        '
        Me.ClientSize = New System.Drawing.Size(500, 300)
        Me.Controls.Add(Me.Version)
        Me.Controls.Add(Me.ScriptText)
        Me.Controls.Add(Me.Heading)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Loginscript"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Loginscript"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
