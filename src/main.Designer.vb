<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class main
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fbdFolderBrowse = New System.Windows.Forms.FolderBrowserDialog
        Me.txtRootFolder = New System.Windows.Forms.TextBox
        Me.btnBrowseRoot = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmbZone = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmbCostume = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.btnPatch = New System.Windows.Forms.Button
        Me.txtLog = New System.Windows.Forms.TextBox
        Me.btnReadme = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'txtRootFolder
        '
        Me.txtRootFolder.Location = New System.Drawing.Point(10, 25)
        Me.txtRootFolder.Name = "txtRootFolder"
        Me.txtRootFolder.ReadOnly = True
        Me.txtRootFolder.Size = New System.Drawing.Size(300, 20)
        Me.txtRootFolder.TabIndex = 0
        '
        'btnBrowseRoot
        '
        Me.btnBrowseRoot.Location = New System.Drawing.Point(316, 25)
        Me.btnBrowseRoot.Name = "btnBrowseRoot"
        Me.btnBrowseRoot.Size = New System.Drawing.Size(93, 20)
        Me.btnBrowseRoot.TabIndex = 1
        Me.btnBrowseRoot.Text = "Browse"
        Me.btnBrowseRoot.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(153, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Location of PSP_GAME Folder"
        '
        'cmbZone
        '
        Me.cmbZone.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbZone.Enabled = False
        Me.cmbZone.FormattingEnabled = True
        Me.cmbZone.Location = New System.Drawing.Point(10, 64)
        Me.cmbZone.Name = "cmbZone"
        Me.cmbZone.Size = New System.Drawing.Size(298, 21)
        Me.cmbZone.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(104, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Demo Start Location"
        '
        'cmbCostume
        '
        Me.cmbCostume.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCostume.Enabled = False
        Me.cmbCostume.FormattingEnabled = True
        Me.cmbCostume.Location = New System.Drawing.Point(10, 103)
        Me.cmbCostume.Name = "cmbCostume"
        Me.cmbCostume.Size = New System.Drawing.Size(199, 21)
        Me.cmbCostume.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 87)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Costume"
        '
        'btnPatch
        '
        Me.btnPatch.Enabled = False
        Me.btnPatch.Location = New System.Drawing.Point(215, 91)
        Me.btnPatch.Name = "btnPatch"
        Me.btnPatch.Size = New System.Drawing.Size(93, 33)
        Me.btnPatch.TabIndex = 7
        Me.btnPatch.Text = "Patch"
        Me.btnPatch.UseVisualStyleBackColor = True
        '
        'txtLog
        '
        Me.txtLog.BackColor = System.Drawing.SystemColors.ControlText
        Me.txtLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLog.ForeColor = System.Drawing.SystemColors.Menu
        Me.txtLog.Location = New System.Drawing.Point(14, 141)
        Me.txtLog.MaxLength = 1000000
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(394, 176)
        Me.txtLog.TabIndex = 8
        Me.txtLog.WordWrap = False
        '
        'btnReadme
        '
        Me.btnReadme.Enabled = False
        Me.btnReadme.Location = New System.Drawing.Point(316, 91)
        Me.btnReadme.Name = "btnReadme"
        Me.btnReadme.Size = New System.Drawing.Size(93, 33)
        Me.btnReadme.TabIndex = 9
        Me.btnReadme.Text = "View Readme"
        Me.btnReadme.UseVisualStyleBackColor = True
        Me.btnReadme.Visible = False
        '
        'main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(420, 325)
        Me.Controls.Add(Me.btnReadme)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.btnPatch)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmbCostume)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmbZone)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnBrowseRoot)
        Me.Controls.Add(Me.txtRootFolder)
        Me.Name = "main"
        Me.Text = "SH0 Demo Autopatcher"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents fbdFolderBrowse As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents txtRootFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseRoot As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbZone As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbCostume As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnPatch As System.Windows.Forms.Button
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents btnReadme As System.Windows.Forms.Button

End Class
