' A dialog for choosing Outlook folders, either by ticking them in a tree or by picking a folder
' path from a search-results list. The chosen folders are kept in m_folderList as CFolder items.
' The OK, Cancel and Delete buttons each call PrepareFolderlist, raise FoldersChosen with that
' list and hide the form. The Application property must be set first, because each Redemption
' session is attached through the MAPI namespace it stores. A folder confirmed from the search
' list is also recorded in a 15-slot most-recently-used list kept in the application's saved
' settings.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.Office.Interop
Imports Redemption
Imports C1.Win.C1Command
Partial Public Class frmChooseOutlookFolders4
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Used as the title of the message boxes shown to the user.
    ''' </summary>
    Private Const m_friendlyName As String = "Elneto Software"
    Private Const m_engineSection As String = "ElnetoSoftware"
    Dim m_expandingSubfoldersText As String = "Expanding Subfolders..."
    ''' <summary>
    ''' Set by the Application property; its MAPIOBJECT is assigned to every Redemption session this
    ''' form creates, so folder lookups fail while it is Nothing.
    ''' </summary>
    Dim m_nameSpace As Microsoft.Office.Interop.Outlook.NameSpace
    ''' <summary>
    ''' Holds the tree node that was selected last; AfterSelect replaces it on each selection.
    ''' </summary>
    Dim m_node As TreeNode
    Dim m_parent As TreeNode
    Dim m_defaultInboxNode As TreeNode

    Dim m_defaultInboxEntryId As String
    Dim m_defaultInboxStoreId As String
    Dim m_defaultInboxFullPath As String
    Dim m_defaultInboxName As String
    Dim m_defaultContactsName As String
    Dim m_defaultContactsEntryId As String
    Dim m_defaultContactsStoreId As String
    Dim m_folderIndex As Integer
    ''' <summary>
    ''' A 1-based Collection of CFolder items, passed with FoldersChosen. The folderList setter,
    ''' Clear All and a resolved search result each replace it with a new Collection rather than
    ''' emptying it.
    ''' </summary>
    Dim m_folderList As Collection
    Dim m_folderListFullPaths As Collection
    Dim m_subfoldersWantedList As Collection
    Dim m_singleFolderOnly As Boolean
    Dim m_mainLabel As String

    ''' <summary>
    ''' True after Cancel; OK and Delete set it back to False.
    ''' </summary>
    Private m_cancelled As Boolean

    ''' <summary>
    ''' Raised by each of the three closing buttons, always after PrepareFolderlist, with
    ''' m_folderList as its argument.
    ''' </summary>
    Public Event FoldersChosen As FoldersChosenEventHandler

    ''' <summary>
    ''' Set only by the Delete button; while it is True the search-tab OK handling does nothing.
    ''' </summary>
    Dim m_deleted As Boolean
    ''' <summary>
    ''' When True, the OK handling only checks that the first folder in m_folderList can still be
    ''' opened and leaves the list as it is.
    ''' </summary>
    Dim m_pickedMRU As Boolean
    ''' <summary>
    ''' Set once a search result has been resolved into m_folderList; it gates the MRU update.
    ''' </summary>
    Dim m_pickedSelectedFolder As Boolean
    Dim m_errorOccurred As Boolean
    ''' <summary>
    ''' Only the first two characters of Outlook's Version string are kept.
    ''' </summary>
    Dim m_olVersion As String
    Dim m_imageListLoaded As Boolean
    Dim m_lastFolderChosen As String
    Dim m_keepGoing As Boolean
    Dim m_recordset As ADODB.Recordset
    Dim m_initializing As Boolean
    Dim m_langStrings As Dictionary(Of String, String)
    Dim m_ensureVisibleCalled As Boolean
    Public WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents C1DockingTabPage2 As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents lstSearchResults As System.Windows.Forms.ListBox
    Friend WithEvents txtSearchFor As C1.Win.C1Input.C1TextBox
    Friend WithEvents lblSearchFor As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents C1DockingTabPage1 As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents cmdCancel As C1.Win.C1Input.C1Button
    Friend WithEvents vsIndexTab1 As C1.Win.C1Command.C1DockingTab
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Dim components As System.ComponentModel.IContainer
    Friend WithEvents cmdOK As C1.Win.C1Input.C1Button
    Friend WithEvents cmdNewFolder As C1.Win.C1Input.C1Button
    Friend WithEvents cmdDeleteTheEmail As C1.Win.C1Input.C1Button
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList

    Public Sub New()
    End Sub

    Public WriteOnly Property MainLabel() As String
        Set(ByVal value As String)
            m_mainLabel = value
        End Set
    End Property
    ''' <summary>
    ''' The Application object itself is not kept; only its version prefix and MAPI namespace are
    ''' stored.
    ''' </summary>
    Public WriteOnly Property Application() As Microsoft.Office.Interop.Outlook.Application
        Set(ByVal value As Microsoft.Office.Interop.Outlook.Application)
            m_olVersion = value.Version
            m_olVersion = VB.Left(m_olVersion, 2)
            m_nameSpace = Nothing
            m_nameSpace = value.GetNamespace("MAPI")
        End Set
    End Property
    Property LastFolderChosen() As String
        Get
            Return m_lastFolderChosen
        End Get
        Set(ByVal value As String)
            m_lastFolderChosen = value
        End Set
    End Property
    ReadOnly Property ErrorOccurred() As Boolean
        Get
            Return m_errorOccurred
        End Get
    End Property
    ''' <summary>
    ''' The setter builds a new Collection by passing each item's name, entry ID and store ID to
    ''' AddToFolderList, so every item of value must be a CFolder. Setting value to Nothing
    ''' afterwards only clears the ByVal parameter, not the caller's reference.
    ''' </summary>
    Property folderList() As Collection
        Get
            Return m_folderList
        End Get
        Set(ByVal value As Collection)

            m_folderList = Nothing
            m_folderList = New Collection
            Dim j As Integer
            Dim tmpFolder As CFolder
            With value
                For j = 1 To .Count
                    tmpFolder = .Item(j)
                    AddToFolderList(tmpFolder.Name, tmpFolder.EntryId, tmpFolder.StoreId)
                Next j
            End With
            value = Nothing

        End Set

    End Property
    Property SingleFolderOnly() As Boolean
        Set(ByVal value As Boolean)
            m_singleFolderOnly = value
        End Set
        Get
            Return m_singleFolderOnly
        End Get
    End Property

    Public Sub HideIt()
        Me.Hide()
    End Sub
    ''' <summary>
    ''' Drops the form's references to the COM objects and collections; the form itself is neither
    ''' closed nor disposed here.
    ''' </summary>
    Public Sub Terminate()
        m_subfoldersWantedList = Nothing
        m_recordset = Nothing
        m_defaultInboxNode = Nothing
        m_nameSpace = Nothing
        m_node = Nothing
        m_parent = Nothing
        m_folderList = Nothing
    End Sub

    ''' <summary>
    ''' Converts twips to pixels at the screen's horizontal DPI, since there are 1440 twips to an
    ''' inch: 1440 twips at 96 DPI gives 96 pixels, and 720 gives 48. After an error the function
    ''' shows two messages and returns 0.
    ''' </summary>
    Private Function TwipsToPixelsX(ByVal Twips As Integer) As Integer
        On Error GoTo ErrHandler
        Dim lngPixels As Integer
        Dim lngScreenDC As Integer
        Dim gr As Graphics
        lngPixels = 0
        gr = CreateGraphics()
        lngScreenDC = 0
        lngPixels = Twips * gr.DpiX / 1440
        gr.Dispose()
        TwipsToPixelsX = lngPixels
        Exit Function
ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".TwipsToPixelsX")
        YSUtil_MsgBox("Twips: " & Twips, MsgBoxResult.Ok, m_section & ".TwipsToPixelsX")
    End Function


    ''' <summary>
    ''' Handles OK on the search tab and takes one of three paths: nothing after Delete; a check of
    ''' the first listed folder when an MRU entry was picked; otherwise, unless cancelled, resolving
    ''' the selected search result and recording it.
    ''' </summary>
    Private Sub SimulateSelectedFolderOKClick()
        On Error GoTo ErrHandler
        Dim i As Integer
        Dim compareValue As Integer
        Dim selectedPath As String
        Dim folderPath As String

        Dim pickedFolder As Redemption.RDOFolder2

        If Not m_deleted Then


            If m_pickedMRU Then
                Dim folder As CFolder
                folder = m_folderList.Item(1)
                Dim mySession As Redemption.RDOSession
                ' The Redemption session shares Outlook's MAPI session through MAPIOBJECT, so
                ' folders are looked up by entry ID and store ID in the same profile.
                mySession = CreateObject("SSOutlook.SSRDOSession")
                mySession.MAPIOBJECT = m_nameSpace.MAPIOBJECT
                pickedFolder = GetRDOFolder(mySession, folder.EntryId, folder.StoreId, "")

                If pickedFolder Is Nothing Then
                    ' The user sees help text 216 from m_langStrings, and the failing folder name
                    ' goes to the log message.
                    MsgBox(YSUtil_GetHelpForControl(m_langStrings, 216), , m_friendlyName)
                    YSUtil_MsgBox("Error occurred.  Could not retrieve folder from MRU List: '" & folder.Name & "'", MsgBoxResult.Ok, m_section & ".cmdSelectedFolderOK")
                    pickedFolder = Nothing
                    mySession = Nothing
                    folder = Nothing
                    Exit Sub
                End If

                pickedFolder = Nothing
                mySession = Nothing

            Else
                If Not m_cancelled Then


                    selectedPath = lstSearchResults.SelectedItem
                    ' With no item selected in the search list, selectedPath is empty and the folder list
                    ' stays as it was.
                    If selectedPath <> "" Then
                        Dim mySession As Redemption.RDOSession
                        mySession = CreateObject("SSOutlook.SSRDOSession")
                        mySession.MAPIOBJECT = m_nameSpace.MAPIOBJECT

                        ' A Nothing result is reported to the user and the method exits with
                        ' m_folderList unchanged.
                        pickedFolder = mySession.GetFolderFromPath(selectedPath)
                        If Not pickedFolder Is Nothing Then
                            ' A resolved search result replaces the whole list, so only this one
                            ' folder is chosen.
                            m_folderList = Nothing
                            m_folderList = New Collection
                            Dim folder As New CFolder()
                            folder.Name = pickedFolder.Name
                            folderPath = pickedFolder.FolderPath
                            WriteToLog("myRDOFolder.FolderPath: " & folderPath, MsgBoxStyle.OkOnly, "cmdSelectedFolder_Click")
                            ' Only folderPath gets the leading "\\". The path that is logged,
                            ' compared and saved always starts with it, while pickedFolder.FolderPath
                            ' is left as returned.
                            If VB.Left(pickedFolder.FolderPath, 2) <> "\\" Then
                                folderPath = "\\" & pickedFolder.FolderPath
                            End If
                            folder.EntryId = pickedFolder.EntryID
                            folder.StoreId = pickedFolder.StoreID

                            m_folderList.Add(folder)
                            folder = Nothing
                            m_pickedMRU = False
                            m_keepGoing = False
                            m_pickedSelectedFolder = True
                        Else
                            MsgBox("Folder not found or permission not granted.  Please select another folder or choose Cancel and manually file this email.", , m_friendlyName)
                            YSUtil_MsgBox("Error occurred.  Could not retrieve folder from path '" & selectedPath & "'", MsgBoxResult.Ok, m_section & ".cmdSelectedFolderOK")
                            pickedFolder = Nothing
                            mySession = Nothing
                            Exit Sub
                        End If
                        pickedFolder = Nothing
                        mySession = Nothing
                        If m_pickedSelectedFolder Then

                            Dim index As Integer

                            Dim mruFolderPath As String
                            Dim mruEntryId As String
                            Dim foldername As String
                            Dim mru As CFolder
                            Dim appTitle As String
                            appTitle = YSUtil_GetAppTitle()
                            ' Scans MRUFolder1 to MRUFolder15 and stops at the first empty slot. A
                            ' non-zero YSUtil_Compare result means the folder is already listed.
                            ' If slot 1 is empty, compareValue stays 0 and the folder is added.
                            For i = 1 To 15
                                foldername = GetSetting(appTitle, m_section, "MRUFolder" & i, "")
                                If foldername = "" Then Exit For
                                WriteToLog("Comparing " & folderPath & " and " & foldername, MsgBoxStyle.OkOnly, "ChooseOutlookFolder")
                                compareValue = YSUtil_Compare(folderPath, foldername)
                                If compareValue Then
                                    WriteToLog("Found it in the list", MsgBoxStyle.OkOnly, "ChooseOutlookFolder")
                                    Exit For
                                End If
                            Next
                            If Not compareValue Then
                                WriteToLog("Did not find it in the list...adding it", MsgBoxStyle.OkOnly, "ChooseOutlookFolder")
                                ' Shifts slots 14..1 down by one, working from the bottom so that
                                ' each slot is copied before it is overwritten. Slot 15's old
                                ' entry is lost. With A in slot 1 and B in slot 2, B moves to slot
                                ' 3 and A to slot 2, which frees slot 1. The foldername variable
                                ' carries the store ID here.
                                For index = 14 To 1 Step -1
                                    mruFolderPath = GetSetting(appTitle, m_section, "MRUFolder" & index, "")
                                    mruEntryId = GetSetting(appTitle, m_section, "MRUEntryId" & index, "")
                                    foldername = GetSetting(appTitle, m_section, "MRUStoreId" & index, "")
                                    SaveSetting(appTitle, m_section, "MRUFolder" & (index + 1), mruFolderPath)
                                    SaveSetting(appTitle, m_section, "MRUEntryId" & (index + 1), mruEntryId)
                                    SaveSetting(appTitle, m_section, "MRUStoreId" & (index + 1), foldername)
                                Next

                                mru = m_folderList.Item(1)
                                ' Slot 1 gets the "\\"-prefixed path, together with the IDs of the
                                ' folder just placed in m_folderList.
                                SaveSetting(appTitle, m_section, "MRUFolder1", folderPath)
                                SaveSetting(appTitle, m_section, "MRUEntryId1", mru.EntryId)
                                SaveSetting(appTitle, m_section, "MRUStoreId1", mru.StoreId)
                                mru = Nothing
                            End If
                            ' Set whether or not the folder was already in the list; a folder that
                            ' was found is not moved to the top.
                            m_lastFolderChosen = folderPath
                        End If

                    End If

                End If


            End If

        End If
        Exit Sub
ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".SimulateSelectedFolderOkClick")
    End Sub



    ''' <summary>
    ''' The search list is checked only when the second tab is selected. The event is raised and the
    ''' form hidden even when that check exits early, and in that case m_folderList keeps its
    ''' previous content. The selected tab index is saved so it can be restored later.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        If vsIndexTab1.SelectedIndex = 1 Then
            SimulateSelectedFolderOKClick()
        End If

        m_cancelled = False
        m_keepGoing = False

        SaveSetting(YSUtil_GetAppTitle(), m_section, "LastFolderTabShown", vsIndexTab1.SelectedIndex)
        PrepareFolderlist()
        RaiseEvent FoldersChosen(m_folderList)

        ' The recent-folder boxes call this handler directly, not through the button: the result is
        ' set here as well, since hiding a modal form alone makes ShowDialog return Cancel under Mono.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        HideIt()

    End Sub

    ''' <summary>
    ''' Raises the same event as OK; only m_cancelled tells the two apart. No DialogResult is set
    ''' here.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        m_cancelled = True
        m_keepGoing = False
        PrepareFolderlist()
        RaiseEvent FoldersChosen(m_folderList)
        HideIt()
    End Sub

    ''' <summary>
    ''' Marks the email for deletion; m_deleted makes any later search-tab OK handling do nothing.
    ''' </summary>
    Private Sub cmdDeleteTheEmail_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDeleteTheEmail.Click
        m_deleted = True
        m_cancelled = False
        m_keepGoing = False
        PrepareFolderlist()
        RaiseEvent FoldersChosen(m_folderList)
        HideIt()
    End Sub

    ''' <summary>
    ''' Unticks a node and, recursively, all of its descendants in depth-first order. Each child
    ''' that was collapsed before its own recursion is collapsed again afterwards. After an error
    ''' the remaining children of that node are skipped, but the caller's loop goes on.
    ''' </summary>
    Private Sub UncheckNodeAndChildren(theNode As TreeNode)
        On Error GoTo ErrHandler
        theNode.Checked = False
        Dim i As Integer
        Dim node As TreeNode
        Dim mustCollapse As Boolean
        WriteToLog("Clearing " & theNode.FullPath, MsgBoxStyle.OkOnly, "UncheckNodeAndChildren")
        ' Nodes is 0-based, so the 1-based counter is reduced by one.
        For i = 1 To theNode.Nodes.Count
            node = theNode.Nodes.Item(i - 1)
            mustCollapse = False
            If Not node.IsExpanded Then
                mustCollapse = True
            End If
            UncheckNodeAndChildren(node)
            If mustCollapse Then
                node.Collapse()
            End If


            node = Nothing
        Next
        Exit Sub
ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , m_section & ".UncheckNodeAndChildren")
    End Sub
    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        On Error GoTo ErrHandler
        ' Clear All empties the chosen folder list, and the list of folders wanted with their
        ' subfolders (Ctrl-ticked), as well as the checkboxes.
        m_folderList = Nothing
        m_folderList = New Collection
        m_subfoldersWantedList = New Collection
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ' BeginUpdate stops redrawing during the walk; the error handler also calls EndUpdate, so
        ' the tree is never left frozen.
        TreeView1.BeginUpdate()
        Dim i As Integer
        Dim theNode As TreeNode
        Dim mustCollapse As Boolean
        For i = 1 To TreeView1.Nodes.Count
            theNode = TreeView1.Nodes.Item(i - 1)
            mustCollapse = False
            ' A collapsed root is fully expanded with ExpandAll before unticking and collapsed
            ' again afterwards, which hides the descendants that ExpandAll opened.
            If Not theNode.IsExpanded Then
                theNode.ExpandAll()
                mustCollapse = True
            End If
            UncheckNodeAndChildren(theNode)
            If mustCollapse Then
                theNode.Collapse()
            End If

            theNode = Nothing
        Next
        TreeView1.EndUpdate()
        System.Windows.Forms.Cursor.Current = Cursors.Default
        Exit Sub
ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , m_section & ".ClearAll")
        TreeView1.EndUpdate()
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Keeps the node the user selected last.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        m_node = Nothing
        m_node = e.Node
    End Sub

End Class
