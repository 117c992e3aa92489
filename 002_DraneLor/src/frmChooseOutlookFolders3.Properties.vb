' Gives the folder-picking form the surface its caller uses. The caller hands in the Outlook
' application, from which a two-character version prefix and the MAPI namespace are kept. It also
' sets a label, a single-folder flag, a last-chosen folder and a starting folder list, and reads
' back the chosen folder, the error flag and the edited list. The incoming folder list is copied
' into the form's own dictionary entry by entry. HideIt hides the form while its state stays
' readable, and Terminate then drops the references the form holds.
Imports Microsoft.Office.Interop
Imports Redemption
Imports ADODB
Imports System.Threading.Thread
Imports System.Runtime.InteropServices


Partial Public Class frmChooseOutlookFolders3
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
    Public WithEvents TreeView1 As System.Windows.Forms.TreeView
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
#End Region

#Region "Methods Exposed to Other Objects"

    Public WriteOnly Property MainLabel() As String
        Set(ByVal value As String)
            ' Write-only, so the label text stored in m_mainLabel cannot be read back through this
            ' property.
            m_mainLabel = value
        End Set
    End Property

    ''' <summary>
    ''' We need a handle to the Outlook Application object
    ''' </summary>
    ''' <value>Outlook Application object</value>
    ''' <remarks></remarks>
    Public WriteOnly Property Application() As Outlook.Application
        Set(ByVal value As Outlook.Application)
            ' Only the first two characters of the version are kept, so "16.0.0.1234" becomes
            ' "16".
            m_olVersion = value.Version
            m_olVersion = Strings.Left(m_olVersion, 2)

            m_nameSpace = Nothing
            ' Setting Application again replaces the namespace, binding the form to that
            ' application's MAPI session.
            m_nameSpace = value.GetNamespace("MAPI")
        End Set
    End Property

    Public Property LastFolderChosen() As String
        Get
            Return m_lastFolderChosen
        End Get
        Set(ByVal value As String)
            m_lastFolderChosen = value
        End Set
    End Property

    ''' <summary>
    ''' There is no setter, so callers can only read this flag.
    ''' </summary>
    Public ReadOnly Property ErrorOccurred() As Boolean
        Get
            Return m_errorOccurred
        End Get
    End Property

    Public Property folderList() As Dictionary(Of String, CFolder)
        Get
            Return m_folderList
        End Get
        Set(ByVal value As Dictionary(Of String, CFolder))
            m_folderList = Nothing
            ' A fresh dictionary on each set means earlier entries are discarded, not merged.
            m_folderList = New Dictionary(Of String, CFolder)

            ' m_folderList is a copy, so ticks and unticks in the tree leave the caller's dictionary
            ' alone until OK hands the list back. Passing Nothing fails at the loop below.
            Dim entry As KeyValuePair(Of String, CFolder)
            For Each entry In value
                ' Only each entry's Name, EntryId and StoreId are passed on; the caller's keys are
                ' not.
                AddToFolderList(entry.Value.Name, entry.Value.EntryId, entry.Value.StoreId)
            Next

            ' The parameter is ByVal, so this clears only the local reference, not the caller's
            ' dictionary.
            value = Nothing
        End Set
    End Property

    Public Property SingleFolderOnly() As Boolean
        Get
            Return m_singleFolderOnly
        End Get
        Set(ByVal value As Boolean)
            m_singleFolderOnly = value
        End Set
    End Property

    Public Sub HideIt()
        ' Hide keeps the form alive, so properties such as LastFolderChosen stay readable after it
        ' is hidden.
        Me.Hide()
    End Sub

    Public Sub Terminate()
        ' Clearing these lets the objects they held, including the MAPI namespace, be released;
        ' folderList returns Nothing afterwards.
        m_subfoldersWantedList = Nothing
        m_recordset = Nothing
        m_defaultInboxNode = Nothing
        m_nameSpace = Nothing
        m_node = Nothing
        m_parent = Nothing
        m_folderList = Nothing
        m_rdoSession = Nothing
    End Sub

#End Region

End Class
