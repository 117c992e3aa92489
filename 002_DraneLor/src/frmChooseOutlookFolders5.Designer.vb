<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChooseOutlookFolders5
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		Try
			If Disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(Disposing)
		End Try
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents lblMain As C1.Win.C1SuperTooltip.C1SuperLabel
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChooseOutlookFolders5))
        Me.lblMain = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.lblCheckInstructions2 = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.lblCheckInstructions1 = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.cmdClear = New C1.Win.C1Input.C1Button()
        Me.cmdCancel = New C1.Win.C1Input.C1Button()
        Me.cmdOK = New C1.Win.C1Input.C1Button()
        Me.cmdNewFolder = New C1.Win.C1Input.C1Button()
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblMain
        '
        Me.lblMain.Location = New System.Drawing.Point(12, 14)
        Me.lblMain.Name = "lblMain"
        Me.lblMain.Size = New System.Drawing.Size(466, 20)
        Me.lblMain.TabIndex = 33
        Me.lblMain.Text = "Please select a folder"
        Me.lblMain.UseMnemonic = True
        '
        'TreeView1
        '
        Me.TreeView1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TreeView1.HideSelection = False
        Me.TreeView1.Location = New System.Drawing.Point(15, 35)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.Size = New System.Drawing.Size(457, 433)
        Me.TreeView1.TabIndex = 34
        '
        'lblCheckInstructions2
        '
        Me.lblCheckInstructions2.Location = New System.Drawing.Point(16, 549)
        Me.lblCheckInstructions2.Name = "lblCheckInstructions2"
        Me.lblCheckInstructions2.Size = New System.Drawing.Size(467, 39)
        Me.lblCheckInstructions2.TabIndex = 41
        Me.lblCheckInstructions2.Text = "Also, holding down the Ctrl key while checking or unchecking a folder results in " &
    "all the children being checked or unchecked as well. "
        Me.lblCheckInstructions2.UseMnemonic = True
        '
        'lblCheckInstructions1
        '
        Me.lblCheckInstructions1.Location = New System.Drawing.Point(14, 513)
        Me.lblCheckInstructions1.Name = "lblCheckInstructions1"
        Me.lblCheckInstructions1.Size = New System.Drawing.Size(467, 36)
        Me.lblCheckInstructions1.TabIndex = 40
        Me.lblCheckInstructions1.Text = "Note: Holding down the Ctrl key key while expanding (clicking the '+') results in" &
    " all the children being expanded. "
        Me.lblCheckInstructions1.UseMnemonic = True
        '
        'cmdClear
        '
        Me.cmdClear.Location = New System.Drawing.Point(371, 476)
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.Size = New System.Drawing.Size(101, 22)
        Me.cmdClear.TabIndex = 39
        Me.cmdClear.Text = "C&lear all"
        Me.cmdClear.UseVisualStyleBackColor = True
        Me.cmdClear.VisualStyleBaseStyle = CType(2, C1.Win.C1Input.VisualStyle)
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(125, 476)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(100, 24)
        Me.cmdCancel.TabIndex = 37
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        Me.cmdCancel.VisualStyleBaseStyle = CType(2, C1.Win.C1Input.VisualStyle)
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(15, 476)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(100, 24)
        Me.cmdOK.TabIndex = 36
        Me.cmdOK.Text = "&Ok"
        Me.cmdOK.UseVisualStyleBackColor = True
        Me.cmdOK.VisualStyleBaseStyle = CType(2, C1.Win.C1Input.VisualStyle)
        '
        'cmdNewFolder
        '
        Me.cmdNewFolder.Location = New System.Drawing.Point(262, 476)
        Me.cmdNewFolder.Name = "cmdNewFolder"
        Me.cmdNewFolder.Size = New System.Drawing.Size(100, 24)
        Me.cmdNewFolder.TabIndex = 38
        Me.cmdNewFolder.Text = "New Folder..."
        Me.cmdNewFolder.UseVisualStyleBackColor = True
        Me.cmdNewFolder.VisualStyleBaseStyle = CType(2, C1.Win.C1Input.VisualStyle)
        '
        'C1SizerLight1
        '
        Me.C1SizerLight1.ResizeFonts = False
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'Timer1
        '
        '
        'frmChooseOutlookFolders5
        '
        Me.C1SizerLight1.SetAutoResize(Me, True)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(495, 600)
        Me.Controls.Add(Me.lblCheckInstructions2)
        Me.Controls.Add(Me.lblCheckInstructions1)
        Me.Controls.Add(Me.cmdClear)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdNewFolder)
        Me.Controls.Add(Me.TreeView1)
        Me.Controls.Add(Me.lblMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmChooseOutlookFolders5"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select Outlook Folder"
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents lblCheckInstructions2 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents lblCheckInstructions1 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents cmdClear As C1.Win.C1Input.C1Button
    Friend WithEvents cmdCancel As C1.Win.C1Input.C1Button
    Friend WithEvents cmdOK As C1.Win.C1Input.C1Button
    Friend WithEvents cmdNewFolder As C1.Win.C1Input.C1Button
    Friend WithEvents C1SizerLight1 As C1.Win.C1Sizer.C1SizerLight
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

#End Region
End Class
