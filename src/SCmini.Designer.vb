<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SCmini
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SCmini))
        Me.buttoninstalacja = New System.Windows.Forms.Button
        Me.Buttonexit = New System.Windows.Forms.Button
        Me.TextBoxstatus = New System.Windows.Forms.TextBox
        Me.ComboBoxlanguage = New System.Windows.Forms.ComboBox
        Me.Button_update = New System.Windows.Forms.Button
        Me.Button_advanced = New System.Windows.Forms.Button
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.Radio_kathrein = New System.Windows.Forms.RadioButton
        Me.Radio_ipbox = New System.Windows.Forms.RadioButton
        Me.Radio_Octan = New System.Windows.Forms.RadioButton
        Me.SuspendLayout()
        '
        'buttoninstalacja
        '
        Me.buttoninstalacja.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.buttoninstalacja.ForeColor = System.Drawing.Color.Green
        Me.buttoninstalacja.Location = New System.Drawing.Point(12, 12)
        Me.buttoninstalacja.Name = "buttoninstalacja"
        Me.buttoninstalacja.Size = New System.Drawing.Size(231, 23)
        Me.buttoninstalacja.TabIndex = 0
        Me.buttoninstalacja.Text = "Instalacja SoftUSB2 i E2"
        Me.buttoninstalacja.UseVisualStyleBackColor = True
        '
        'Buttonexit
        '
        Me.Buttonexit.ForeColor = System.Drawing.Color.Red
        Me.Buttonexit.Location = New System.Drawing.Point(12, 105)
        Me.Buttonexit.Name = "Buttonexit"
        Me.Buttonexit.Size = New System.Drawing.Size(231, 23)
        Me.Buttonexit.TabIndex = 1
        Me.Buttonexit.Text = "Wyjście"
        Me.Buttonexit.UseVisualStyleBackColor = True
        '
        'TextBoxstatus
        '
        Me.TextBoxstatus.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxstatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.TextBoxstatus.ForeColor = System.Drawing.Color.Red
        Me.TextBoxstatus.Location = New System.Drawing.Point(12, 137)
        Me.TextBoxstatus.MaxLength = 30
        Me.TextBoxstatus.Name = "TextBoxstatus"
        Me.TextBoxstatus.ReadOnly = True
        Me.TextBoxstatus.Size = New System.Drawing.Size(231, 13)
        Me.TextBoxstatus.TabIndex = 2
        Me.TextBoxstatus.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.TextBoxstatus.Visible = False
        '
        'ComboBoxlanguage
        '
        Me.ComboBoxlanguage.Enabled = False
        Me.ComboBoxlanguage.FormattingEnabled = True
        Me.ComboBoxlanguage.Items.AddRange(New Object() {"PL"})
        Me.ComboBoxlanguage.Location = New System.Drawing.Point(12, 134)
        Me.ComboBoxlanguage.Name = "ComboBoxlanguage"
        Me.ComboBoxlanguage.Size = New System.Drawing.Size(53, 21)
        Me.ComboBoxlanguage.TabIndex = 3
        Me.ComboBoxlanguage.Visible = False
        '
        'Button_update
        '
        Me.Button_update.Enabled = False
        Me.Button_update.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.Button_update.ForeColor = System.Drawing.Color.Blue
        Me.Button_update.Location = New System.Drawing.Point(12, 45)
        Me.Button_update.Name = "Button_update"
        Me.Button_update.Size = New System.Drawing.Size(231, 23)
        Me.Button_update.TabIndex = 4
        Me.Button_update.Text = "Instalacja nowej wersji E2 (update)"
        Me.Button_update.UseVisualStyleBackColor = True
        '
        'Button_advanced
        '
        Me.Button_advanced.Enabled = False
        Me.Button_advanced.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.Button_advanced.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Button_advanced.Location = New System.Drawing.Point(12, 76)
        Me.Button_advanced.Name = "Button_advanced"
        Me.Button_advanced.Size = New System.Drawing.Size(231, 23)
        Me.Button_advanced.TabIndex = 5
        Me.Button_advanced.Text = "Opcje zaawansowane"
        Me.Button_advanced.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Radio_kathrein
        '
        Me.Radio_kathrein.AutoSize = True
        Me.Radio_kathrein.Checked = True
        Me.Radio_kathrein.Location = New System.Drawing.Point(179, 135)
        Me.Radio_kathrein.Name = "Radio_kathrein"
        Me.Radio_kathrein.Size = New System.Drawing.Size(64, 17)
        Me.Radio_kathrein.TabIndex = 6
        Me.Radio_kathrein.TabStop = True
        Me.Radio_kathrein.Text = "Kathrein"
        Me.Radio_kathrein.UseVisualStyleBackColor = True
        '
        'Radio_ipbox
        '
        Me.Radio_ipbox.AutoSize = True
        Me.Radio_ipbox.Location = New System.Drawing.Point(0, 134)
        Me.Radio_ipbox.Name = "Radio_ipbox"
        Me.Radio_ipbox.Size = New System.Drawing.Size(52, 17)
        Me.Radio_ipbox.TabIndex = 7
        Me.Radio_ipbox.Text = "IpBox"
        Me.Radio_ipbox.UseVisualStyleBackColor = True
        Me.Radio_ipbox.Visible = False
        '
        'Radio_Octan
        '
        Me.Radio_Octan.AutoSize = True
        Me.Radio_Octan.Location = New System.Drawing.Point(107, 134)
        Me.Radio_Octan.Name = "Radio_Octan"
        Me.Radio_Octan.Size = New System.Drawing.Size(66, 17)
        Me.Radio_Octan.TabIndex = 8
        Me.Radio_Octan.TabStop = True
        Me.Radio_Octan.Text = "Octagon"
        Me.Radio_Octan.UseVisualStyleBackColor = True
        '
        'SCmini
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(257, 162)
        Me.Controls.Add(Me.Radio_Octan)
        Me.Controls.Add(Me.Radio_ipbox)
        Me.Controls.Add(Me.Radio_kathrein)
        Me.Controls.Add(Me.Button_advanced)
        Me.Controls.Add(Me.Button_update)
        Me.Controls.Add(Me.ComboBoxlanguage)
        Me.Controls.Add(Me.TextBoxstatus)
        Me.Controls.Add(Me.Buttonexit)
        Me.Controls.Add(Me.buttoninstalacja)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SCmini"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "E2 instalator"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents buttoninstalacja As System.Windows.Forms.Button
    Friend WithEvents Buttonexit As System.Windows.Forms.Button
    Friend WithEvents TextBoxstatus As System.Windows.Forms.TextBox
    Friend WithEvents ComboBoxlanguage As System.Windows.Forms.ComboBox
    Friend WithEvents Button_update As System.Windows.Forms.Button
    Friend WithEvents Button_advanced As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Radio_kathrein As System.Windows.Forms.RadioButton
    Friend WithEvents Radio_ipbox As System.Windows.Forms.RadioButton
    Friend WithEvents Radio_Octan As System.Windows.Forms.RadioButton

End Class
