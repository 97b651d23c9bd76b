<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BootMenu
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
        Me.TextBoxsoftusb2 = New System.Windows.Forms.TextBox()
        Me.Button_wybierz = New System.Windows.Forms.Button()
        Me.TextBoxobraz = New System.Windows.Forms.TextBox()
        Me.Label_pozycja = New System.Windows.Forms.Label()
        Me.NumericUpDownpozycja = New System.Windows.Forms.NumericUpDown()
        Me.Label_etykieta = New System.Windows.Forms.Label()
        Me.TextBoxetykieta = New System.Windows.Forms.TextBox()
        Me.Button_zapisz = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.status = New System.Windows.Forms.Label()
        CType(Me.NumericUpDownpozycja, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TextBoxsoftusb2
        '
        Me.TextBoxsoftusb2.Location = New System.Drawing.Point(12, 12)
        Me.TextBoxsoftusb2.Multiline = True
        Me.TextBoxsoftusb2.Name = "TextBoxsoftusb2"
        Me.TextBoxsoftusb2.ReadOnly = True
        Me.TextBoxsoftusb2.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxsoftusb2.Size = New System.Drawing.Size(460, 200)
        Me.TextBoxsoftusb2.TabIndex = 0
        '
        'Button_wybierz
        '
        Me.Button_wybierz.Location = New System.Drawing.Point(12, 220)
        Me.Button_wybierz.Name = "Button_wybierz"
        Me.Button_wybierz.Size = New System.Drawing.Size(120, 23)
        Me.Button_wybierz.TabIndex = 1
        Me.Button_wybierz.Text = "Wybierz image..."
        Me.Button_wybierz.UseVisualStyleBackColor = True
        '
        'TextBoxobraz
        '
        Me.TextBoxobraz.Location = New System.Drawing.Point(138, 222)
        Me.TextBoxobraz.Name = "TextBoxobraz"
        Me.TextBoxobraz.ReadOnly = True
        Me.TextBoxobraz.Size = New System.Drawing.Size(334, 20)
        Me.TextBoxobraz.TabIndex = 2
        '
        'Label_pozycja
        '
        Me.Label_pozycja.AutoSize = True
        Me.Label_pozycja.Location = New System.Drawing.Point(12, 254)
        Me.Label_pozycja.Name = "Label_pozycja"
        Me.Label_pozycja.Size = New System.Drawing.Size(47, 13)
        Me.Label_pozycja.Text = "Pozycja:"
        '
        'NumericUpDownpozycja
        '
        Me.NumericUpDownpozycja.Location = New System.Drawing.Point(65, 252)
        Me.NumericUpDownpozycja.Maximum = New Decimal(New Integer() {9, 0, 0, 0})
        Me.NumericUpDownpozycja.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownpozycja.Name = "NumericUpDownpozycja"
        Me.NumericUpDownpozycja.Size = New System.Drawing.Size(40, 20)
        Me.NumericUpDownpozycja.TabIndex = 3
        Me.NumericUpDownpozycja.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'Label_etykieta
        '
        Me.Label_etykieta.AutoSize = True
        Me.Label_etykieta.Location = New System.Drawing.Point(115, 254)
        Me.Label_etykieta.Name = "Label_etykieta"
        Me.Label_etykieta.Size = New System.Drawing.Size(49, 13)
        Me.Label_etykieta.Text = "Etykieta:"
        '
        'TextBoxetykieta
        '
        Me.TextBoxetykieta.Location = New System.Drawing.Point(170, 252)
        Me.TextBoxetykieta.Name = "TextBoxetykieta"
        Me.TextBoxetykieta.Size = New System.Drawing.Size(180, 20)
        Me.TextBoxetykieta.TabIndex = 4
        '
        'Button_zapisz
        '
        Me.Button_zapisz.Location = New System.Drawing.Point(356, 250)
        Me.Button_zapisz.Name = "Button_zapisz"
        Me.Button_zapisz.Size = New System.Drawing.Size(116, 23)
        Me.Button_zapisz.TabIndex = 5
        Me.Button_zapisz.Text = "Zapisz pozycję"
        Me.Button_zapisz.UseVisualStyleBackColor = True
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.ForeColor = System.Drawing.Color.Red
        Me.Cancel_Button.Location = New System.Drawing.Point(356, 283)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(116, 23)
        Me.Cancel_Button.TabIndex = 6
        Me.Cancel_Button.Text = "Zamknij"
        '
        'status
        '
        Me.status.Location = New System.Drawing.Point(12, 288)
        Me.status.Name = "status"
        Me.status.Size = New System.Drawing.Size(338, 13)
        '
        'BootMenu
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(484, 315)
        Me.Controls.Add(Me.status)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.Button_zapisz)
        Me.Controls.Add(Me.TextBoxetykieta)
        Me.Controls.Add(Me.Label_etykieta)
        Me.Controls.Add(Me.NumericUpDownpozycja)
        Me.Controls.Add(Me.Label_pozycja)
        Me.Controls.Add(Me.TextBoxobraz)
        Me.Controls.Add(Me.Button_wybierz)
        Me.Controls.Add(Me.TextBoxsoftusb2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BootMenu"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Zarządzanie BootMenu"
        CType(Me.NumericUpDownpozycja, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBoxsoftusb2 As System.Windows.Forms.TextBox
    Friend WithEvents Button_wybierz As System.Windows.Forms.Button
    Friend WithEvents TextBoxobraz As System.Windows.Forms.TextBox
    Friend WithEvents Label_pozycja As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownpozycja As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label_etykieta As System.Windows.Forms.Label
    Friend WithEvents TextBoxetykieta As System.Windows.Forms.TextBox
    Friend WithEvents Button_zapisz As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents status As System.Windows.Forms.Label

End Class
