<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AccountForm
    Inherits BaseForm

    'Windows Formulardesigner benötigt diese Methode.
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

    'Wird vom Windows Formular-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Formular-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Formular-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.HeaderLabel = New System.Windows.Forms.Label()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.ColonLabel = New System.Windows.Forms.Label()
        Me.PasswordTextBox = New System.Windows.Forms.TextBox()
        Me.ConfirmTextBox = New System.Windows.Forms.TextBox()
        Me.FolderDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.InfoLabel = New System.Windows.Forms.Label()
        Me.PrimaryRadio = New System.Windows.Forms.RadioButton()
        Me.SecondaryRadio = New System.Windows.Forms.RadioButton()
        Me.HintLabel = New System.Windows.Forms.Label()
        Me.UserNameTextBox = New System.Windows.Forms.TextBox()
        Me.DomainTextBox = New System.Windows.Forms.TextBox()
        Me.UserLabel = New System.Windows.Forms.Label()
        Me.DomainLabel = New System.Windows.Forms.Label()
        Me.NoteLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'HeaderLabel
        '
        Me.HeaderLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.7!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HeaderLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(34, Byte), Integer), CType(CType(16, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.HeaderLabel.Location = New System.Drawing.Point(64, 22)
        Me.HeaderLabel.Name = "HeaderLabel"
        Me.HeaderLabel.Size = New System.Drawing.Size(393, 50)
        Me.HeaderLabel.TabIndex = 0
        Me.HeaderLabel.Text = "Windows Account Configuration"
        Me.HeaderLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.AutoSize = True
        Me.DescriptionLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DescriptionLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(57, Byte), Integer), CType(CType(57, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.DescriptionLabel.Location = New System.Drawing.Point(50, 39)
        Me.DescriptionLabel.Name = "DescriptionLabel"
        Me.DescriptionLabel.Size = New System.Drawing.Size(164, 31)
        Me.DescriptionLabel.TabIndex = 48
        Me.DescriptionLabel.Text = "Instance Type:"
        '
        'StatusLabel
        '
        Me.StatusLabel.AutoSize = True
        Me.StatusLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusLabel.Location = New System.Drawing.Point(120, 340)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(44, 31)
        Me.StatusLabel.TabIndex = 49
        Me.StatusLabel.Text = "User:"
        '
        'ColonLabel
        '
        Me.ColonLabel.AutoSize = True
        Me.ColonLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ColonLabel.Location = New System.Drawing.Point(120, 397)
        Me.ColonLabel.Name = "ColonLabel"
        Me.ColonLabel.Size = New System.Drawing.Size(62, 31)
        Me.ColonLabel.TabIndex = 64
        Me.ColonLabel.Text = "Pass:"
        '
        'PasswordTextBox
        '
        Me.PasswordTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.PasswordTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PasswordTextBox.ForeColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.PasswordTextBox.Location = New System.Drawing.Point(183, 336)
        Me.PasswordTextBox.Name = "PasswordTextBox"
        Me.PasswordTextBox.Size = New System.Drawing.Size(276, 52)
        Me.PasswordTextBox.TabIndex = 4
        '
        'ConfirmTextBox
        '
        Me.ConfirmTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.ConfirmTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ConfirmTextBox.ForeColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.ConfirmTextBox.Location = New System.Drawing.Point(183, 392)
        Me.ConfirmTextBox.Name = "ConfirmTextBox"
        Me.ConfirmTextBox.Size = New System.Drawing.Size(276, 52)
        Me.ConfirmTextBox.TabIndex = 5
        Me.ConfirmTextBox.UseSystemPasswordChar = True
        '
        'InfoLabel
        '
        Me.InfoLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InfoLabel.Location = New System.Drawing.Point(120, 75)
        Me.InfoLabel.Name = "InfoLabel"
        Me.InfoLabel.Size = New System.Drawing.Size(341, 50)
        Me.InfoLabel.TabIndex = 46
        Me.InfoLabel.Text = "WHen QuabeTor updates a system it needs higher permissions.  The Server mo" &
    "de uses a System account.  Specify the account to use."
        '
        'PrimaryRadio
        '
        Me.PrimaryRadio.AutoSize = True
        Me.PrimaryRadio.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.PrimaryRadio.ForeColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.PrimaryRadio.Location = New System.Drawing.Point(244, 42)
        Me.PrimaryRadio.Name = "PrimaryRadio"
        Me.PrimaryRadio.Size = New System.Drawing.Size(97, 29)
        Me.PrimaryRadio.TabIndex = 3
        Me.PrimaryRadio.Text = "Server"
        Me.PrimaryRadio.UseVisualStyleBackColor = True
        '
        'SecondaryRadio
        '
        Me.SecondaryRadio.AutoSize = True
        Me.SecondaryRadio.Checked = True
        Me.SecondaryRadio.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.SecondaryRadio.ForeColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.SecondaryRadio.Location = New System.Drawing.Point(183, 42)
        Me.SecondaryRadio.Name = "SecondaryRadio"
        Me.SecondaryRadio.Size = New System.Drawing.Size(101, 29)
        Me.SecondaryRadio.TabIndex = 2
        Me.SecondaryRadio.TabStop = True
        Me.SecondaryRadio.Text = "Express"
        Me.SecondaryRadio.UseVisualStyleBackColor = True
        '
        'HintLabel
        '
        Me.HintLabel.AutoSize = True
        Me.HintLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HintLabel.Location = New System.Drawing.Point(120, 448)
        Me.HintLabel.Name = "HintLabel"
        Me.HintLabel.Size = New System.Drawing.Size(433, 31)
        Me.HintLabel.TabIndex = 59
        Me.HintLabel.Text = "Specify the account that is used for the selected mode."
        '
        'UserNameTextBox
        '
        Me.UserNameTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.UserNameTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserNameTextBox.ForeColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.UserNameTextBox.Location = New System.Drawing.Point(183, 228)
        Me.UserNameTextBox.Name = "UserNameTextBox"
        Me.UserNameTextBox.Size = New System.Drawing.Size(276, 52)
        Me.UserNameTextBox.TabIndex = 1
        Me.UserNameTextBox.UseSystemPasswordChar = True
        '
        'DomainTextBox
        '
        Me.DomainTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.DomainTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DomainTextBox.ForeColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.DomainTextBox.Location = New System.Drawing.Point(183, 172)
        Me.DomainTextBox.Name = "DomainTextBox"
        Me.DomainTextBox.Size = New System.Drawing.Size(276, 52)
        Me.DomainTextBox.TabIndex = 0
        '
        'UserLabel
        '
        Me.UserLabel.AutoSize = True
        Me.UserLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserLabel.Location = New System.Drawing.Point(120, 232)
        Me.UserLabel.Name = "UserLabel"
        Me.UserLabel.Size = New System.Drawing.Size(62, 31)
        Me.UserLabel.TabIndex = 45
        Me.UserLabel.Text = "Pass:"
        '
        'DomainLabel
        '
        Me.DomainLabel.AutoSize = True
        Me.DomainLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DomainLabel.Location = New System.Drawing.Point(120, 176)
        Me.DomainLabel.Name = "DomainLabel"
        Me.DomainLabel.Size = New System.Drawing.Size(44, 31)
        Me.DomainLabel.TabIndex = 56
        Me.DomainLabel.Text = "User:"
        '
        'NoteLabel
        '
        Me.NoteLabel.AutoSize = True
        Me.NoteLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NoteLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(57, Byte), Integer), CType(CType(57, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.NoteLabel.Location = New System.Drawing.Point(50, 312)
        Me.NoteLabel.Name = "NoteLabel"
        Me.NoteLabel.Size = New System.Drawing.Size(142, 31)
        Me.NoteLabel.TabIndex = 58
        Me.NoteLabel.Text = "Account Info:"
        '
        'AccountForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.UserNameTextBox)
        Me.Controls.Add(Me.DomainTextBox)
        Me.Controls.Add(Me.UserLabel)
        Me.Controls.Add(Me.DomainLabel)
        Me.Controls.Add(Me.NoteLabel)
        Me.Controls.Add(Me.PrimaryRadio)
        Me.Controls.Add(Me.SecondaryRadio)
        Me.Controls.Add(Me.HintLabel)
        Me.Controls.Add(Me.InfoLabel)
        Me.Controls.Add(Me.ConfirmTextBox)
        Me.Controls.Add(Me.PasswordTextBox)
        Me.Controls.Add(Me.ColonLabel)
        Me.Controls.Add(Me.StatusLabel)
        Me.Controls.Add(Me.DescriptionLabel)
        Me.Controls.Add(Me.HeaderLabel)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "AccountForm"
        Me.Padding = New System.Windows.Forms.Padding(31)
        Me.Size = New System.Drawing.Size(693, 544)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents HeaderLabel As Label
    Friend WithEvents DescriptionLabel As Label
    Friend WithEvents StatusLabel As Label
    Friend WithEvents ColonLabel As Label
    Friend WithEvents PasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ConfirmTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FolderDialog As FolderBrowserDialog
    Friend WithEvents InfoLabel As Label
    Friend WithEvents PrimaryRadio As System.Windows.Forms.RadioButton
    Friend WithEvents SecondaryRadio As System.Windows.Forms.RadioButton
    Friend WithEvents HintLabel As Label
    Friend WithEvents UserNameTextBox As TextBox
    Friend WithEvents DomainTextBox As TextBox
    Friend WithEvents UserLabel As Label
    Friend WithEvents DomainLabel As Label
    Friend WithEvents NoteLabel As Label
End Class
