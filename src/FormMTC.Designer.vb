<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMTC
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TextBoxmtcresponse = New System.Windows.Forms.TextBox()
        Me.TextBoxMTCcommand = New System.Windows.Forms.TextBox()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.Buttonexitmtc = New System.Windows.Forms.Button()
        Me.ListBoxcommands = New System.Windows.Forms.ListBox()
        Me.Button_standby = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button_config_sieci = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TextBoxmtcresponse
        '
        Me.TextBoxmtcresponse.BackColor = System.Drawing.Color.MidnightBlue
        Me.TextBoxmtcresponse.CausesValidation = False
        Me.TextBoxmtcresponse.Font = New System.Drawing.Font("Lucida Console", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TextBoxmtcresponse.ForeColor = System.Drawing.Color.White
        Me.TextBoxmtcresponse.Location = New System.Drawing.Point(1, 2)
        Me.TextBoxmtcresponse.Multiline = True
        Me.TextBoxmtcresponse.Name = "TextBoxmtcresponse"
        Me.TextBoxmtcresponse.ReadOnly = True
        Me.TextBoxmtcresponse.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxmtcresponse.Size = New System.Drawing.Size(650, 503)
        Me.TextBoxmtcresponse.TabIndex = 0
        Me.TextBoxmtcresponse.TabStop = False
        '
        'TextBoxMTCcommand
        '
        Me.TextBoxMTCcommand.AcceptsReturn = True
        Me.TextBoxMTCcommand.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TextBoxMTCcommand.Location = New System.Drawing.Point(1, 507)
        Me.TextBoxMTCcommand.Name = "TextBoxMTCcommand"
        Me.TextBoxMTCcommand.Size = New System.Drawing.Size(650, 22)
        Me.TextBoxMTCcommand.TabIndex = 1
        '
        'ButtonOK
        '
        Me.ButtonOK.Location = New System.Drawing.Point(654, 507)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(40, 23)
        Me.ButtonOK.TabIndex = 4
        Me.ButtonOK.Text = "Send"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'Buttonexitmtc
        '
        Me.Buttonexitmtc.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Buttonexitmtc.ForeColor = System.Drawing.Color.Red
        Me.Buttonexitmtc.Location = New System.Drawing.Point(700, 507)
        Me.Buttonexitmtc.Name = "Buttonexitmtc"
        Me.Buttonexitmtc.Size = New System.Drawing.Size(40, 23)
        Me.Buttonexitmtc.TabIndex = 5
        Me.Buttonexitmtc.Text = "Exit"
        Me.Buttonexitmtc.UseVisualStyleBackColor = True
        '
        'ListBoxcommands
        '
        Me.ListBoxcommands.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ListBoxcommands.FormattingEnabled = True
        Me.ListBoxcommands.ItemHeight = 20
        Me.ListBoxcommands.Location = New System.Drawing.Point(1, 538)
        Me.ListBoxcommands.Name = "ListBoxcommands"
        Me.ListBoxcommands.Size = New System.Drawing.Size(739, 144)
        Me.ListBoxcommands.TabIndex = 6
        '
        'Button_standby
        '
        Me.Button_standby.Location = New System.Drawing.Point(6, 19)
        Me.Button_standby.Name = "Button_standby"
        Me.Button_standby.Size = New System.Drawing.Size(73, 23)
        Me.Button_standby.TabIndex = 7
        Me.Button_standby.Text = "Standby"
        Me.Button_standby.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(6, 19)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(74, 23)
        Me.Button2.TabIndex = 8
        Me.Button2.Text = "Standby"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Button3)
        Me.GroupBox1.Controls.Add(Me.Button2)
        Me.GroupBox1.Location = New System.Drawing.Point(654, 2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(86, 257)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Enigma2"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(6, 48)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(74, 23)
        Me.Button3.TabIndex = 9
        Me.Button3.Text = "Reboot"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button_config_sieci
        '
        Me.Button_config_sieci.Location = New System.Drawing.Point(6, 48)
        Me.Button_config_sieci.Name = "Button_config_sieci"
        Me.Button_config_sieci.Size = New System.Drawing.Size(74, 39)
        Me.Button_config_sieci.TabIndex = 10
        Me.Button_config_sieci.Text = "Konfiguruj sieć dla E2"
        Me.Button_config_sieci.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Button_config_sieci)
        Me.GroupBox2.Controls.Add(Me.Button_standby)
        Me.GroupBox2.Location = New System.Drawing.Point(654, 265)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(85, 236)
        Me.GroupBox2.TabIndex = 10
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "MOD"
        '
        'FormMTC
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnablePreventFocusChange
        Me.ClientSize = New System.Drawing.Size(742, 702)
        Me.ControlBox = False
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.ListBoxcommands)
        Me.Controls.Add(Me.Buttonexitmtc)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.TextBoxMTCcommand)
        Me.Controls.Add(Me.TextBoxmtcresponse)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(1000, 740)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(670, 740)
        Me.Name = "FormMTC"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Telnet"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBoxmtcresponse As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxMTCcommand As System.Windows.Forms.TextBox
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents Buttonexitmtc As System.Windows.Forms.Button
    Friend WithEvents ListBoxcommands As System.Windows.Forms.ListBox
    Friend WithEvents Button_standby As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Button_config_sieci As System.Windows.Forms.Button
End Class
