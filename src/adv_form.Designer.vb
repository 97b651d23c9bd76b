<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class adv_form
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
        Me.Button_kopia_e2 = New System.Windows.Forms.Button()
        Me.Button_rozpakowanie_e2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Button_telnet = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Button_kopia_e2
        '
        Me.Button_kopia_e2.Location = New System.Drawing.Point(12, 12)
        Me.Button_kopia_e2.Name = "Button_kopia_e2"
        Me.Button_kopia_e2.Size = New System.Drawing.Size(235, 23)
        Me.Button_kopia_e2.TabIndex = 1
        Me.Button_kopia_e2.Text = "Kopia/przywracanie ustawień E2"
        Me.Button_kopia_e2.UseVisualStyleBackColor = True
        '
        'Button_rozpakowanie_e2
        '
        Me.Button_rozpakowanie_e2.Location = New System.Drawing.Point(12, 41)
        Me.Button_rozpakowanie_e2.Name = "Button_rozpakowanie_e2"
        Me.Button_rozpakowanie_e2.Size = New System.Drawing.Size(235, 23)
        Me.Button_rozpakowanie_e2.TabIndex = 2
        Me.Button_rozpakowanie_e2.Text = "Rozpakowanie/Instalacja nowej dystrybucji E2"
        Me.Button_rozpakowanie_e2.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(12, 70)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(183, 23)
        Me.Button3.TabIndex = 3
        Me.Button3.Text = "Zarządzanie BootMenu"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.ForeColor = System.Drawing.Color.Red
        Me.Cancel_Button.Location = New System.Drawing.Point(12, 99)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(235, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Powrót do menu głównego"
        '
        'Button_telnet
        '
        Me.Button_telnet.Location = New System.Drawing.Point(201, 70)
        Me.Button_telnet.Name = "Button_telnet"
        Me.Button_telnet.Size = New System.Drawing.Size(46, 23)
        Me.Button_telnet.TabIndex = 4
        Me.Button_telnet.Text = "Telnet"
        Me.Button_telnet.UseVisualStyleBackColor = True
        '
        'adv_form
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(255, 130)
        Me.Controls.Add(Me.Button_telnet)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button_rozpakowanie_e2)
        Me.Controls.Add(Me.Button_kopia_e2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "adv_form"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Opcje zaawansowane"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Button_kopia_e2 As System.Windows.Forms.Button
    Friend WithEvents Button_rozpakowanie_e2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents Button_telnet As System.Windows.Forms.Button

End Class
