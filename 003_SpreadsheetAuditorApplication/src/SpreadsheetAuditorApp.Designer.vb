<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SpreadsheetAuditorApp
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SpreadsheetAuditorApp))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TSRefresh = New System.Windows.Forms.Button()
        Me.TSAbout = New System.Windows.Forms.Button()
        Me.TSHelp = New System.Windows.Forms.Button()
        Me.TSOptions = New System.Windows.Forms.Button()
        Me.TSDependentsGrouped = New System.Windows.Forms.CheckBox()
        Me.TSPrecedentsGrouped = New System.Windows.Forms.CheckBox()
        Me.TSDependentsLevels = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TSPrecedentsLevels = New System.Windows.Forms.NumericUpDown()
        Me.TSCompare = New System.Windows.Forms.Button()
        Me.TSOpen = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.RegLabel = New System.Windows.Forms.Label()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.CopyrightLabel = New System.Windows.Forms.Label()
        Me.VersionLabel = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lclGRID = New Spreadsheet_Auditor_Application.SSAFile()
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        CType(Me.TSDependentsLevels, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TSPrecedentsLevels, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'ToolStripContainer1
        '
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label6)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label7)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label5)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label4)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.TSRefresh)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.TSAbout)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.TSHelp)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.TSOptions)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.TSDependentsGrouped)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.TSPrecedentsGrouped)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.TSDependentsLevels)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label2)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label1)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.TSPrecedentsLevels)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.TSCompare)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.TSOpen)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(1116, 46)
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(1116, 46)
        Me.ToolStripContainer1.TabIndex = 2
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(522, 7)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(18, 9)
        Me.Label6.TabIndex = 15
        Me.Label6.Text = "Grp"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(478, 7)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(27, 9)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "Levels"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(351, 7)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(18, 9)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "Grp"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(310, 7)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(27, 9)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Levels"
        '
        'TSRefresh
        '
        Me.TSRefresh.Image = CType(resources.GetObject("TSRefresh.Image"), System.Drawing.Image)
        Me.TSRefresh.Location = New System.Drawing.Point(117, 3)
        Me.TSRefresh.Name = "TSRefresh"
        Me.TSRefresh.Size = New System.Drawing.Size(25, 40)
        Me.TSRefresh.TabIndex = 11
        Me.TSRefresh.UseVisualStyleBackColor = True
        '
        'TSAbout
        '
        Me.TSAbout.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TSAbout.Image = CType(resources.GetObject("TSAbout.Image"), System.Drawing.Image)
        Me.TSAbout.Location = New System.Drawing.Point(167, 3)
        Me.TSAbout.Name = "TSAbout"
        Me.TSAbout.Size = New System.Drawing.Size(25, 40)
        Me.TSAbout.TabIndex = 10
        Me.ToolTip1.SetToolTip(Me.TSAbout, "About Spreadsheet Auditor")
        Me.TSAbout.UseVisualStyleBackColor = True
        '
        'TSHelp
        '
        Me.TSHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TSHelp.Image = CType(resources.GetObject("TSHelp.Image"), System.Drawing.Image)
        Me.TSHelp.Location = New System.Drawing.Point(142, 3)
        Me.TSHelp.Name = "TSHelp"
        Me.TSHelp.Size = New System.Drawing.Size(25, 40)
        Me.TSHelp.TabIndex = 9
        Me.ToolTip1.SetToolTip(Me.TSHelp, "Help and About")
        Me.TSHelp.UseVisualStyleBackColor = True
        '
        'TSOptions
        '
        Me.TSOptions.Image = CType(resources.GetObject("TSOptions.Image"), System.Drawing.Image)
        Me.TSOptions.Location = New System.Drawing.Point(92, 3)
        Me.TSOptions.Name = "TSOptions"
        Me.TSOptions.Size = New System.Drawing.Size(25, 40)
        Me.TSOptions.TabIndex = 8
        Me.ToolTip1.SetToolTip(Me.TSOptions, "Show Options Settings")
        Me.TSOptions.UseVisualStyleBackColor = True
        '
        'TSDependentsGrouped
        '
        Me.TSDependentsGrouped.AutoSize = True
        Me.TSDependentsGrouped.Location = New System.Drawing.Point(524, 21)
        Me.TSDependentsGrouped.Name = "TSDependentsGrouped"
        Me.TSDependentsGrouped.Size = New System.Drawing.Size(15, 14)
        Me.TSDependentsGrouped.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.TSDependentsGrouped, "Group contiguous dependents")
        Me.TSDependentsGrouped.UseVisualStyleBackColor = True
        '
        'TSPrecedentsGrouped
        '
        Me.TSPrecedentsGrouped.AutoSize = True
        Me.TSPrecedentsGrouped.Checked = True
        Me.TSPrecedentsGrouped.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TSPrecedentsGrouped.Location = New System.Drawing.Point(353, 21)
        Me.TSPrecedentsGrouped.Name = "TSPrecedentsGrouped"
        Me.TSPrecedentsGrouped.Size = New System.Drawing.Size(15, 14)
        Me.TSPrecedentsGrouped.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.TSPrecedentsGrouped, "Group contiguous precedents together")
        Me.TSPrecedentsGrouped.UseVisualStyleBackColor = True
        '
        'TSDependentsLevels
        '
        Me.TSDependentsLevels.Location = New System.Drawing.Point(468, 20)
        Me.TSDependentsLevels.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.TSDependentsLevels.Name = "TSDependentsLevels"
        Me.TSDependentsLevels.Size = New System.Drawing.Size(50, 20)
        Me.TSDependentsLevels.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.TSDependentsLevels, "Levels of Dependent cells to display")
        Me.TSDependentsLevels.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(394, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(68, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Dependents:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(229, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Precedents:"
        '
        'TSPrecedentsLevels
        '
        Me.TSPrecedentsLevels.Location = New System.Drawing.Point(298, 20)
        Me.TSPrecedentsLevels.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.TSPrecedentsLevels.Name = "TSPrecedentsLevels"
        Me.TSPrecedentsLevels.Size = New System.Drawing.Size(50, 20)
        Me.TSPrecedentsLevels.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.TSPrecedentsLevels, "Levels of Precedent cells to display")
        Me.TSPrecedentsLevels.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'TSCompare
        '
        Me.TSCompare.AllowDrop = True
        Me.TSCompare.Image = CType(resources.GetObject("TSCompare.Image"), System.Drawing.Image)
        Me.TSCompare.Location = New System.Drawing.Point(44, 3)
        Me.TSCompare.Name = "TSCompare"
        Me.TSCompare.Size = New System.Drawing.Size(40, 40)
        Me.TSCompare.TabIndex = 1
        Me.TSCompare.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip1.SetToolTip(Me.TSCompare, "Open Compare File to compare to the Main File")
        Me.TSCompare.UseVisualStyleBackColor = True
        '
        'TSOpen
        '
        Me.TSOpen.AllowDrop = True
        Me.TSOpen.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.TSOpen.Image = CType(resources.GetObject("TSOpen.Image"), System.Drawing.Image)
        Me.TSOpen.Location = New System.Drawing.Point(3, 3)
        Me.TSOpen.Name = "TSOpen"
        Me.TSOpen.Size = New System.Drawing.Size(40, 40)
        Me.TSOpen.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.TSOpen, "Open Main File to be displayed for Auditing.")
        Me.TSOpen.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.AllowDrop = True
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.RegLabel)
        Me.Panel1.Controls.Add(Me.LinkLabel1)
        Me.Panel1.Controls.Add(Me.CopyrightLabel)
        Me.Panel1.Controls.Add(Me.VersionLabel)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.PictureBox2)
        Me.Panel1.Location = New System.Drawing.Point(439, 204)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(241, 262)
        Me.Panel1.TabIndex = 5
        '
        'RegLabel
        '
        Me.RegLabel.AutoSize = True
        Me.RegLabel.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RegLabel.Location = New System.Drawing.Point(5, 191)
        Me.RegLabel.Name = "RegLabel"
        Me.RegLabel.Size = New System.Drawing.Size(79, 15)
        Me.RegLabel.TabIndex = 5
        Me.RegLabel.Text = "Unregistered"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(52, 234)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(134, 13)
        Me.LinkLabel1.TabIndex = 4
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "www.vendor.example"
        '
        'CopyrightLabel
        '
        Me.CopyrightLabel.AutoSize = True
        Me.CopyrightLabel.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CopyrightLabel.Location = New System.Drawing.Point(5, 163)
        Me.CopyrightLabel.Name = "CopyrightLabel"
        Me.CopyrightLabel.Size = New System.Drawing.Size(60, 15)
        Me.CopyrightLabel.TabIndex = 3
        Me.CopyrightLabel.Text = "Copyright"
        '
        'VersionLabel
        '
        Me.VersionLabel.AutoSize = True
        Me.VersionLabel.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VersionLabel.Location = New System.Drawing.Point(5, 143)
        Me.VersionLabel.Name = "VersionLabel"
        Me.VersionLabel.Size = New System.Drawing.Size(75, 15)
        Me.VersionLabel.TabIndex = 2
        Me.VersionLabel.Text = "Version 0.00"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Calibri", 18.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(3, 105)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(218, 29)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Spreadsheet Auditor"
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(3, 3)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(232, 89)
        Me.PictureBox2.TabIndex = 0
        Me.PictureBox2.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(0, 52)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(554, 120)
        Me.PictureBox1.TabIndex = 6
        Me.PictureBox1.TabStop = False
        '
        'lclGRID
        '
        Me.lclGRID.AllowDrop = True
        Me.lclGRID.CompareFile = Nothing
        Me.lclGRID.DependentsLevels = 3
        Me.lclGRID.ErrorFile = ""
        Me.lclGRID.File = Nothing
        Me.lclGRID.FileName = ""
        Me.lclGRID.GroupDependents = False
        Me.lclGRID.GroupPrecedents = True
        Me.lclGRID.Location = New System.Drawing.Point(4, 52)
        Me.lclGRID.Name = "lclGRID"
        Me.lclGRID.PrecedentsLevels = 3
        Me.lclGRID.Size = New System.Drawing.Size(1100, 504)
        Me.lclGRID.TabIndex = 3
        '
        'SpreadsheetAuditorApp
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1116, 568)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lclGRID)
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "SpreadsheetAuditorApp"
        Me.Text = "Spreadsheet Auditor"
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.ContentPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        CType(Me.TSDependentsLevels, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TSPrecedentsLevels, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ToolStripContainer1 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents TSCompare As System.Windows.Forms.Button
    Friend WithEvents TSOpen As System.Windows.Forms.Button
    Friend WithEvents TSDependentsGrouped As System.Windows.Forms.CheckBox
    Friend WithEvents TSPrecedentsGrouped As System.Windows.Forms.CheckBox
    Friend WithEvents TSDependentsLevels As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TSPrecedentsLevels As System.Windows.Forms.NumericUpDown
    Friend WithEvents lclGRID As Spreadsheet_Auditor_Application.SSAFile
    Friend WithEvents TSOptions As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents TSHelp As System.Windows.Forms.Button
    Friend WithEvents TSAbout As System.Windows.Forms.Button
    Friend WithEvents TSRefresh As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents CopyrightLabel As System.Windows.Forms.Label
    Friend WithEvents VersionLabel As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents RegLabel As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox

End Class
