' Declares the designer half of a Windows Forms dialog: the controls are WithEvents fields, and
' the rest is state for Outlook folder choice, reached through the Outlook object model and a
' Redemption session. The constructor has InitializeComponent build the controls before any other
' code can touch them. Dispose then frees the designer's component container before the base form
' disposes itself. A public event hands results to subscribers.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmChooseOutlookFolders3
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handlers bind to these controls with Handles clauses; assigning a new
    ''' instance moves those bindings to it.
    ''' </summary>
    Friend WithEvents C1SuperLabel1 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents lblCheckInstructions2 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents lblCheckInstructions1 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents lblMain As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents vsIndexTab1 As C1.Win.C1Command.C1DockingTab
    Friend WithEvents C1DockingTabPage1 As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents C1DockingTabPage2 As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents lstSearchResults As System.Windows.Forms.ListBox
    Friend WithEvents txtSearchFor As C1.Win.C1Input.C1TextBox
    Friend WithEvents lblSearchFor As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents cmdClear As C1.Win.C1Input.C1Button
    Friend WithEvents cmdCancel As C1.Win.C1Input.C1Button
    Friend WithEvents cmdOK As C1.Win.C1Input.C1Button
    Friend WithEvents cmdNewFolder As C1.Win.C1Input.C1Button
    Friend WithEvents cmdDeleteTheEmail As C1.Win.C1Input.C1Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

    ''' <summary>
    ''' Both names are compile-time constants, so every use gets the same fixed text.
    ''' </summary>
    Private Const m_friendlyName As String = "Elneto Software"
    Private Const m_engineSection As String = "ElnetoSoftware"

    Private m_expandingSubfoldersText As String = "Expanding Subfolders..."

    ''' <summary>
    ''' Declared WithEvents so the Redemption folder dialog's events can be handled with Handles
    ''' clauses on this form.
    ''' </summary>
    Private WithEvents m_pickFoldersDialog As Redemption.RDOSelectFoldersDialog

	Private m_nameSpace As Microsoft.Office.Interop.Outlook.NameSpace
	Private m_rdoSession As Redemption.RDOSession
	Private m_node As System.Windows.Forms.TreeNode
	Private m_parent As System.Windows.Forms.TreeNode
	Private m_defaultInboxNode As System.Windows.Forms.TreeNode
	''' <summary>
	''' Each default folder is kept as plain strings, with an entry ID and a store ID that together
	''' locate a folder in an Outlook profile.
	''' </summary>
	Private m_defaultInboxEntryId, m_defaultInboxStoreId, m_defaultInboxFullPath As String
	Private m_defaultInboxName As String
	Private m_defaultContactsName, m_defaultContactsEntryId, m_defaultContactsStoreId As String
	Private m_defaultOutboxFolderName, m_defaultOutboxEntryId, m_defaultOutboxStoreId As String
	Private m_folderIndex As Integer
	Private m_defaultDraftsFolderName, m_defaultDraftsEntryId, m_defaultDraftsStoreId As String
	Private m_defaultConflictsFolderName, m_defaultConflictsEntryId, m_defaultConflictsStoreId As String
	Private m_defaultSyncIssuesFolderName, m_defaultSyncIssuesEntryId, m_defaultSyncIssuesStoreId As String
	Private m_defaultJournalFolderName, m_defaultJournalEntryId, m_defaultJournalStoreId As String
	''' <summary>
	''' These dictionaries use string keys; calling Add with a key already present throws, and
	''' lookups are case-sensitive by default.
	''' </summary>
	Private m_folderList As Dictionary(Of String, CFolder)
	Private m_folderListFullPaths As Dictionary(Of String, String)
	Private m_subfoldersWantedList As Dictionary(Of String, CFolder)
	Private m_singleFolderOnly As Boolean
	Private m_mainLabel As String
	Private m_cancelled As Boolean
	Private m_deleted As Boolean
	Private m_pickedMRU As Boolean
	Private m_pickedSelectedFolder As Boolean
	Private m_errorOccurred As Boolean
	Private m_olVersion As String
	Private m_imageListLoaded As Boolean
	Private m_lastFolderChosen As String
	Private m_keepGoing As Boolean
	Private m_recordset As ADODB.Recordset
	Private m_initializing As Boolean
	Private m_langStrings As Dictionary(Of String, String)
    Private m_ensureVisibleCalled As Boolean

	''' <summary>
	''' Subscribers attach with AddHandler or Handles, and RaiseEvent reaches none of them if none
	''' are attached.
	''' </summary>
	Public Event FoldersChosen As FoldersChosenEventHandler

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Dispose run even if disposing the components throws.
        Try
            ' Components are released only on explicit disposal (disposing True) and only when the
            ' container was created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
