Namespace DraneLor
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChooseOutlookFolders4
#Region "Windows Form Shared Code"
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
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChooseOutlookFolders4))
		Me.txtSubject = New System.Windows.Forms.TextBox
		Me.txtEmailTo = New System.Windows.Forms.TextBox
		Me.lblTo = New System.Windows.Forms.Label
		Me.Picture1 = New System.Windows.Forms.Panel
		Me.txtMRUFolder2 = New System.Windows.Forms.TextBox
		Me.chkShowRights = New System.Windows.Forms.CheckBox
		Me.txtMRUFolder15 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder13 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder14 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder12 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder10 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder11 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder9 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder7 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder8 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder6 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder4 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder5 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder3 = New System.Windows.Forms.TextBox
		Me.txtMRUFolder1 = New System.Windows.Forms.TextBox
		Me.lblSubject = New System.Windows.Forms.Label
		Me.cmdDeleteTheEmail = New C1.Win.C1Input.C1Button
		Me.cmdNewFolder = New C1.Win.C1Input.C1Button
		Me.cmdOK = New C1.Win.C1Input.C1Button
		Me.cmdCancel = New C1.Win.C1Input.C1Button
		Me.vsIndexTab1 = New C1.Win.C1Command.C1DockingTab
		Me.C1DockingTabPage1 = New C1.Win.C1Command.C1DockingTabPage
		Me.TreeView1 = New System.Windows.Forms.TreeView
		Me.C1DockingTabPage2 = New C1.Win.C1Command.C1DockingTabPage
		Me.lstSearchResults = New System.Windows.Forms.ListBox
		Me.txtSearchFor = New C1.Win.C1Input.C1TextBox
		Me.lblSearchFor = New C1.Win.C1SuperTooltip.C1SuperLabel
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
		Me.Picture1.SuspendLayout()
		CType(Me.vsIndexTab1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.vsIndexTab1.SuspendLayout()
		Me.C1DockingTabPage1.SuspendLayout()
		Me.C1DockingTabPage2.SuspendLayout()
		CType(Me.txtSearchFor, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'txtSubject
		'
		Me.txtSubject.AcceptsReturn = True
		Me.txtSubject.BackColor = System.Drawing.SystemColors.Window
		Me.txtSubject.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtSubject.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtSubject.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtSubject.Location = New System.Drawing.Point(74, 43)
		Me.txtSubject.MaxLength = 0
		Me.txtSubject.Name = "txtSubject"
		Me.txtSubject.ReadOnly = True
		Me.txtSubject.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtSubject.Size = New System.Drawing.Size(704, 20)
		Me.txtSubject.TabIndex = 15
		'
		'txtEmailTo
		'
		Me.txtEmailTo.AcceptsReturn = True
		Me.txtEmailTo.BackColor = System.Drawing.SystemColors.Window
		Me.txtEmailTo.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtEmailTo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtEmailTo.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtEmailTo.Location = New System.Drawing.Point(47, 21)
		Me.txtEmailTo.MaxLength = 0
		Me.txtEmailTo.Name = "txtEmailTo"
		Me.txtEmailTo.ReadOnly = True
		Me.txtEmailTo.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtEmailTo.Size = New System.Drawing.Size(731, 20)
		Me.txtEmailTo.TabIndex = 13
		'
		'lblTo
		'
		Me.lblTo.BackColor = System.Drawing.SystemColors.Control
		Me.lblTo.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblTo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTo.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblTo.Location = New System.Drawing.Point(12, 23)
		Me.lblTo.Name = "lblTo"
		Me.lblTo.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblTo.Size = New System.Drawing.Size(28, 14)
		Me.lblTo.TabIndex = 12
		Me.lblTo.Text = "To:"
		'
		'Picture1
		'
		Me.Picture1.BackColor = System.Drawing.SystemColors.Control
		Me.Picture1.Controls.Add(Me.txtMRUFolder2)
		Me.Picture1.Controls.Add(Me.chkShowRights)
		Me.Picture1.Controls.Add(Me.txtMRUFolder15)
		Me.Picture1.Controls.Add(Me.txtMRUFolder13)
		Me.Picture1.Controls.Add(Me.txtMRUFolder14)
		Me.Picture1.Controls.Add(Me.txtMRUFolder12)
		Me.Picture1.Controls.Add(Me.txtMRUFolder10)
		Me.Picture1.Controls.Add(Me.txtMRUFolder11)
		Me.Picture1.Controls.Add(Me.txtMRUFolder9)
		Me.Picture1.Controls.Add(Me.txtMRUFolder7)
		Me.Picture1.Controls.Add(Me.txtMRUFolder8)
		Me.Picture1.Controls.Add(Me.txtMRUFolder6)
		Me.Picture1.Controls.Add(Me.txtMRUFolder4)
		Me.Picture1.Controls.Add(Me.txtMRUFolder5)
		Me.Picture1.Controls.Add(Me.txtMRUFolder3)
		Me.Picture1.Controls.Add(Me.txtMRUFolder1)
		Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Picture1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Picture1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Picture1.Location = New System.Drawing.Point(362, 83)
		Me.Picture1.Name = "Picture1"
		Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Picture1.Size = New System.Drawing.Size(413, 366)
		Me.Picture1.TabIndex = 16
		Me.Picture1.TabStop = True
		'
		'txtMRUFolder2
		'
		Me.txtMRUFolder2.AcceptsReturn = True
		Me.txtMRUFolder2.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder2.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder2.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder2.Location = New System.Drawing.Point(1, 26)
		Me.txtMRUFolder2.MaxLength = 0
		Me.txtMRUFolder2.Name = "txtMRUFolder2"
		Me.txtMRUFolder2.ReadOnly = True
		Me.txtMRUFolder2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder2.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder2.TabIndex = 26
		Me.txtMRUFolder2.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'chkShowRights
		'
		Me.chkShowRights.BackColor = System.Drawing.SystemColors.Control
		Me.chkShowRights.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkShowRights.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkShowRights.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkShowRights.Location = New System.Drawing.Point(173, 337)
		Me.chkShowRights.Name = "chkShowRights"
		Me.chkShowRights.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkShowRights.Size = New System.Drawing.Size(239, 15)
		Me.chkShowRights.TabIndex = 25
		Me.chkShowRights.Text = "Show right hand side of above folder paths"
		Me.chkShowRights.UseVisualStyleBackColor = False
		'
		'txtMRUFolder15
		'
		Me.txtMRUFolder15.AcceptsReturn = True
		Me.txtMRUFolder15.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder15.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder15.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder15.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder15.Location = New System.Drawing.Point(1, 311)
		Me.txtMRUFolder15.MaxLength = 0
		Me.txtMRUFolder15.Name = "txtMRUFolder15"
		Me.txtMRUFolder15.ReadOnly = True
		Me.txtMRUFolder15.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder15.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder15.TabIndex = 24
		Me.txtMRUFolder15.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder13
		'
		Me.txtMRUFolder13.AcceptsReturn = True
		Me.txtMRUFolder13.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder13.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder13.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder13.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder13.Location = New System.Drawing.Point(1, 267)
		Me.txtMRUFolder13.MaxLength = 0
		Me.txtMRUFolder13.Name = "txtMRUFolder13"
		Me.txtMRUFolder13.ReadOnly = True
		Me.txtMRUFolder13.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder13.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder13.TabIndex = 23
		Me.txtMRUFolder13.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder14
		'
		Me.txtMRUFolder14.AcceptsReturn = True
		Me.txtMRUFolder14.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder14.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder14.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder14.Location = New System.Drawing.Point(1, 289)
		Me.txtMRUFolder14.MaxLength = 0
		Me.txtMRUFolder14.Name = "txtMRUFolder14"
		Me.txtMRUFolder14.ReadOnly = True
		Me.txtMRUFolder14.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder14.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder14.TabIndex = 22
		Me.txtMRUFolder14.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder12
		'
		Me.txtMRUFolder12.AcceptsReturn = True
		Me.txtMRUFolder12.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder12.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder12.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder12.Location = New System.Drawing.Point(1, 245)
		Me.txtMRUFolder12.MaxLength = 0
		Me.txtMRUFolder12.Name = "txtMRUFolder12"
		Me.txtMRUFolder12.ReadOnly = True
		Me.txtMRUFolder12.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder12.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder12.TabIndex = 21
		Me.txtMRUFolder12.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder10
		'
		Me.txtMRUFolder10.AcceptsReturn = True
		Me.txtMRUFolder10.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder10.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder10.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder10.Location = New System.Drawing.Point(1, 201)
		Me.txtMRUFolder10.MaxLength = 0
		Me.txtMRUFolder10.Name = "txtMRUFolder10"
		Me.txtMRUFolder10.ReadOnly = True
		Me.txtMRUFolder10.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder10.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder10.TabIndex = 20
		Me.txtMRUFolder10.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder11
		'
		Me.txtMRUFolder11.AcceptsReturn = True
		Me.txtMRUFolder11.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder11.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder11.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder11.Location = New System.Drawing.Point(1, 223)
		Me.txtMRUFolder11.MaxLength = 0
		Me.txtMRUFolder11.Name = "txtMRUFolder11"
		Me.txtMRUFolder11.ReadOnly = True
		Me.txtMRUFolder11.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder11.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder11.TabIndex = 19
		Me.txtMRUFolder11.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder9
		'
		Me.txtMRUFolder9.AcceptsReturn = True
		Me.txtMRUFolder9.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder9.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder9.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder9.Location = New System.Drawing.Point(1, 179)
		Me.txtMRUFolder9.MaxLength = 0
		Me.txtMRUFolder9.Name = "txtMRUFolder9"
		Me.txtMRUFolder9.ReadOnly = True
		Me.txtMRUFolder9.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder9.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder9.TabIndex = 18
		Me.txtMRUFolder9.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder7
		'
		Me.txtMRUFolder7.AcceptsReturn = True
		Me.txtMRUFolder7.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder7.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder7.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder7.Location = New System.Drawing.Point(1, 135)
		Me.txtMRUFolder7.MaxLength = 0
		Me.txtMRUFolder7.Name = "txtMRUFolder7"
		Me.txtMRUFolder7.ReadOnly = True
		Me.txtMRUFolder7.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder7.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder7.TabIndex = 17
		Me.txtMRUFolder7.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder8
		'
		Me.txtMRUFolder8.AcceptsReturn = True
		Me.txtMRUFolder8.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder8.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder8.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder8.Location = New System.Drawing.Point(1, 157)
		Me.txtMRUFolder8.MaxLength = 0
		Me.txtMRUFolder8.Name = "txtMRUFolder8"
		Me.txtMRUFolder8.ReadOnly = True
		Me.txtMRUFolder8.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder8.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder8.TabIndex = 16
		Me.txtMRUFolder8.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder6
		'
		Me.txtMRUFolder6.AcceptsReturn = True
		Me.txtMRUFolder6.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder6.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder6.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder6.Location = New System.Drawing.Point(1, 114)
		Me.txtMRUFolder6.MaxLength = 0
		Me.txtMRUFolder6.Name = "txtMRUFolder6"
		Me.txtMRUFolder6.ReadOnly = True
		Me.txtMRUFolder6.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder6.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder6.TabIndex = 15
		Me.txtMRUFolder6.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder4
		'
		Me.txtMRUFolder4.AcceptsReturn = True
		Me.txtMRUFolder4.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder4.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder4.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder4.Location = New System.Drawing.Point(1, 70)
		Me.txtMRUFolder4.MaxLength = 0
		Me.txtMRUFolder4.Name = "txtMRUFolder4"
		Me.txtMRUFolder4.ReadOnly = True
		Me.txtMRUFolder4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder4.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder4.TabIndex = 14
		Me.txtMRUFolder4.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder5
		'
		Me.txtMRUFolder5.AcceptsReturn = True
		Me.txtMRUFolder5.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder5.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder5.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder5.Location = New System.Drawing.Point(1, 92)
		Me.txtMRUFolder5.MaxLength = 0
		Me.txtMRUFolder5.Name = "txtMRUFolder5"
		Me.txtMRUFolder5.ReadOnly = True
		Me.txtMRUFolder5.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder5.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder5.TabIndex = 13
		Me.txtMRUFolder5.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder3
		'
		Me.txtMRUFolder3.AcceptsReturn = True
		Me.txtMRUFolder3.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder3.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder3.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder3.Location = New System.Drawing.Point(1, 48)
		Me.txtMRUFolder3.MaxLength = 0
		Me.txtMRUFolder3.Name = "txtMRUFolder3"
		Me.txtMRUFolder3.ReadOnly = True
		Me.txtMRUFolder3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder3.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder3.TabIndex = 12
		Me.txtMRUFolder3.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'txtMRUFolder1
		'
		Me.txtMRUFolder1.AcceptsReturn = True
		Me.txtMRUFolder1.BackColor = System.Drawing.SystemColors.Control
		Me.txtMRUFolder1.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.txtMRUFolder1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMRUFolder1.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtMRUFolder1.Location = New System.Drawing.Point(1, 4)
		Me.txtMRUFolder1.MaxLength = 0
		Me.txtMRUFolder1.Name = "txtMRUFolder1"
		Me.txtMRUFolder1.ReadOnly = True
		Me.txtMRUFolder1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtMRUFolder1.Size = New System.Drawing.Size(412, 20)
		Me.txtMRUFolder1.TabIndex = 11
		Me.txtMRUFolder1.Text = "C:\Documents and Settings\Administrator\My Documents\My Transfers\Microsoft Groove" & _
			" 2007\Groove.en-us\Groove.en-us"
		'
		'lblSubject
		'
		Me.lblSubject.BackColor = System.Drawing.SystemColors.Control
		Me.lblSubject.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblSubject.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblSubject.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblSubject.Location = New System.Drawing.Point(12, 46)
		Me.lblSubject.Name = "lblSubject"
		Me.lblSubject.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblSubject.Size = New System.Drawing.Size(58, 14)
		Me.lblSubject.TabIndex = 14
		Me.lblSubject.Text = "Subject:"
		'
		'cmdDeleteTheEmail
		'
		Me.cmdDeleteTheEmail.Location = New System.Drawing.Point(402, 466)
		Me.cmdDeleteTheEmail.Name = "cmdDeleteTheEmail"
		Me.cmdDeleteTheEmail.Size = New System.Drawing.Size(100, 24)
		Me.cmdDeleteTheEmail.TabIndex = 17
		Me.cmdDeleteTheEmail.Text = "Delete The Email"
		Me.cmdDeleteTheEmail.UseVisualStyleBackColor = True
		Me.cmdDeleteTheEmail.VisualStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
		Me.cmdDeleteTheEmail.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
		'
		'cmdNewFolder
		'
		Me.cmdNewFolder.Location = New System.Drawing.Point(402, 506)
		Me.cmdNewFolder.Name = "cmdNewFolder"
		Me.cmdNewFolder.Size = New System.Drawing.Size(100, 24)
		Me.cmdNewFolder.TabIndex = 18
		Me.cmdNewFolder.Text = "New Folder..."
		Me.cmdNewFolder.UseVisualStyleBackColor = True
		Me.cmdNewFolder.VisualStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
		Me.cmdNewFolder.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
		'
		'cmdOK
		'
		Me.cmdOK.Location = New System.Drawing.Point(642, 466)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.Size = New System.Drawing.Size(100, 24)
		Me.cmdOK.TabIndex = 19
		Me.cmdOK.Text = "&Ok"
		Me.cmdOK.UseVisualStyleBackColor = True
		Me.cmdOK.VisualStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
		Me.cmdOK.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
		'
		'cmdCancel
		'
		Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdCancel.Location = New System.Drawing.Point(642, 504)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.Size = New System.Drawing.Size(100, 24)
		Me.cmdCancel.TabIndex = 20
		Me.cmdCancel.Text = "&Cancel"
		Me.cmdCancel.UseVisualStyleBackColor = True
		Me.cmdCancel.VisualStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
		Me.cmdCancel.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
		'
		'vsIndexTab1
		'
		Me.vsIndexTab1.Controls.Add(Me.C1DockingTabPage1)
		Me.vsIndexTab1.Controls.Add(Me.C1DockingTabPage2)
		Me.vsIndexTab1.Location = New System.Drawing.Point(12, 74)
		Me.vsIndexTab1.Name = "vsIndexTab1"
		Me.vsIndexTab1.SelectedIndex = 1
		Me.vsIndexTab1.Size = New System.Drawing.Size(338, 472)
		Me.vsIndexTab1.TabIndex = 21
		Me.vsIndexTab1.TabsSpacing = 0
		Me.vsIndexTab1.VisualStyleBase = C1.Win.C1Command.VisualStyle.Office2007Blue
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
		Me.TreeView1.Location = New System.Drawing.Point(5, 8)
		Me.TreeView1.Name = "TreeView1"
		Me.TreeView1.Size = New System.Drawing.Size(326, 433)
		Me.TreeView1.TabIndex = 12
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
		Me.lstSearchResults.Location = New System.Drawing.Point(5, 60)
		Me.lstSearchResults.Name = "lstSearchResults"
		Me.lstSearchResults.Size = New System.Drawing.Size(365, 329)
		Me.lstSearchResults.TabIndex = 2
		'
		'txtSearchFor
		'
		Me.txtSearchFor.Location = New System.Drawing.Point(6, 30)
		Me.txtSearchFor.Name = "txtSearchFor"
		Me.txtSearchFor.Size = New System.Drawing.Size(319, 20)
		Me.txtSearchFor.TabIndex = 1
		Me.txtSearchFor.Tag = Nothing
		Me.txtSearchFor.TextDetached = True
		'
		'lblSearchFor
		'
		Me.lblSearchFor.Location = New System.Drawing.Point(4, 6)
		Me.lblSearchFor.Name = "lblSearchFor"
		Me.lblSearchFor.Size = New System.Drawing.Size(74, 20)
		Me.lblSearchFor.TabIndex = 0
		Me.lblSearchFor.Text = "Search For:"
		Me.lblSearchFor.UseMnemonic = True
		'
		'ImageList1
		'
		Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
		Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
		Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
		'
		'frmChooseOutlookFolders4
		'
		Me.AcceptButton = Me.cmdOK
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.CancelButton = Me.cmdCancel
		Me.ClientSize = New System.Drawing.Size(788, 550)
		Me.Controls.Add(Me.vsIndexTab1)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdOK)
		Me.Controls.Add(Me.cmdNewFolder)
		Me.Controls.Add(Me.cmdDeleteTheEmail)
		Me.Controls.Add(Me.txtSubject)
		Me.Controls.Add(Me.txtEmailTo)
		Me.Controls.Add(Me.lblTo)
		Me.Controls.Add(Me.Picture1)
		Me.Controls.Add(Me.lblSubject)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmChooseOutlookFolders4"
		Me.Text = "Sent Items Organizer: Choose Where To File The Email"
		Me.Picture1.ResumeLayout(False)
		Me.Picture1.PerformLayout()
		CType(Me.vsIndexTab1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.vsIndexTab1.ResumeLayout(False)
		Me.C1DockingTabPage1.ResumeLayout(False)
		Me.C1DockingTabPage2.ResumeLayout(False)
		CType(Me.txtSearchFor, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
#End Region 
	Public WithEvents txtSubject As System.Windows.Forms.TextBox
	Public WithEvents txtEmailTo As System.Windows.Forms.TextBox
	Public WithEvents lblTo As System.Windows.Forms.Label
	Public WithEvents Picture1 As System.Windows.Forms.Panel
	Public WithEvents txtMRUFolder2 As System.Windows.Forms.TextBox
	Public WithEvents chkShowRights As System.Windows.Forms.CheckBox
	Public WithEvents txtMRUFolder15 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder13 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder14 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder12 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder10 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder11 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder9 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder7 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder8 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder6 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder4 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder5 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder3 As System.Windows.Forms.TextBox
	Public WithEvents txtMRUFolder1 As System.Windows.Forms.TextBox
	Public WithEvents lblSubject As System.Windows.Forms.Label
	Friend WithEvents cmdDeleteTheEmail As C1.Win.C1Input.C1Button
	Friend WithEvents cmdNewFolder As C1.Win.C1Input.C1Button
	Friend WithEvents cmdOK As C1.Win.C1Input.C1Button
	Friend WithEvents cmdCancel As C1.Win.C1Input.C1Button
	Friend WithEvents vsIndexTab1 As C1.Win.C1Command.C1DockingTab
	Friend WithEvents C1DockingTabPage1 As C1.Win.C1Command.C1DockingTabPage
	Friend WithEvents C1DockingTabPage2 As C1.Win.C1Command.C1DockingTabPage
	Public WithEvents TreeView1 As System.Windows.Forms.TreeView
	Friend WithEvents lstSearchResults As System.Windows.Forms.ListBox
	Friend WithEvents txtSearchFor As C1.Win.C1Input.C1TextBox
	Friend WithEvents lblSearchFor As C1.Win.C1SuperTooltip.C1SuperLabel
	Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
End Class
End Namespace
