Partial Class frmChooseOutlookFolders3
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChooseOutlookFolders3))
        Me.C1SuperLabel1 = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.lblCheckInstructions2 = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.lblCheckInstructions1 = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.lblMain = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.vsIndexTab1 = New C1.Win.C1Command.C1DockingTab()
        Me.C1DockingTabPage1 = New C1.Win.C1Command.C1DockingTabPage()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.C1DockingTabPage2 = New C1.Win.C1Command.C1DockingTabPage()
        Me.lstSearchResults = New System.Windows.Forms.ListBox()
        Me.txtSearchFor = New C1.Win.C1Input.C1TextBox()
        Me.lblSearchFor = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.txtMRUFolder2 = New System.Windows.Forms.TextBox()
        Me.chkShowRights = New System.Windows.Forms.CheckBox()
        Me.txtMRUFolder15 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder13 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder14 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder12 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder10 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder11 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder9 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder7 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder8 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder6 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder4 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder5 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder3 = New System.Windows.Forms.TextBox()
        Me.txtMRUFolder1 = New System.Windows.Forms.TextBox()
        Me.cmdClear = New C1.Win.C1Input.C1Button()
        Me.cmdCancel = New C1.Win.C1Input.C1Button()
        Me.cmdOK = New C1.Win.C1Input.C1Button()
        Me.cmdNewFolder = New C1.Win.C1Input.C1Button()
        Me.cmdDeleteTheEmail = New C1.Win.C1Input.C1Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.vsIndexTab1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.vsIndexTab1.SuspendLayout()
        Me.C1DockingTabPage1.SuspendLayout()
        Me.C1DockingTabPage2.SuspendLayout()
        CType(Me.txtSearchFor, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'C1SuperLabel1
        '
        Me.C1SuperLabel1.Location = New System.Drawing.Point(355, 32)
        Me.C1SuperLabel1.Name = "C1SuperLabel1"
        Me.C1SuperLabel1.Size = New System.Drawing.Size(412, 21)
        Me.C1SuperLabel1.TabIndex = 41
        Me.C1SuperLabel1.Text = "Most Recently Used:"
        Me.C1SuperLabel1.UseMnemonic = True
        '
        'lblCheckInstructions2
        '
        Me.lblCheckInstructions2.Location = New System.Drawing.Point(12, 541)
        Me.lblCheckInstructions2.Name = "lblCheckInstructions2"
        Me.lblCheckInstructions2.Size = New System.Drawing.Size(761, 39)
        Me.lblCheckInstructions2.TabIndex = 40
        Me.lblCheckInstructions2.Text = "Also, holding down the Ctrl key while checking or unchecking a folder results in " &
    "all the children being checked or unchecked as well. "
        Me.lblCheckInstructions2.UseMnemonic = True
        '
        'lblCheckInstructions1
        '
        Me.lblCheckInstructions1.Location = New System.Drawing.Point(12, 522)
        Me.lblCheckInstructions1.Name = "lblCheckInstructions1"
        Me.lblCheckInstructions1.Size = New System.Drawing.Size(761, 22)
        Me.lblCheckInstructions1.TabIndex = 39
        Me.lblCheckInstructions1.Text = "Note: Holding down the Ctrl key key while expanding (clicking the '+') results in" &
    " all the children being expanded. "
        Me.lblCheckInstructions1.UseMnemonic = True
        '
        'lblMain
        '
        Me.lblMain.Location = New System.Drawing.Point(12, 7)
        Me.lblMain.Name = "lblMain"
        Me.lblMain.Size = New System.Drawing.Size(734, 20)
        Me.lblMain.TabIndex = 38
        Me.lblMain.Text = "Please select a folder"
        Me.lblMain.UseMnemonic = True
        '
        'vsIndexTab1
        '
        Me.vsIndexTab1.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.vsIndexTab1.Controls.Add(Me.C1DockingTabPage1)
        Me.vsIndexTab1.Controls.Add(Me.C1DockingTabPage2)
        Me.vsIndexTab1.Location = New System.Drawing.Point(5, 35)
        Me.vsIndexTab1.Name = "vsIndexTab1"
        Me.vsIndexTab1.SelectedIndex = 1
        Me.vsIndexTab1.SelectedTabBold = True
        Me.vsIndexTab1.Size = New System.Drawing.Size(338, 472)
        Me.vsIndexTab1.TabIndex = 37
        Me.vsIndexTab1.VisualStyle = C1.Win.C1Command.VisualStyle.Custom
        '
        'C1DockingTabPage1
        '
        Me.C1DockingTabPage1.Controls.Add(Me.TreeView1)
        Me.C1DockingTabPage1.Location = New System.Drawing.Point(1, 24)
        Me.C1DockingTabPage1.Name = "C1DockingTabPage1"
        Me.C1DockingTabPage1.Size = New System.Drawing.Size(336, 447)
        Me.C1DockingTabPage1.TabIndex = 0
        Me.C1DockingTabPage1.Text = "&Explore"
        '
        'TreeView1
        '
        Me.TreeView1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TreeView1.HideSelection = False
        Me.TreeView1.Location = New System.Drawing.Point(5, 9)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.Size = New System.Drawing.Size(326, 433)
        Me.TreeView1.TabIndex = 0
        '
        'C1DockingTabPage2
        '
        Me.C1DockingTabPage2.Controls.Add(Me.lstSearchResults)
        Me.C1DockingTabPage2.Controls.Add(Me.txtSearchFor)
        Me.C1DockingTabPage2.Controls.Add(Me.lblSearchFor)
        Me.C1DockingTabPage2.Location = New System.Drawing.Point(1, 24)
        Me.C1DockingTabPage2.Name = "C1DockingTabPage2"
        Me.C1DockingTabPage2.Size = New System.Drawing.Size(336, 447)
        Me.C1DockingTabPage2.TabIndex = 1
        Me.C1DockingTabPage2.Text = "&Search"
        '
        'lstSearchResults
        '
        Me.lstSearchResults.FormattingEnabled = True
        Me.lstSearchResults.Location = New System.Drawing.Point(5, 39)
        Me.lstSearchResults.Name = "lstSearchResults"
        Me.lstSearchResults.Size = New System.Drawing.Size(320, 368)
        Me.lstSearchResults.TabIndex = 2
        '
        'txtSearchFor
        '
        Me.txtSearchFor.Location = New System.Drawing.Point(6, 9)
        Me.txtSearchFor.Name = "txtSearchFor"
        Me.txtSearchFor.Size = New System.Drawing.Size(319, 20)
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
        'txtMRUFolder2
        '
        Me.txtMRUFolder2.AcceptsReturn = True
        Me.txtMRUFolder2.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder2.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder2.Location = New System.Drawing.Point(350, 81)
        Me.txtMRUFolder2.MaxLength = 0
        Me.txtMRUFolder2.Name = "txtMRUFolder2"
        Me.txtMRUFolder2.ReadOnly = True
        Me.txtMRUFolder2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder2.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder2.TabIndex = 59
        Me.txtMRUFolder2.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'chkShowRights
        '
        Me.chkShowRights.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.chkShowRights.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkShowRights.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkShowRights.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkShowRights.Location = New System.Drawing.Point(522, 390)
        Me.chkShowRights.Name = "chkShowRights"
        Me.chkShowRights.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkShowRights.Size = New System.Drawing.Size(239, 21)
        Me.chkShowRights.TabIndex = 73
        Me.chkShowRights.Text = "Show right hand side of above folder paths"
        Me.chkShowRights.UseVisualStyleBackColor = False
        '
        'txtMRUFolder15
        '
        Me.txtMRUFolder15.AcceptsReturn = True
        Me.txtMRUFolder15.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder15.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder15.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder15.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder15.Location = New System.Drawing.Point(350, 366)
        Me.txtMRUFolder15.MaxLength = 0
        Me.txtMRUFolder15.Name = "txtMRUFolder15"
        Me.txtMRUFolder15.ReadOnly = True
        Me.txtMRUFolder15.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder15.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder15.TabIndex = 72
        Me.txtMRUFolder15.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder13
        '
        Me.txtMRUFolder13.AcceptsReturn = True
        Me.txtMRUFolder13.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder13.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder13.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder13.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder13.Location = New System.Drawing.Point(350, 322)
        Me.txtMRUFolder13.MaxLength = 0
        Me.txtMRUFolder13.Name = "txtMRUFolder13"
        Me.txtMRUFolder13.ReadOnly = True
        Me.txtMRUFolder13.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder13.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder13.TabIndex = 70
        Me.txtMRUFolder13.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder14
        '
        Me.txtMRUFolder14.AcceptsReturn = True
        Me.txtMRUFolder14.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder14.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder14.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder14.Location = New System.Drawing.Point(350, 344)
        Me.txtMRUFolder14.MaxLength = 0
        Me.txtMRUFolder14.Name = "txtMRUFolder14"
        Me.txtMRUFolder14.ReadOnly = True
        Me.txtMRUFolder14.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder14.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder14.TabIndex = 71
        Me.txtMRUFolder14.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder12
        '
        Me.txtMRUFolder12.AcceptsReturn = True
        Me.txtMRUFolder12.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder12.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder12.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder12.Location = New System.Drawing.Point(350, 300)
        Me.txtMRUFolder12.MaxLength = 0
        Me.txtMRUFolder12.Name = "txtMRUFolder12"
        Me.txtMRUFolder12.ReadOnly = True
        Me.txtMRUFolder12.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder12.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder12.TabIndex = 69
        Me.txtMRUFolder12.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder10
        '
        Me.txtMRUFolder10.AcceptsReturn = True
        Me.txtMRUFolder10.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder10.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder10.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder10.Location = New System.Drawing.Point(350, 256)
        Me.txtMRUFolder10.MaxLength = 0
        Me.txtMRUFolder10.Name = "txtMRUFolder10"
        Me.txtMRUFolder10.ReadOnly = True
        Me.txtMRUFolder10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder10.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder10.TabIndex = 67
        Me.txtMRUFolder10.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder11
        '
        Me.txtMRUFolder11.AcceptsReturn = True
        Me.txtMRUFolder11.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder11.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder11.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder11.Location = New System.Drawing.Point(350, 278)
        Me.txtMRUFolder11.MaxLength = 0
        Me.txtMRUFolder11.Name = "txtMRUFolder11"
        Me.txtMRUFolder11.ReadOnly = True
        Me.txtMRUFolder11.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder11.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder11.TabIndex = 68
        Me.txtMRUFolder11.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder9
        '
        Me.txtMRUFolder9.AcceptsReturn = True
        Me.txtMRUFolder9.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder9.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder9.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder9.Location = New System.Drawing.Point(350, 234)
        Me.txtMRUFolder9.MaxLength = 0
        Me.txtMRUFolder9.Name = "txtMRUFolder9"
        Me.txtMRUFolder9.ReadOnly = True
        Me.txtMRUFolder9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder9.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder9.TabIndex = 66
        Me.txtMRUFolder9.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder7
        '
        Me.txtMRUFolder7.AcceptsReturn = True
        Me.txtMRUFolder7.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder7.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder7.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder7.Location = New System.Drawing.Point(350, 190)
        Me.txtMRUFolder7.MaxLength = 0
        Me.txtMRUFolder7.Name = "txtMRUFolder7"
        Me.txtMRUFolder7.ReadOnly = True
        Me.txtMRUFolder7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder7.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder7.TabIndex = 64
        Me.txtMRUFolder7.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder8
        '
        Me.txtMRUFolder8.AcceptsReturn = True
        Me.txtMRUFolder8.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder8.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder8.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder8.Location = New System.Drawing.Point(350, 212)
        Me.txtMRUFolder8.MaxLength = 0
        Me.txtMRUFolder8.Name = "txtMRUFolder8"
        Me.txtMRUFolder8.ReadOnly = True
        Me.txtMRUFolder8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder8.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder8.TabIndex = 65
        Me.txtMRUFolder8.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder6
        '
        Me.txtMRUFolder6.AcceptsReturn = True
        Me.txtMRUFolder6.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder6.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder6.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder6.Location = New System.Drawing.Point(350, 169)
        Me.txtMRUFolder6.MaxLength = 0
        Me.txtMRUFolder6.Name = "txtMRUFolder6"
        Me.txtMRUFolder6.ReadOnly = True
        Me.txtMRUFolder6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder6.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder6.TabIndex = 63
        Me.txtMRUFolder6.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder4
        '
        Me.txtMRUFolder4.AcceptsReturn = True
        Me.txtMRUFolder4.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder4.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder4.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder4.Location = New System.Drawing.Point(350, 125)
        Me.txtMRUFolder4.MaxLength = 0
        Me.txtMRUFolder4.Name = "txtMRUFolder4"
        Me.txtMRUFolder4.ReadOnly = True
        Me.txtMRUFolder4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder4.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder4.TabIndex = 61
        Me.txtMRUFolder4.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder5
        '
        Me.txtMRUFolder5.AcceptsReturn = True
        Me.txtMRUFolder5.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder5.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder5.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder5.Location = New System.Drawing.Point(350, 147)
        Me.txtMRUFolder5.MaxLength = 0
        Me.txtMRUFolder5.Name = "txtMRUFolder5"
        Me.txtMRUFolder5.ReadOnly = True
        Me.txtMRUFolder5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder5.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder5.TabIndex = 62
        Me.txtMRUFolder5.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder3
        '
        Me.txtMRUFolder3.AcceptsReturn = True
        Me.txtMRUFolder3.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder3.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder3.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder3.Location = New System.Drawing.Point(350, 103)
        Me.txtMRUFolder3.MaxLength = 0
        Me.txtMRUFolder3.Name = "txtMRUFolder3"
        Me.txtMRUFolder3.ReadOnly = True
        Me.txtMRUFolder3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMRUFolder3.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder3.TabIndex = 60
        Me.txtMRUFolder3.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'txtMRUFolder1
        '
        Me.txtMRUFolder1.AcceptsReturn = True
        Me.txtMRUFolder1.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtMRUFolder1.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.txtMRUFolder1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMRUFolder1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMRUFolder1.Location = New System.Drawing.Point(350, 59)
        Me.txtMRUFolder1.MaxLength = 0
        Me.txtMRUFolder1.Name = "txtMRUFolder1"
        Me.txtMRUFolder1.ReadOnly = True
        Me.txtMRUFolder1.Size = New System.Drawing.Size(412, 20)
        Me.txtMRUFolder1.TabIndex = 58
        Me.txtMRUFolder1.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" &
    " 2007\Groove.en-us\Groove.en-us"
        '
        'cmdClear
        '
        Me.cmdClear.Location = New System.Drawing.Point(393, 460)
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.Size = New System.Drawing.Size(101, 22)
        Me.cmdClear.TabIndex = 57
        Me.cmdClear.Text = "C&lear all"
        Me.cmdClear.UseVisualStyleBackColor = True
        Me.cmdClear.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(633, 460)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(100, 24)
        Me.cmdCancel.TabIndex = 54
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        Me.cmdCancel.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(633, 428)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(100, 24)
        Me.cmdOK.TabIndex = 53
        Me.cmdOK.Text = "&Ok"
        Me.cmdOK.UseVisualStyleBackColor = True
        Me.cmdOK.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'cmdNewFolder
        '
        Me.cmdNewFolder.Location = New System.Drawing.Point(393, 428)
        Me.cmdNewFolder.Name = "cmdNewFolder"
        Me.cmdNewFolder.Size = New System.Drawing.Size(100, 24)
        Me.cmdNewFolder.TabIndex = 56
        Me.cmdNewFolder.Text = "New Folder..."
        Me.cmdNewFolder.UseVisualStyleBackColor = True
        Me.cmdNewFolder.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'cmdDeleteTheEmail
        '
        Me.cmdDeleteTheEmail.Location = New System.Drawing.Point(394, 490)
        Me.cmdDeleteTheEmail.Name = "cmdDeleteTheEmail"
        Me.cmdDeleteTheEmail.Size = New System.Drawing.Size(100, 24)
        Me.cmdDeleteTheEmail.TabIndex = 55
        Me.cmdDeleteTheEmail.Text = "Delete"
        Me.cmdDeleteTheEmail.UseVisualStyleBackColor = True
        Me.cmdDeleteTheEmail.Visible = False
        Me.cmdDeleteTheEmail.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'frmChooseOutlookFolders3
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(779, 587)
        Me.Controls.Add(Me.txtMRUFolder2)
        Me.Controls.Add(Me.chkShowRights)
        Me.Controls.Add(Me.txtMRUFolder15)
        Me.Controls.Add(Me.txtMRUFolder13)
        Me.Controls.Add(Me.txtMRUFolder14)
        Me.Controls.Add(Me.txtMRUFolder12)
        Me.Controls.Add(Me.txtMRUFolder10)
        Me.Controls.Add(Me.txtMRUFolder11)
        Me.Controls.Add(Me.txtMRUFolder9)
        Me.Controls.Add(Me.txtMRUFolder7)
        Me.Controls.Add(Me.txtMRUFolder8)
        Me.Controls.Add(Me.txtMRUFolder6)
        Me.Controls.Add(Me.txtMRUFolder4)
        Me.Controls.Add(Me.txtMRUFolder5)
        Me.Controls.Add(Me.txtMRUFolder3)
        Me.Controls.Add(Me.txtMRUFolder1)
        Me.Controls.Add(Me.cmdClear)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdNewFolder)
        Me.Controls.Add(Me.cmdDeleteTheEmail)
        Me.Controls.Add(Me.C1SuperLabel1)
        Me.Controls.Add(Me.lblCheckInstructions2)
        Me.Controls.Add(Me.lblCheckInstructions1)
        Me.Controls.Add(Me.lblMain)
        Me.Controls.Add(Me.vsIndexTab1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmChooseOutlookFolders3"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select Outlook Folder"
        CType(Me.vsIndexTab1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.vsIndexTab1.ResumeLayout(False)
        Me.C1DockingTabPage1.ResumeLayout(False)
        Me.C1DockingTabPage2.ResumeLayout(False)
        CType(Me.txtSearchFor, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
