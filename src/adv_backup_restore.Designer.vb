<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class adv_backup_restore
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
        Me.Button_kopia = New System.Windows.Forms.Button()
        Me.Button_przywracanie = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Button_kopia
        '
        Me.Button_kopia.Location = New System.Drawing.Point(12, 12)
        Me.Button_kopia.Name = "Button_kopia"
        Me.Button_kopia.Size = New System.Drawing.Size(235, 23)
        Me.Button_kopia.TabIndex = 0
        Me.Button_kopia.Text = "Kopia ustawień E2"
        Me.Button_kopia.UseVisualStyleBackColor = True
        '
        'Button_przywracanie
        '
        Me.Button_przywracanie.Location = New System.Drawing.Point(12, 41)
        Me.Button_przywracanie.Name = "Button_przywracanie"
        Me.Button_przywracanie.Size = New System.Drawing.Size(235, 23)
        Me.Button_przywracanie.TabIndex = 1
        Me.Button_przywracanie.Text = "Przywracanie ustawień E2"
        Me.Button_przywracanie.UseVisualStyleBackColor = True
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.ForeColor = System.Drawing.Color.Red
        Me.Cancel_Button.Location = New System.Drawing.Point(12, 70)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(235, 23)
        Me.Cancel_Button.TabIndex = 2
        Me.Cancel_Button.Text = "Powrót"
        '
        'adv_backup_restore
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(259, 102)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.Button_przywracanie)
        Me.Controls.Add(Me.Button_kopia)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "adv_backup_restore"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Kopia/przywracanie ustawień E2"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Button_kopia As System.Windows.Forms.Button
    Friend WithEvents Button_przywracanie As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
