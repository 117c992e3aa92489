' Sets up an Outlook folder-picker dialog on a Redemption RDO session that shares the Outlook
' namespace's MAPI session. On load it localizes the captions and configures the tree for
' single-folder picking or for multi-select with checkboxes. It then fills fifteen recent-folder
' boxes, restores the options and window bounds from saved settings, builds the tree store by
' store when it is empty, and expands to a starting folder or the default Inbox. m_initializing
' stays True from the start of the load until Timer1's first tick, or until the error handler
' runs. GetRDOFolder resolves a folder by path first and then by IDs, and WriteToLog sends
' progress lines to CLog under m_section.
Imports ADODB
Imports C1.Win.C1Command
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Redemption

Partial Public Class frmChooseOutlookFolders3
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Signature for handlers that receive the chosen folders keyed by string; the dictionary is
    ''' passed ByRef, so a handler may replace the instance the caller holds.
    ''' </summary>
    Public Delegate Sub FoldersChosenEventHandler(ByRef foldersSelected As Dictionary(Of String, CFolder))

	''' <summary>
	''' Tries the path first when one is given, adding a leading "\\" if it is missing, so
	''' "Mailbox\Inbox" is looked up as "\\Mailbox\Inbox". If that yields Nothing, it tries the
	''' entry ID alone, then the entry ID with the store ID, and returns Nothing when every lookup
	''' fails.
	''' </summary>
	Public Function GetRDOFolder(ByVal EntryId As String, ByVal StoreId As String, _
            Optional ByVal fullPath As String = "") As Redemption.RDOFolder
        ' A lookup that raises skips its assignment, so rdoFolder stays Nothing and the next
        ' fallback still runs.
        On Error Resume Next

        Dim rdoFolder As Redemption.RDOFolder
		rdoFolder = Nothing
		If (fullPath <> "") Then
			If (fullPath.StartsWith("\\")) Then
				rdoFolder = m_rdoSession.GetFolderFromPath(fullPath)
			Else
				rdoFolder = m_rdoSession.GetFolderFromPath("\\" & fullPath)
			End If
		End If

		If (rdoFolder Is Nothing) Then
			rdoFolder = m_rdoSession.GetFolderFromID(EntryId)
			If (rdoFolder Is Nothing) Then
				rdoFolder = m_rdoSession.GetFolderFromID(EntryId, StoreId)
			End If
			' Clears any error recorded by a failed lookup so it is not left behind in Err.
			Err.Clear()
		End If
		Return rdoFolder
	End Function
    ''' <summary>
    ''' btns is not used; each call creates a CLog and records the message under m_section and the
    ''' given function name.
    ''' </summary>
    Private Sub WriteToLog(ByRef msg As String, ByRef btns As MsgBoxStyle, ByRef functionName As String)
        Dim pLog As CLog
        pLog = New CLog
        pLog.SaveMessage(m_section, functionName, msg, False)
        pLog = Nothing
    End Sub
    ''' <summary>
    ''' Stopping first makes this a one-shot tick; it ends the initializing state that the load
    ''' began.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
		Timer1.Stop()
		m_initializing = False
    End Sub

    Private Sub frmChooseOutlookFolders3_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles MyBase.Load
        On Error GoTo ErrorHandler
        Dim rdoFolder As RDOFolder
        Dim folder As CFolder
        Dim lastChosenNode As TreeNode
        Dim flushOutlookFolderCache As Boolean
        Dim tabPage As C1.Win.C1Command.C1DockingTabPage
        Dim foldersMRU As CFolders
        Dim folderMRU As CFolder
        Dim lngRights As Integer
        Dim lngHistory As Integer
        Dim savedBound As Integer
        Dim defaultFolder As Redemption.RDOFolder2
        Dim defaultContactsFolder As Redemption.RDOFolder2

        Dim stores As Redemption.RDOStores
        Dim store As Redemption.RDOStore
        Dim line As Integer
        Dim selectedFolder As Redemption.RDOFolder2
        Dim folderPath As String
        Dim appTitle As String
        Dim msg As String

        Dim idx As Integer

        CYSUtil.YSUtil_SetTheme(Me)

        line = 2
        m_initializing = True

        lastChosenNode = Nothing

        ' Resets the outcome flags on every load so the result of an earlier showing does not
        ' carry over.
        m_pickedSelectedFolder = False
        m_cancelled = False
        m_deleted = False
        m_pickedMRU = False
        m_errorOccurred = False

		line = 4
		CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, m_engineSection)

		m_expandingSubfoldersText = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 247)

		' This localized caption is replaced by the fixed title set below.
		Me.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 218)

        tabPage = Me.vsIndexTab1.TabPages(0)
        If (tabPage IsNot Nothing) Then
            tabPage.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 219)
        End If
        tabPage = Nothing

        ' The second tab is captioned only when it exists.
        If (vsIndexTab1.TabCount >= 2) Then
            tabPage = Me.vsIndexTab1.TabPages(1)
            If (tabPage IsNot Nothing) Then
                tabPage.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 220)
            End If
            tabPage = Nothing
        End If

        Me.cmdDeleteTheEmail.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 221)
		Me.cmdNewFolder.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 222)
		Me.cmdClear.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 223)
		Me.chkShowRights.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 224)

		Me.lblCheckInstructions1.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 225)
		Me.lblCheckInstructions2.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 226)

        Me.Text = "Choose Outlook Folder(s)"

        ' Leaves only the first tab page, which is then selected.
        Me.vsIndexTab1.TabPages.RemoveAt(1)

        Me.vsIndexTab1.SelectedIndex = 0
        Me.vsIndexTab1.SelectedTabBold = True

        line = 8
        ' Single mode shows no checkboxes and hides the second instruction and Clear; multi mode
        ' turns on checkboxes and starts a fresh m_subfoldersWantedList, which discards earlier
        ' subfolder picks.
        If (m_singleFolderOnly) Then

            Me.lblMain.Text = m_mainLabel
            ' Indent is given in twips; at 96 DPI there are 15 twips per pixel, so 350 gives about
            ' 23 pixels.
            Me.TreeView1.Indent = TwipsToPixelsX(350)
            Me.TreeView1.CheckBoxes = False
            Me.TreeView1.Sorted = False
            Me.TreeView1.ShowRootLines = True
            Me.lblCheckInstructions1.Visible = True
            Me.lblCheckInstructions2.Visible = False
            Me.cmdClear.Visible = False

        Else

            Me.lblMain.Text = m_mainLabel
            Me.TreeView1.Indent = TwipsToPixelsX(350)
            Me.TreeView1.CheckBoxes = True
            Me.TreeView1.Sorted = False
            Me.TreeView1.ShowRootLines = True
            m_subfoldersWantedList = Nothing
            m_subfoldersWantedList = New Dictionary(Of String, CFolder)
            Me.lblCheckInstructions1.Visible = True
            Me.lblCheckInstructions2.Visible = True
            Me.cmdClear.Visible = True
        End If

        ' Blanks all fifteen boxes first so that slots with no recent folder show nothing.
        Me.txtMRUFolder1.Text = ""
        Me.txtMRUFolder2.Text = ""
        Me.txtMRUFolder3.Text = ""
        Me.txtMRUFolder4.Text = ""
        Me.txtMRUFolder5.Text = ""
        Me.txtMRUFolder6.Text = ""
        Me.txtMRUFolder7.Text = ""
        Me.txtMRUFolder8.Text = ""
        Me.txtMRUFolder9.Text = ""
        Me.txtMRUFolder10.Text = ""
        Me.txtMRUFolder11.Text = ""
        Me.txtMRUFolder12.Text = ""
        Me.txtMRUFolder13.Text = ""
        Me.txtMRUFolder14.Text = ""
        Me.txtMRUFolder15.Text = ""

        foldersMRU = New CFolders		'load the MRU with Folders
        ' When Load fails, the boxes stay blank and no tooltips are set.
        If (foldersMRU.Load("")) Then
            ' Box N shows Item(N - 1), the N-th newest. A missing item gives Nothing and leaves its box blank.
            folderMRU = foldersMRU.Item(0)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder1.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(1)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder2.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(2)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder3.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(3)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder4.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(4)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder5.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(5)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder6.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(6)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder7.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(7)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder8.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(8)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder9.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(9)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder10.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(10)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder11.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(11)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder12.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(12)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder13.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(13)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder14.Text = folderMRU.Name
            End If

            folderMRU = foldersMRU.Item(14)
            If (folderMRU IsNot Nothing) Then
                Me.txtMRUFolder15.Text = folderMRU.Name
            End If

            ' Each tooltip repeats its box text so that a long folder name can be read in full.
            ToolTip1.SetToolTip(Me.txtMRUFolder1, Me.txtMRUFolder1.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder2, Me.txtMRUFolder2.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder3, Me.txtMRUFolder3.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder4, Me.txtMRUFolder4.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder5, Me.txtMRUFolder5.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder6, Me.txtMRUFolder6.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder7, Me.txtMRUFolder7.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder8, Me.txtMRUFolder8.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder9, Me.txtMRUFolder9.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder10, Me.txtMRUFolder10.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder11, Me.txtMRUFolder11.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder12, Me.txtMRUFolder12.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder13, Me.txtMRUFolder13.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder14, Me.txtMRUFolder14.Text)
            ToolTip1.SetToolTip(Me.txtMRUFolder15, Me.txtMRUFolder15.Text)

        End If

        line = 9

        appTitle = CYSUtil.YSUtil_GetAppTitle

        ' The stored string converts to an Integer and then to CheckState (0 unchecked, 1 checked,
        ' 2 indeterminate); any nonzero value selects ShowRights.
        lngRights = GetSetting(appTitle, m_section, "ShowRightsWanted", 0)
        Me.chkShowRights.CheckState = lngRights
        If (lngRights <> 0) Then
            ShowRights()

        Else
            ShowLefts()
        End If

        lngHistory = GetSetting(appTitle, m_section, "LoadRefreshWanted", 0)

        ' Reloads the list when no recordset exists yet or a refresh was requested; the flag is
        ' reset to 0, so each request is honoured once.
        If (m_recordset Is Nothing) Or (lngHistory <> 0) Then
            LoadFolderList()
            SaveSetting(appTitle, m_section, "LoadRefreshWanted", 0)
        End If

        ' A stored 0 means no saved value and keeps the designer bound, so a real position of 0,
        ' such as Top = 0, is not restored.
        savedBound = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersTop", 0)

        If (savedBound <> 0) Then
            Me.Top = savedBound
        End If
        savedBound = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersLeft", 0)
        If (savedBound <> 0) Then
            Me.Left = savedBound
        End If
        savedBound = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersHeight", 0)
        If (savedBound <> 0) Then
            Me.Height = savedBound
        End If
        savedBound = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersWidth", 0)
        If (savedBound <> 0) Then
            Me.Width = savedBound
        End If

        line = 10
        ' The new session takes the namespace's MAPIOBJECT, so RDO calls use the already logged-on
        ' Outlook profile.
        m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        m_rdoSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT

        ' Drops the recent-folder settings whose folder is gone; it needs the session above.
        VerifyMRUList()

        line = 12
        ' The image list is loaded only while the flag reports it as not yet loaded.
        If (Not m_imageListLoaded) Then
            LoadImageList()
        End If

        line = 16
        'get the default inbox folder name
        If (m_defaultInboxNode Is Nothing) Then
            defaultFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)  'default Inbox folder
            m_defaultInboxName = defaultFolder.Name
            m_defaultInboxFullPath = defaultFolder.FolderPath
            m_defaultInboxEntryId = defaultFolder.EntryID
            m_defaultInboxStoreId = defaultFolder.Store.EntryID
            defaultFolder = Nothing
        End If
        m_ensureVisibleCalled = False

        line = 18
        ' The flush flag is read and at once saved back as False, so a flush request affects one
        ' load only; when it is True, clearing the tree forces the rebuild below.
        flushOutlookFolderCache = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_engineSection, "FlushOutlookFolderCache", CStr(False))
        SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_engineSection, "FlushOutlookFolderCache", CStr(False))

        If (flushOutlookFolderCache) Then
            TreeView1.Nodes.Clear()
        End If

        line = 20
        If (TreeView1.ImageList Is Nothing) Then
            TreeView1.ImageList = ImageList1
        End If

        line = 22
		'create a root folder for Outlook profile and add all subfolders to it
		TreeView1.BeginUpdate()

        line = 24
        CreateFolderListFullPaths()

        ' Existing nodes are reused, and stores are enumerated only when the tree is empty, for
        ' example on the first load or after a flush.
        If (TreeView1.Nodes.Count = 0) Then

            line = 26
            WriteToLog("Loading folder list...", vbOKOnly, "ShowIt")

			stores = m_rdoSession.Stores

			' The RDO Stores collection is 1-based, hence 1 To Count.
			For idx = 1 To stores.Count
				line = 28
				store = stores.Item(idx)
				If (store IsNot Nothing) Then
					line = 30
					LoadFolderNames(store)
				End If
				store = Nothing
			Next
			WriteToLog("...Done loading folder list", vbOKOnly, "ShowIt")
			stores = Nothing
		End If

		line = 32
		TreeView1.EndUpdate()

        line = 300
        ' Fills the Inbox identifiers only if they are still empty; unlike the earlier block, it
        ' does not set m_defaultInboxFullPath.
        If (m_defaultInboxName = "") Then
            defaultFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)  'default Inbox folder
            m_defaultInboxName = defaultFolder.Name
            m_defaultInboxEntryId = defaultFolder.EntryID
            m_defaultInboxStoreId = defaultFolder.Store.EntryID
            defaultFolder = Nothing
        End If
        If (m_defaultContactsName = "") Then
            defaultContactsFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts) 'default contacts folder
            m_defaultContactsName = defaultContactsFolder.Name
            m_defaultContactsEntryId = defaultContactsFolder.EntryID
            m_defaultContactsStoreId = defaultContactsFolder.Store.EntryID
            defaultContactsFolder = Nothing
        End If

        line = 34
        ' With a folder list present, the view expands to its first folder. A store root is
        ' replaced by the Inbox, as is a top-level folder: "\\Mailbox" becomes "Mailbox", which
        ' has no "\", so the Inbox is used, while "\\Mailbox\Inbox\Work" is kept.
        If (Not m_ensureVisibleCalled) Then
			If (m_folderList IsNot Nothing) Then
                If (m_folderList.Count > 0) Then
                    line = 36
                    ' The first entry of the list, in the order it was filled.
                    folder = m_folderList.Values.First()

                    ' No path is passed, so the lookup goes by entry ID and then by entry ID plus
                    ' store ID.
                    rdoFolder = GetRDOFolder(folder.EntryId, folder.StoreId)
                    If (rdoFolder IsNot Nothing) Then
                        WriteToLog("FolderKind: " & rdoFolder.FolderKind.ToString(), vbOKOnly, "frmChooseOutlookFolders3.ShowIt")
                        If (rdoFolder.FolderKind = Redemption.rdoFolderKind.fkRoot) Then
                            selectedFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                        Else
                            selectedFolder = rdoFolder
                            folderPath = selectedFolder.FolderPath
                            WriteToLog("FolderPath: " & folderPath, vbOKOnly, "frmChooseOutlookFolders3.ShowIt")
                            ' Replace removes every "\\" pair, leaving single backslashes only
                            ' between path levels.
                            folderPath = folderPath.Replace("\\", "")
                            If (Not folderPath.Contains("\")) Then
                                selectedFolder = Nothing
                                selectedFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox) 'default Inbox
                            End If
                        End If

                        If (selectedFolder IsNot Nothing) Then
                            line = 38
                            ExpandToFolder(selectedFolder.FolderPath)
                            WriteToLog("Expanding to node at " & selectedFolder.FolderPath, vbOKOnly, "frmChooseOutlookFolders3.ShowIt")
                            selectedFolder = Nothing
                        End If

                        rdoFolder = Nothing
                        folder = Nothing
                    End If
                End If
			End If
        End If

        line = 40
        ' Brings the last chosen folder's node into view and logs a warning when no node matches
        ' that path; the button style passed to WriteToLog has no effect.
        If (m_lastFolderChosen <> "") Then
            WriteToLog("Last folder chosen: " & m_lastFolderChosen, vbOKCancel, "ShowIt")
            lastChosenNode = FindNodeAtPath(m_lastFolderChosen)
            If (lastChosenNode IsNot Nothing) Then
                lastChosenNode.EnsureVisible()
            Else
                WriteToLog("Warning: node not found", vbOKOnly, "ShowIt")
            End If
            lastChosenNode = Nothing
        End If

        line = 42
        ' Only when there is no folder list is the default Inbox shown, bolded and selected; its
        ' node is looked up once and cached in m_defaultInboxNode.
        If (m_folderList Is Nothing) OrElse (m_folderList.Count = 0) Then
            If (m_defaultInboxNode Is Nothing) Then
                line = 44
                m_defaultInboxNode = FindNodeAtPath(m_defaultInboxFullPath)
            End If

            WriteToLog("Inbox full path: " & m_defaultInboxFullPath, vbOKOnly, "ShowIt")
            If (m_defaultInboxNode IsNot Nothing) Then

                line = 46
                m_defaultInboxNode.EnsureVisible()

                line = 48
                m_defaultInboxNode.NodeFont = New Drawing.Font(TreeView1.Font, Drawing.FontStyle.Bold)
                TreeView1.SelectedNode = m_defaultInboxNode
                WriteToLog("Ensuring Inbox Visible", vbOKOnly, "ShowIt")
            End If

            ' m_node takes the Inbox node, which is Nothing when the path was not found.
            m_node = m_defaultInboxNode

        Else
            WriteToLog("m_folderList IsNot Nothing: Count=" & m_folderList.Count, vbOKOnly, "ShowIt")

        End If

        line = 50
        m_folderIndex = 0
        ' Nodes were added with sorting off; switching Sorted on here sorts the whole tree once.
        Me.TreeView1.Sorted = True
        m_keepGoing = True
        ' Its first tick clears m_initializing once the dialog is up.
        Timer1.Start()
        ' Leaves before the handler so that the success path does not run it.
        Exit Sub

' Restores the cursor and the tree, reports the checkpoint and the error text, and saves
' UseNativeOutlookPickFolders as "1".
ErrorHandler:
        Cursor.Current = Cursors.Default
        TreeView1.EndUpdate()
        msg = "Error occurred at line " & line & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "frmChooseOutlookFolders3.ChooseOutlookFolders")

        msg = "More Information => Switching to using native Outlook folders"
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "frmChooseOutlookFolders3.ChooseOutlookFolders")

        SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_engineSection, "UseNativeOutlookPickFolders", "1")

        ' Timer1 is not started on this path, so the initializing state is ended here instead.
        m_initializing = False

    End Sub

End Class
