Option Strict Off
Option Explicit On

Partial Class frmChooseOutlookFoldersWithHistory
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChooseOutlookFoldersWithHistory))
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.C1DockingTabPage2 = New C1.Win.C1Command.C1DockingTabPage()
        Me.lstSearchResults = New System.Windows.Forms.ListBox()
        Me.txtSearchFor = New C1.Win.C1Input.C1TextBox()
        Me.lblSearchFor = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.C1DockingTabPage1 = New C1.Win.C1Command.C1DockingTabPage()
        Me.cmdCancel = New C1.Win.C1Input.C1Button()
        Me.vsIndexTab1 = New C1.Win.C1Command.C1DockingTab()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdOK = New C1.Win.C1Input.C1Button()
        Me.cmdNewFolder = New C1.Win.C1Input.C1Button()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.cmdClear = New C1.Win.C1Input.C1Button()
        Me.lblCheckInstructions1 = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.lblCheckInstructions2 = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.C1SuperLabel1 = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.CLBRecentlyUsed = New System.Windows.Forms.CheckedListBox()
        Me.lblMain = New System.Windows.Forms.TextBox()
        Me.C1DockingTabPage2.SuspendLayout()
        CType(Me.txtSearchFor, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.C1DockingTabPage1.SuspendLayout()
        CType(Me.cmdCancel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.vsIndexTab1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.vsIndexTab1.SuspendLayout()
        CType(Me.cmdOK, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmdNewFolder, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmdClear, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TreeView1
        '
        Me.TreeView1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TreeView1.HideSelection = False
        Me.TreeView1.Location = New System.Drawing.Point(5, 9)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.Size = New System.Drawing.Size(370, 366)
        Me.TreeView1.TabIndex = 0
        '
        'C1DockingTabPage2
        '
        Me.C1DockingTabPage2.Controls.Add(Me.lstSearchResults)
        Me.C1DockingTabPage2.Controls.Add(Me.txtSearchFor)
        Me.C1DockingTabPage2.Controls.Add(Me.lblSearchFor)
        Me.C1DockingTabPage2.Location = New System.Drawing.Point(1, 24)
        Me.C1DockingTabPage2.Name = "C1DockingTabPage2"
        Me.C1DockingTabPage2.Size = New System.Drawing.Size(378, 378)
        Me.C1DockingTabPage2.TabIndex = 1
        Me.C1DockingTabPage2.Text = "&Search"
        '
        'lstSearchResults
        '
        Me.lstSearchResults.FormattingEnabled = True
        Me.lstSearchResults.Location = New System.Drawing.Point(5, 39)
        Me.lstSearchResults.Name = "lstSearchResults"
        Me.lstSearchResults.Size = New System.Drawing.Size(365, 329)
        Me.lstSearchResults.TabIndex = 2
        '
        'txtSearchFor
        '
        Me.txtSearchFor.Location = New System.Drawing.Point(6, 9)
        Me.txtSearchFor.Name = "txtSearchFor"
        Me.txtSearchFor.Size = New System.Drawing.Size(364, 18)
        Me.txtSearchFor.TabIndex = 1
        Me.txtSearchFor.Tag = Nothing
        Me.txtSearchFor.TextDetached = True
        '
        'lblSearchFor
        '
        Me.lblSearchFor.Location = New System.Drawing.Point(4, -15)
        Me.lblSearchFor.Name = "lblSearchFor"
        Me.lblSearchFor.Size = New System.Drawing.Size(74, 20)
        Me.lblSearchFor.TabIndex = 0
        Me.lblSearchFor.Text = "Search For:"
        Me.lblSearchFor.UseMnemonic = True
        '
        'C1DockingTabPage1
        '
        Me.C1DockingTabPage1.Controls.Add(Me.TreeView1)
        Me.C1DockingTabPage1.Location = New System.Drawing.Point(1, 24)
        Me.C1DockingTabPage1.Name = "C1DockingTabPage1"
        Me.C1DockingTabPage1.Size = New System.Drawing.Size(378, 378)
        Me.C1DockingTabPage1.TabIndex = 0
        Me.C1DockingTabPage1.Text = "&Explore"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(529, 474)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(100, 24)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        Me.cmdCancel.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'vsIndexTab1
        '
        Me.vsIndexTab1.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.vsIndexTab1.Controls.Add(Me.C1DockingTabPage1)
        Me.vsIndexTab1.Controls.Add(Me.C1DockingTabPage2)
        Me.vsIndexTab1.Location = New System.Drawing.Point(12, 67)
        Me.vsIndexTab1.Name = "vsIndexTab1"
        Me.vsIndexTab1.SelectedIndex = 1
        Me.vsIndexTab1.SelectedTabBold = True
        Me.vsIndexTab1.Size = New System.Drawing.Size(380, 403)
        Me.vsIndexTab1.TabIndex = 0
        Me.vsIndexTab1.TabsSpacing = 5
        Me.vsIndexTab1.TabStyle = CType(4, C1.Win.C1Command.TabStyleEnum)
        Me.vsIndexTab1.VisualStyle = C1.Win.C1Command.VisualStyle.Custom
        Me.vsIndexTab1.VisualStyleBase = C1.Win.C1Command.VisualStyle.Office2010Blue
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(423, 473)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(100, 24)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "&Ok"
        Me.cmdOK.UseVisualStyleBackColor = True
        Me.cmdOK.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'cmdNewFolder
        '
        Me.cmdNewFolder.Location = New System.Drawing.Point(16, 474)
        Me.cmdNewFolder.Name = "cmdNewFolder"
        Me.cmdNewFolder.Size = New System.Drawing.Size(100, 22)
        Me.cmdNewFolder.TabIndex = 4
        Me.cmdNewFolder.Text = "New Folder..."
        Me.cmdNewFolder.UseVisualStyleBackColor = True
        Me.cmdNewFolder.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'cmdClear
        '
        Me.cmdClear.Location = New System.Drawing.Point(122, 474)
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.Size = New System.Drawing.Size(101, 22)
        Me.cmdClear.TabIndex = 5
        Me.cmdClear.Text = "C&lear all"
        Me.cmdClear.UseVisualStyleBackColor = True
        Me.cmdClear.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'lblCheckInstructions1
        '
        Me.lblCheckInstructions1.Location = New System.Drawing.Point(15, 502)
        Me.lblCheckInstructions1.Name = "lblCheckInstructions1"
        Me.lblCheckInstructions1.Size = New System.Drawing.Size(631, 22)
        Me.lblCheckInstructions1.TabIndex = 34
        Me.lblCheckInstructions1.Text = "Note: Holding down the Ctrl key key while expanding (clicking the '+') results in" &
    " all the children being expanded. "
        Me.lblCheckInstructions1.UseMnemonic = True
        '
        'lblCheckInstructions2
        '
        Me.lblCheckInstructions2.Location = New System.Drawing.Point(15, 521)
        Me.lblCheckInstructions2.Name = "lblCheckInstructions2"
        Me.lblCheckInstructions2.Size = New System.Drawing.Size(645, 24)
        Me.lblCheckInstructions2.TabIndex = 35
        Me.lblCheckInstructions2.Text = "Also, holding down the Ctrl key while checking or unchecking a folder results in " &
    "all the children being checked or unchecked as well. "
        Me.lblCheckInstructions2.UseMnemonic = True
        '
        'C1SuperLabel1
        '
        Me.C1SuperLabel1.Location = New System.Drawing.Point(398, 67)
        Me.C1SuperLabel1.Name = "C1SuperLabel1"
        Me.C1SuperLabel1.Size = New System.Drawing.Size(245, 21)
        Me.C1SuperLabel1.TabIndex = 36
        Me.C1SuperLabel1.Text = "Most Recently Used:"
        Me.C1SuperLabel1.UseMnemonic = True
        '
        'Timer1
        '
        '
        'CLBRecentlyUsed
        '
        Me.CLBRecentlyUsed.FormattingEnabled = True
        Me.CLBRecentlyUsed.HorizontalScrollbar = True
        Me.CLBRecentlyUsed.Location = New System.Drawing.Point(398, 91)
        Me.CLBRecentlyUsed.Name = "CLBRecentlyUsed"
        Me.CLBRecentlyUsed.Size = New System.Drawing.Size(272, 364)
        Me.CLBRecentlyUsed.TabIndex = 70
        '
        'lblMain
        '
        Me.lblMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblMain.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblMain.Location = New System.Drawing.Point(19, 2)
        Me.lblMain.Multiline = True
        Me.lblMain.Name = "lblMain"
        Me.lblMain.Size = New System.Drawing.Size(638, 59)
        Me.lblMain.TabIndex = 71
        '
        'frmChooseOutlookFoldersWithHistory
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(682, 545)
        Me.Controls.Add(Me.lblMain)
        Me.Controls.Add(Me.CLBRecentlyUsed)
        Me.Controls.Add(Me.C1SuperLabel1)
        Me.Controls.Add(Me.lblCheckInstructions2)
        Me.Controls.Add(Me.lblCheckInstructions1)
        Me.Controls.Add(Me.cmdClear)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.vsIndexTab1)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdNewFolder)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmChooseOutlookFoldersWithHistory"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select Outlook Folder"
        Me.C1DockingTabPage2.ResumeLayout(False)
        CType(Me.txtSearchFor, System.ComponentModel.ISupportInitialize).EndInit()
        Me.C1DockingTabPage1.ResumeLayout(False)
        CType(Me.cmdCancel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.vsIndexTab1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.vsIndexTab1.ResumeLayout(False)
        CType(Me.cmdOK, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmdNewFolder, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmdClear, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Public WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents C1DockingTabPage2 As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents lstSearchResults As System.Windows.Forms.ListBox
    Friend WithEvents txtSearchFor As C1.Win.C1Input.C1TextBox
    Friend WithEvents lblSearchFor As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents C1DockingTabPage1 As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents cmdCancel As C1.Win.C1Input.C1Button
    Friend WithEvents vsIndexTab1 As C1.Win.C1Command.C1DockingTab
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Private components As System.ComponentModel.IContainer
    Friend WithEvents cmdOK As C1.Win.C1Input.C1Button
    Friend WithEvents cmdNewFolder As C1.Win.C1Input.C1Button
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents cmdClear As C1.Win.C1Input.C1Button
    Friend WithEvents lblCheckInstructions1 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents lblCheckInstructions2 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents C1SuperLabel1 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents CLBRecentlyUsed As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblMain As System.Windows.Forms.TextBox
End Class
