' Shows a picker for mail folders and turns the user's choice into a collection of CFolder entries
' in m_folderList. ShowIt clears the outcome flags, rebuilds and localizes the controls, then does
' one of two things. If a setting asks for it, it hands the choice to NativePickFolder. Otherwise
' it fills the tree from each store through LoadFolderNames and shows the form modally. Afterwards
' PrepareFolderlist reads the flags m_deleted, m_pickedMRU, m_pickedSelectedFolder and m_cancelled
' to decide how m_folderList is built, and in single-folder mode it pushes a newly picked path to
' the head of a fifteen-slot MRU list kept in the application settings. ShowIt and
' PrepareFolderlist each open their own RDO session on the MAPI object of m_nameSpace, so
' m_nameSpace must be set first.
Partial Public Class frmChooseOutlookFolders4
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True unless an error is trapped, the dialog can't be shown, or it closes with
    ''' Cancel; on the native path it returns whatever NativePickFolder returns. Errors before the
    ''' modal call jump to ShowIt_Error.
    ''' </summary>
    Public Function ShowIt() As Boolean
        On Error GoTo ShowIt_Error

        Dim myStoreId As String
        Dim myEntryId As String
        Dim myFolder As Redemption.RDOFolder
        Dim myCFolder As CFolder
        Dim myNode As System.Windows.Forms.TreeNode
        myNode = Nothing
        Dim myStatus As System.Windows.Forms.DialogResult
        Dim ii As Integer
        ' strLine is a progress marker, moved forward before risky steps, so the message in
        ' ShowIt_Error tells which stage failed.
        Dim strLine As Integer = 2

        ' Clears outcomes left from an earlier showing; PrepareFolderlist tests these flags in the
        ' order deleted, MRU, selected folder, cancelled, so the first one set wins.
        m_pickedSelectedFolder = False
        m_cancelled = False
        m_deleted = False
        m_pickedMRU = False
        m_errorOccurred = False

        ShowIt = True

        ' The controls are made anew on each showing, so a form shown again first drops the old
        ' controls and the image list's loaded flag.
        Me.Controls.Clear()
        m_imageListLoaded = False
        InitializeComponent()

        ' Captions must be set after InitializeComponent, which has just recreated the controls
        ' with their designer text.
        CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, m_engineSection)
        m_expandingSubfoldersText = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 247)
        Me.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 218)

        Dim myTab As C1.Win.C1Command.C1DockingTabPage

        myTab = Me.vsIndexTab1.TabPages.Item(0)
        If Not myTab Is Nothing Then myTab.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 219)
        myTab = Nothing

        ' The second tab is optional, so its caption is set only when the tab control has at least
        ' two pages.
        If Me.vsIndexTab1.TabCount >= 2 Then
            myTab = Me.vsIndexTab1.TabPages.Item(1)
            If Not myTab Is Nothing Then myTab.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 220)
            myTab = Nothing
        End If

        Me.cmdDeleteTheEmail.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 221)
        Me.cmdNewFolder.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 222)
        Me.cmdClear.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 223)
        Me.chkShowRights.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 224)
        Me.lblCheckInstructions1.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 225)
        Me.lblCheckInstructions2.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 226)

        ' need rdoSession - appropriate to do right here to avoid null object exception
        Dim rdoSession As Redemption.RDOSession
        rdoSession = CreateObject("SSOutlook.SSRDOSession")
        ' Binding the RDO session to the MAPI object of m_nameSpace reuses that existing logon
        ' instead of opening a new one.
        rdoSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT

        ' check to see if we should use the default outlook set folder dialog
        Dim NativeSelectFolder As Integer
        NativeSelectFolder = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_engineSection, "UseNativeOutlookPickFolders", 0)

        ' A nonzero setting hands the whole choice to NativePickFolder; FoldersChosen is raised at
        ' once and nothing below runs, so the tree, the MRU boxes and the one-shot settings are
        ' left untouched.
        If NativeSelectFolder <> 0 Then
            ShowIt = NativePickFolder()
            RaiseEvent FoldersChosen(m_folderList)
            Exit Function
        End If

        VerifyMRUList(rdoSession)
        ' Single-folder mode shows a plain tree without check boxes and hides the Clear button and
        ' the second instruction label. Multi-folder mode turns on check boxes and starts an empty
        ' m_subfoldersWantedList, which PrepareFolderlist later walks to add child folders.
        If m_singleFolderOnly = True Then
            lblMain.Text = m_mainLabel
            Me.TreeView1.Indent = TwipsToPixelsX(350)
            Me.TreeView1.CheckBoxes = False
            Me.TreeView1.Sorted = False
            Me.TreeView1.ShowRootLines = True
            Me.lblCheckInstructions1.Visible = True
            Me.lblCheckInstructions2.Visible = False
            Me.cmdClear.Visible = False
        Else
            lblMain.Text = m_mainLabel
            Me.TreeView1.Indent = TwipsToPixelsX(350)
            Me.TreeView1.CheckBoxes = True
            Me.TreeView1.Sorted = False
            Me.TreeView1.ShowRootLines = True
            m_subfoldersWantedList = Nothing
            m_subfoldersWantedList = New Collection

            Me.lblCheckInstructions1.Visible = True
            Me.lblCheckInstructions2.Visible = True
            Me.cmdClear.Visible = True
        End If

        Dim AppTitle As String
        AppTitle = CYSUtil.YSUtil_GetAppTitle()
        ' Each MRU box and its tooltip show the same stored path; a slot never saved shows an
        ' empty string.
        txtMRUFolder1.Text = GetSetting(AppTitle, m_section, "MRUFolder1", "")
        txtMRUFolder2.Text = GetSetting(AppTitle, m_section, "MRUFolder2", "")
        txtMRUFolder3.Text = GetSetting(AppTitle, m_section, "MRUFolder3", "")
        txtMRUFolder4.Text = GetSetting(AppTitle, m_section, "MRUFolder4", "")
        txtMRUFolder5.Text = GetSetting(AppTitle, m_section, "MRUFolder5", "")
        txtMRUFolder6.Text = GetSetting(AppTitle, m_section, "MRUFolder6", "")
        txtMRUFolder7.Text = GetSetting(AppTitle, m_section, "MRUFolder7", "")
        txtMRUFolder8.Text = GetSetting(AppTitle, m_section, "MRUFolder8", "")
        txtMRUFolder9.Text = GetSetting(AppTitle, m_section, "MRUFolder9", "")
        txtMRUFolder10.Text = GetSetting(AppTitle, m_section, "MRUFolder10", "")
        txtMRUFolder11.Text = GetSetting(AppTitle, m_section, "MRUFolder11", "")
        txtMRUFolder12.Text = GetSetting(AppTitle, m_section, "MRUFolder12", "")
        txtMRUFolder13.Text = GetSetting(AppTitle, m_section, "MRUFolder13", "")
        txtMRUFolder14.Text = GetSetting(AppTitle, m_section, "MRUFolder14", "")
        txtMRUFolder15.Text = GetSetting(AppTitle, m_section, "MRUFolder15", "")
        ToolTip1.SetToolTip(txtMRUFolder1, GetSetting(AppTitle, m_section, "MRUFolder1", ""))
        ToolTip1.SetToolTip(txtMRUFolder2, GetSetting(AppTitle, m_section, "MRUFolder2", ""))
        ToolTip1.SetToolTip(txtMRUFolder3, GetSetting(AppTitle, m_section, "MRUFolder3", ""))
        ToolTip1.SetToolTip(txtMRUFolder4, GetSetting(AppTitle, m_section, "MRUFolder4", ""))
        ToolTip1.SetToolTip(txtMRUFolder5, GetSetting(AppTitle, m_section, "MRUFolder5", ""))
        ToolTip1.SetToolTip(txtMRUFolder6, GetSetting(AppTitle, m_section, "MRUFolder6", ""))
        ToolTip1.SetToolTip(txtMRUFolder7, GetSetting(AppTitle, m_section, "MRUFolder7", ""))
        ToolTip1.SetToolTip(txtMRUFolder8, GetSetting(AppTitle, m_section, "MRUFolder8", ""))
        ToolTip1.SetToolTip(txtMRUFolder9, GetSetting(AppTitle, m_section, "MRUFolder9", ""))
        ToolTip1.SetToolTip(txtMRUFolder10, GetSetting(AppTitle, m_section, "MRUFolder10", ""))
        ToolTip1.SetToolTip(txtMRUFolder11, GetSetting(AppTitle, m_section, "MRUFolder11", ""))
        ToolTip1.SetToolTip(txtMRUFolder12, GetSetting(AppTitle, m_section, "MRUFolder12", ""))
        ToolTip1.SetToolTip(txtMRUFolder13, GetSetting(AppTitle, m_section, "MRUFolder13", ""))
        ToolTip1.SetToolTip(txtMRUFolder14, GetSetting(AppTitle, m_section, "MRUFolder14", ""))
        ToolTip1.SetToolTip(txtMRUFolder15, GetSetting(AppTitle, m_section, "MRUFolder15", ""))

        Dim showrightswanted As Integer
        ' The stored value serves both as the check box state and, as nonzero or zero, to choose
        ' between ShowRights and ShowLefts.
        showrightswanted = CInt(GetSetting(AppTitle, m_section, "ShowRightsWanted", 0))

        chkShowRights.CheckState = showrightswanted
        If showrightswanted Then
            ShowRights()
        Else
            ShowLefts()
        End If

        Dim LoadRefreshWanted As Integer
        LoadRefreshWanted = CInt(GetSetting(AppTitle, m_section, "LoadRefreshWanted", 0))
        ' The folder list loads on first use, when there is no m_recordset yet, or when
        ' LoadRefreshWanted was set; writing 0 back makes a refresh request good for one showing
        ' only.
        If m_recordset Is Nothing Or LoadRefreshWanted <> 0 Then
            LoadFolderList()

            SaveSetting(AppTitle, m_section, "LoadRefreshWanted", 0)
        End If

        strLine = 8
        'need to load the image list for the Treeview control
        If m_imageListLoaded = False Then
            LoadImageList()
        End If
        strLine = 12

        Dim defaultFolder As Redemption.RDOFolder2
        ' The inbox identity is cached only while no inbox node exists; the full path kept here is
        ' what FindNodeAtPath uses later to find and bold the inbox node.
        If m_defaultInboxNode Is Nothing Then
            defaultFolder = rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
            m_defaultInboxEntryId = defaultFolder.EntryID
            m_defaultInboxStoreId = defaultFolder.Store.EntryID
            m_defaultInboxFullPath = defaultFolder.FolderPath
            m_defaultInboxName = defaultFolder.Name
            defaultFolder = Nothing
        End If

        Dim DeleteCache As Boolean
        strLine = 14

        If Not m_nameSpace Is Nothing Then
            If Not m_nameSpace.Folders Is Nothing Then
                ' FlushOutlookFolderCache is also one-shot: it is read and reset to False at once,
                ' and when it was True the tree is emptied so the stores are enumerated again
                ' below.
                DeleteCache = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_engineSection, "FlushOutlookFolderCache", False))
                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_engineSection, "FlushOutlookFolderCache", False)
                If DeleteCache = True Then Me.TreeView1.Nodes.Clear()
                strLine = 142
                If TreeView1.ImageList Is Nothing Then
                    TreeView1.ImageList = ImageList1
                End If
                strLine = 144
                ' Redraw is held off while nodes are added and expanded; the matching EndUpdate
                ' comes after the inbox handling further down.
                TreeView1.BeginUpdate()
                ' Reset so the expansion step below can tell whether the load already brought a
                ' node into view.
                m_ensureVisibleCalled = False

                CreateFolderListFullPaths(rdoSession)

                If TreeView1.Nodes.Count = 0 Then
                    ' A new tree needs its own inbox node, found again while the folders load.
                    m_defaultInboxNode = Nothing
                    WriteToLog("Loading folder list...", MsgBoxStyle.OkOnly, "ShowIt")
                    Dim rdoMyStores As Redemption.RDOStores
                    Dim rdoStore As Redemption.RDOStore
                    rdoMyStores = rdoSession.Stores

                    ' Stores are indexed from 1 here, and a store that comes back as Nothing is
                    ' skipped.
                    For ii = 1 To rdoMyStores.Count
                        strLine = 146
                        rdoStore = rdoMyStores.Item(ii)
                        If Not rdoStore Is Nothing Then
                            strLine = 148
                            ' LoadFolderNames traps its own errors, so a failing store shows its
                            ' own message and the loop goes on to the next store.
                            LoadFolderNames(rdoStore)
                        End If
                        rdoStore = Nothing
                    Next
                    WriteToLog("...Done loading folder list", MsgBoxStyle.OkOnly, "ShowIt")
                    rdoMyStores = Nothing
                End If

                strLine = 16

                ' Refills the inbox name and ids when the earlier block was skipped because an
                ' inbox node already existed; only the name and ids are refilled here, not the
                ' full path.
                If m_defaultInboxName = "" Then
                    defaultFolder = rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                    m_defaultInboxName = defaultFolder.Name
                    m_defaultInboxEntryId = defaultFolder.EntryID
                    m_defaultInboxStoreId = defaultFolder.Store.EntryID
                    defaultFolder = Nothing
                End If
                ' The contacts folder identity is fetched once and kept for as long as
                ' m_defaultContactsName is non-empty.
                If m_defaultContactsName = "" Then
                    Dim myRDOFolder2 As Redemption.RDOFolder2
                    myRDOFolder2 = rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts)
                    m_defaultContactsName = myRDOFolder2.Name
                    m_defaultContactsEntryId = myRDOFolder2.EntryID
                    m_defaultContactsStoreId = myRDOFolder2.Store.EntryID
                    myRDOFolder2 = Nothing
                End If
                Dim rdoFolder2 As Redemption.RDOFolder2

                ' Expands the tree to the first folder of the current list, unless something
                ' during the load already set m_ensureVisibleCalled or that folder is gone.
                If m_ensureVisibleCalled = False Then
                    If Not m_folderList Is Nothing Then
                        If m_folderList.Count > 0 Then
                            ' Only the first entry of m_folderList is expanded to; with three
                            ' folders passed in, the tree opens at the first one and the other two
                            ' are not expanded here.
                            myCFolder = m_folderList.Item(1)
                            myEntryId = myCFolder.EntryId
                            myStoreId = myCFolder.StoreId
                            myFolder = GetRDOFolder(rdoSession, myEntryId, myStoreId, "")
                            rdoFolder2 = myFolder
                            If Not rdoFolder2 Is Nothing Then ExpandToFolder(rdoFolder2.FolderPath)
                            rdoFolder2 = Nothing
                            myFolder = Nothing
                            myCFolder = Nothing
                        End If
                    End If
                End If
                strLine = 18
                If m_lastFolderChosen <> "" Then
                    WriteToLog("Last folder chosen: " & m_lastFolderChosen, MsgBoxStyle.OkCancel, "ShowIt")
                    ' m_lastFolderChosen is the path PrepareFolderlist stored after the last
                    ' single-folder pick, always with a leading \\, so a repeat showing on this
                    ' form scrolls back to it.
                    myNode = FindNodeAtPath(m_lastFolderChosen)
                    If Not myNode Is Nothing Then
                        myNode.EnsureVisible()
                    Else
                        WriteToLog("Warning: node not found", MsgBoxStyle.OkOnly, "ShowIt")
                    End If

                End If

                strLine = 20
                ' The inbox is shown and bolded only when no folder list was passed in. An empty
                ' list then takes the folders ticked.
                If m_folderList Is Nothing Then
                    If m_defaultInboxNode Is Nothing Then
                        strLine = 210
                        m_defaultInboxNode = FindNodeAtPath(m_defaultInboxFullPath)
                    End If
                    If Not m_defaultInboxNode Is Nothing Then
                        strLine = 220
                        m_defaultInboxNode.EnsureVisible()
                        strLine = 230
                        m_defaultInboxNode.NodeFont = New Drawing.Font(TreeView1.Font, FontStyle.Bold)
                    End If
                    ' m_node starts at the inbox node, or at Nothing when no node matched the
                    ' inbox path.
                    m_node = m_defaultInboxNode
                    m_folderList = New Collection
                End If
                myNode = Nothing
                TreeView1.EndUpdate()
                strLine = 22
                m_folderIndex = 0
                ' Sorting is switched on only after loading, so the nodes are added in store order
                ' and then sorted.
                Me.TreeView1.Sorted = True
                ' Restores the last tab shown; with nothing saved, index 1 selects the second tab.
                vsIndexTab1.SelectedIndex = CShort(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "LastFolderTabShown", 1))

                Err.Clear()
                ' From here errors are handled inline. A failing ShowDialog logs the reason, sets
                ' m_errorOccurred, returns False and raises FoldersChosen with Nothing. Cancel
                ' only returns False, without raising the event.
                On Error Resume Next
                m_keepGoing = True
                myStatus = Me.ShowDialog()
                If Err.Number Then
                    WriteToLog("Error occurred. Choose Outlook Folder dialog could not be displayed.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, m_section & ".ShowIt")
                    Err.Clear()
                    m_errorOccurred = True
                    ShowIt = False
                    m_folderList = Nothing
                    RaiseEvent FoldersChosen(m_folderList)
                ElseIf myStatus = System.Windows.Forms.DialogResult.Cancel Then
                    ShowIt = False
                End If
            End If
        End If
        Exit Function

ShowIt_Error:
        ' Any error before the modal call lands here. The strLine checkpoint names the stage: 146
        ' means the failure came while taking a store from the collection, and 148 means it came
        ' just before LoadFolderNames.
        System.Windows.Forms.Cursor.Current = Cursors.Default
        YSUtil_MsgBox("Error occurred at line " & strLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "frmChooseOutlookFolders4.ChooseOutlookFolders")
        ShowIt = False
    End Function

    ''' <summary>
    ''' Feeds one store's folders into GetFolderNames, starting at the store's IPM root with no
    ''' parent node and the store's Default flag. A store without an IPM root returns True with
    ''' nothing added. Any error shows a message and returns False.
    ''' </summary>
    Private Function LoadFolderNames(ByVal myRDOStore As Redemption.RDOStore) As Boolean
        On Error GoTo LoadFolderNames_Error

        LoadFolderNames = False

        Dim rdoMyFolder As Redemption.RDOFolder
        Dim strLine As Integer
        Dim isDefaultStore As Boolean
        strLine = 2
        rdoMyFolder = Nothing

        strLine = 4
        rdoMyFolder = myRDOStore.IPMRootFolder

        If Not rdoMyFolder Is Nothing Then
            strLine = 6
            isDefaultStore = myRDOStore.Default
            strLine = 8
            GetFolderNames(rdoMyFolder, myRDOStore.Name, Nothing, isDefaultStore)
            strLine = 10
            rdoMyFolder = Nothing
        End If
        myRDOStore = Nothing

        Return True

LoadFolderNames_Error:
        YSUtil_MsgBox("Error occurred at line " & strLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "frmChooseOutlookFolders4.LoadFolderNames")
        Return False

    End Function

    ''' <summary>
    ''' Builds m_folderList from the outcome flags. A delete pick gives Deleted Items alone. An MRU
    ''' or selected-folder pick leaves the list unchanged. A cancel gives an empty list. Otherwise
    ''' the list comes from the tree. Any error shows a message and returns False.
    ''' </summary>
    Private Function PrepareFolderlist() As Boolean

        On Error GoTo PrepareFolderList_Error

        Dim rdoSession As Redemption.RDOSession
        Dim rdoDefaultFolder As Redemption.RDOFolder
        Dim myCFolder As CFolder
        Dim ii As Integer
        Dim strLine As Integer
        strLine = 30

        rdoSession = CreateObject("SSOutlook.SSRDOSession")
        rdoSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT

        Dim myNode As System.Windows.Forms.TreeNode
        myNode = Nothing

        ' Tested first, so a delete pick wins over any other flag that is also set.
        If m_deleted Then
            strLine = 32
            m_folderList = Nothing
            m_folderList = New Collection

            rdoDefaultFolder = rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems)
            myCFolder = New CFolder
            myCFolder.Name = rdoDefaultFolder.Name
            myCFolder.EntryId = rdoDefaultFolder.EntryID
            myCFolder.StoreId = rdoDefaultFolder.StoreID
            m_folderList.Add(myCFolder)
            myCFolder = Nothing
            rdoDefaultFolder = Nothing
        ElseIf m_pickedMRU Then
            strLine = 34

        ElseIf m_pickedSelectedFolder Then
            strLine = 35
        ElseIf m_cancelled Then
            strLine = 36
            m_folderList = Nothing
            m_folderList = New Collection

        Else
            strLine = 38

            Dim Path As String
            If m_singleFolderOnly = True Then
                m_folderList = Nothing
                m_folderList = New Collection

                strLine = 380
                ' The selected node carries the folder's EntryID in Name and its store id in Tag,
                ' the pair GetRDOFolder resolves below; with no node selected, reading Text raises
                ' and the handler returns False.
                myNode = Me.TreeView1.SelectedNode
                myCFolder = New CFolder
                myCFolder.Name = myNode.Text
                Path = myNode.FullPath
                ' Stored MRU paths begin with \\, so the node's FullPath gets that prefix:
                ' Mailbox\Inbox becomes \\Mailbox\Inbox.
                If Microsoft.VisualBasic.Left(Path, 2) <> "\\" Then
                    Path = "\\" & Path
                End If
                myCFolder.EntryId = myNode.Name
                myCFolder.StoreId = myNode.Tag
                strLine = 382

                Dim rdoFolder As Redemption.RDOFolder
                rdoFolder = GetRDOFolder(rdoSession, myCFolder.EntryId, myCFolder.StoreId, "")

                ' The ids are replaced with the ones returned by GetRDOFolder. If the folder can't be
                ' found, the node's ids are kept.
                If Not rdoFolder Is Nothing Then
                    myCFolder.EntryId = rdoFolder.EntryID
                    strLine = 384
                    myCFolder.StoreId = rdoFolder.Store.EntryID
                End If
                strLine = 386

                m_folderList.Add(myCFolder)

                'change user-defined paths from "inbox" to "\\inbox".
                strLine = 388
                Dim keyMatch As Integer : keyMatch = 0
                Dim myAppTitle As String
                myAppTitle = CYSUtil.YSUtil_GetAppTitle()

                ' Compares the path against the MRU slots in order and stops at the first empty
                ' slot, so slots after a gap are never compared; a nonzero result from
                ' YSUtil_Compare counts as found.
                For My_Index As Integer = 1 To 15
                    Dim mrufolder As String
                    mrufolder = GetSetting(myAppTitle, m_section, "MRUFolder" & My_Index, "")
                    If mrufolder = "" Then Exit For

                    WriteToLog("Comparing " & Path & " and " & mrufolder, MsgBoxStyle.OkOnly, "ChooseOutlookFolder") 'debug code

                    keyMatch = CYSUtil.YSUtil_Compare(Path, mrufolder)

                    If Not keyMatch = 0 Then

                        WriteToLog("Found it in the list", MsgBoxStyle.OkOnly, "ChooseOutlookFolder") 'debug code
                        Exit For 'Bailout immediatly if found
                    End If
                Next
                strLine = 390
                ' If Not found, insert at top of list
                If keyMatch = 0 Then
                    WriteToLog("Did not find it in the list...adding it", MsgBoxStyle.OkOnly, "ChooseOutlookFolder") 'debug code
                    ' For a new path, every slot moves down one, walking from 14 to 1 so each
                    ' value is copied before it is overwritten. For example, slot 14 goes to 15
                    ' first, then 13 to 14, and whatever was in slot 15 is lost, leaving slot 1
                    ' free.
                    For My_Index As Integer = 14 To 1 Step -1
                        Dim Folder As String
                        Dim EntryId As String
                        Dim StoreId As String
                        Folder = GetSetting(myAppTitle, m_section, "MRUFolder" & My_Index, "")
                        EntryId = GetSetting(myAppTitle, m_section, "MRUEntryId" & My_Index, "")
                        StoreId = GetSetting(myAppTitle, m_section, "MRUStoreId" & My_Index, "")
                        SaveSetting(myAppTitle, m_section, "MRUFolder" & My_Index + 1, Folder)
                        SaveSetting(myAppTitle, m_section, "MRUEntryId" & My_Index + 1, EntryId)
                        SaveSetting(myAppTitle, m_section, "MRUStoreId" & My_Index + 1, StoreId)
                    Next
                    'Set setting for MRUFolder 1 from CFolder
                    myCFolder = m_folderList(1)
                    SaveSetting(myAppTitle, m_section, "MRUFolder1", Path)
                    SaveSetting(myAppTitle, m_section, "MRUEntryId1", myCFolder.EntryId)
                    SaveSetting(myAppTitle, m_section, "MRUStoreId1", myCFolder.StoreId)
                    myCFolder = Nothing
                End If

                strLine = 392
                m_lastFolderChosen = Path

            Else
                strLine = 40

                Dim rdoFolder As Redemption.RDOFolder
                ' Multi-folder mode: each listed folder's EntryId is refreshed from the RDO folder
                ' when it can be found, while its StoreId stays as it was.
                For ii = 1 To m_folderList.Count
                    myCFolder = m_folderList.Item(ii)
                    rdoFolder = GetRDOFolder(rdoSession, myCFolder.EntryId, myCFolder.StoreId, "")
                    If Not rdoFolder Is Nothing Then
                        myCFolder.EntryId = rdoFolder.EntryID
                    End If
                    rdoFolder = Nothing
                    myCFolder = Nothing
                Next
                strLine = 42
                ' Each folder marked for subfolders is resolved and its children are added by
                ' EnumerateAllChildrenIntoList; a folder that can't be found is skipped with no
                ' message. ShowIt creates this list in multi-folder mode.
                For ii = 1 To m_subfoldersWantedList.Count
                    myCFolder = m_subfoldersWantedList.Item(ii)
                    rdoFolder = GetRDOFolder(rdoSession, myCFolder.EntryId, myCFolder.StoreId, "")
                    If Not rdoFolder Is Nothing Then
                        EnumerateAllChildrenIntoList(rdoFolder)
                    End If
                    rdoFolder = Nothing
                    myCFolder = Nothing
                Next

            End If

        End If

        rdoSession = Nothing
        Return True

PrepareFolderList_Error:
        ' The message names m_section and the last checkpoint reached; 384, for example, means the
        ' folder was found but reading its store failed.
        YSUtil_MsgBox("Error occurred at line " & strLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".PrepareFolderList")
        Return False
    End Function
End Class
