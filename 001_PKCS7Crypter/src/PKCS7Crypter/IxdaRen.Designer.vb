Namespace PKCS7Crypter
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IxdaRen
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(IxdaRen))
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Stores = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.AlwaysFolderButton = New System.Windows.Forms.Button()
        Me.AlwaysFolder = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.FolderButton = New System.Windows.Forms.Button()
        Me.folder = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.AddressbookStore = New System.Windows.Forms.CheckBox()
        Me.MyStore = New System.Windows.Forms.CheckBox()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.logo = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Stores.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(448, 71)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(334, 49)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Select file to Encrypt"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Stores
        '
        Me.Stores.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Stores.Controls.Add(Me.TabPage1)
        Me.Stores.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Stores.Location = New System.Drawing.Point(12, 199)
        Me.Stores.Name = "Stores"
        Me.Stores.SelectedIndex = 0
        Me.Stores.Size = New System.Drawing.Size(770, 213)
        Me.Stores.TabIndex = 2
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.AlwaysFolderButton)
        Me.TabPage1.Controls.Add(Me.AlwaysFolder)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.FolderButton)
        Me.TabPage1.Controls.Add(Me.folder)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.AddressbookStore)
        Me.TabPage1.Controls.Add(Me.MyStore)
        Me.TabPage1.Location = New System.Drawing.Point(4, 25)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(762, 184)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Stores"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'AlwaysFolderButton
        '
        Me.AlwaysFolderButton.Location = New System.Drawing.Point(699, 140)
        Me.AlwaysFolderButton.Name = "AlwaysFolderButton"
        Me.AlwaysFolderButton.Size = New System.Drawing.Size(48, 22)
        Me.AlwaysFolderButton.TabIndex = 7
        Me.AlwaysFolderButton.Text = "..."
        Me.AlwaysFolderButton.UseVisualStyleBackColor = True
        '
        'AlwaysFolder
        '
        Me.AlwaysFolder.Location = New System.Drawing.Point(18, 140)
        Me.AlwaysFolder.Name = "AlwaysFolder"
        Me.AlwaysFolder.Size = New System.Drawing.Size(675, 22)
        Me.AlwaysFolder.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 114)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(196, 16)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Always use certificates in folder:"
        '
        'FolderButton
        '
        Me.FolderButton.Location = New System.Drawing.Point(699, 80)
        Me.FolderButton.Name = "FolderButton"
        Me.FolderButton.Size = New System.Drawing.Size(48, 22)
        Me.FolderButton.TabIndex = 4
        Me.FolderButton.Text = "..."
        Me.FolderButton.UseVisualStyleBackColor = True
        '
        'folder
        '
        Me.folder.Location = New System.Drawing.Point(18, 80)
        Me.folder.Name = "folder"
        Me.folder.Size = New System.Drawing.Size(675, 22)
        Me.folder.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 58)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(160, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Use Certificates in Folder:"
        '
        'AddressbookStore
        '
        Me.AddressbookStore.AutoSize = True
        Me.AddressbookStore.Location = New System.Drawing.Point(116, 19)
        Me.AddressbookStore.Name = "AddressbookStore"
        Me.AddressbookStore.Size = New System.Drawing.Size(144, 20)
        Me.AddressbookStore.TabIndex = 1
        Me.AddressbookStore.Text = "Addressbook Store"
        Me.AddressbookStore.UseVisualStyleBackColor = True
        '
        'MyStore
        '
        Me.MyStore.AutoSize = True
        Me.MyStore.Location = New System.Drawing.Point(18, 19)
        Me.MyStore.Name = "MyStore"
        Me.MyStore.Size = New System.Drawing.Size(80, 20)
        Me.MyStore.TabIndex = 0
        Me.MyStore.Text = "My Store"
        Me.MyStore.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button2.Location = New System.Drawing.Point(448, 12)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(334, 49)
        Me.Button2.TabIndex = 3
        Me.Button2.Text = "Select file to Decrypt"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'ListBox1
        '
        Me.ListBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.ItemHeight = 16
        Me.ListBox1.Location = New System.Drawing.Point(12, 455)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.ScrollAlwaysVisible = True
        Me.ListBox1.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.ListBox1.Size = New System.Drawing.Size(766, 100)
        Me.ListBox1.TabIndex = 4
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 574)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(794, 22)
        Me.StatusStrip1.TabIndex = 5
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(0, 17)
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(9, 436)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(75, 16)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Recipients:"
        '
        'logo
        '
        Me.logo.BackColor = System.Drawing.Color.White
        Me.logo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.logo.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.logo.FlatAppearance.BorderSize = 0
        Me.logo.FlatAppearance.MouseDownBackColor = System.Drawing.Color.White
        Me.logo.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White
        Me.logo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.logo.ForeColor = System.Drawing.SystemColors.Window
        Me.logo.Location = New System.Drawing.Point(12, 12)
        Me.logo.Name = "logo"
        Me.logo.Size = New System.Drawing.Size(417, 168)
        Me.logo.TabIndex = 8
        Me.logo.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.logo.UseVisualStyleBackColor = False
        '
        'Button3
        '
        Me.Button3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button3.Enabled = False
        Me.Button3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button3.Location = New System.Drawing.Point(448, 131)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(334, 49)
        Me.Button3.TabIndex = 9
        Me.Button3.Text = "Do Crypto Operation"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'IxdaRen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(794, 596)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.logo)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.ListBox1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Stores)
        Me.Controls.Add(Me.Button1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "IxdaRen"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Selravio PKCS #7 Crypter"
        Me.Stores.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Stores As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents MyStore As System.Windows.Forms.CheckBox
    Friend WithEvents AddressbookStore As System.Windows.Forms.CheckBox
    Friend WithEvents FolderButton As System.Windows.Forms.Button
    Friend WithEvents folder As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents AlwaysFolderButton As System.Windows.Forms.Button
    Friend WithEvents AlwaysFolder As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents logo As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button

End Class
End Namespace
