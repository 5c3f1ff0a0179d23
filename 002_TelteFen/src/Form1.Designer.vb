<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.NameLabel = New System.Windows.Forms.Label
        Me.HolderName = New System.Windows.Forms.TextBox
        Me.MailLabel = New System.Windows.Forms.Label
        Me.Mail = New System.Windows.Forms.TextBox
        Me.CreateButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'NameLabel
        '
        Me.NameLabel.AutoSize = True
        Me.NameLabel.Location = New System.Drawing.Point(12, 15)
        Me.NameLabel.Name = "NameLabel"
        Me.NameLabel.Size = New System.Drawing.Size(38, 13)
        Me.NameLabel.TabIndex = 0
        Me.NameLabel.Text = "Name:"
        '
        'HolderName
        '
        Me.HolderName.Location = New System.Drawing.Point(70, 12)
        Me.HolderName.Name = "HolderName"
        Me.HolderName.Size = New System.Drawing.Size(275, 20)
        Me.HolderName.TabIndex = 1
        '
        'MailLabel
        '
        Me.MailLabel.AutoSize = True
        Me.MailLabel.Location = New System.Drawing.Point(12, 41)
        Me.MailLabel.Name = "MailLabel"
        Me.MailLabel.Size = New System.Drawing.Size(39, 13)
        Me.MailLabel.TabIndex = 2
        Me.MailLabel.Text = "E-mail:"
        '
        'Mail
        '
        Me.Mail.Location = New System.Drawing.Point(70, 38)
        Me.Mail.Name = "Mail"
        Me.Mail.Size = New System.Drawing.Size(275, 20)
        Me.Mail.TabIndex = 3
        '
        'CreateButton
        '
        Me.CreateButton.Location = New System.Drawing.Point(245, 70)
        Me.CreateButton.Name = "CreateButton"
        Me.CreateButton.Size = New System.Drawing.Size(100, 25)
        Me.CreateButton.TabIndex = 4
        Me.CreateButton.Text = "Create"
        Me.CreateButton.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AcceptButton = Me.CreateButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(357, 107)
        Me.Controls.Add(Me.CreateButton)
        Me.Controls.Add(Me.Mail)
        Me.Controls.Add(Me.MailLabel)
        Me.Controls.Add(Me.HolderName)
        Me.Controls.Add(Me.NameLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Create Certificate"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents NameLabel As System.Windows.Forms.Label
    Friend WithEvents HolderName As System.Windows.Forms.TextBox
    Friend WithEvents MailLabel As System.Windows.Forms.Label
    Friend WithEvents Mail As System.Windows.Forms.TextBox
    Friend WithEvents CreateButton As System.Windows.Forms.Button
End Class
