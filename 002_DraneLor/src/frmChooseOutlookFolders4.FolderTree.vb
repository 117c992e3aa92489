' Builds and drives the tree in which the user ticks Outlook folders, loading each level only when
' it is first needed. GetFolderNames either adds a store's root node or queries a folder's
' subfolders through a MAPI table and adds one node per row, keyed by EntryID with the StoreID in
' Tag. Any folder that reports subfolders gets a single placeholder child. TreeView1_AfterExpand
' swaps a lone placeholder for the real children by calling GetFolderNames again.
' TreeView1_AfterCheck mirrors ticks into m_folderList or m_subfoldersWantedList under
' "EntryID:StoreID" keys, and CreateFolderListFullPaths fills the path list that
' IsNodeInFolderList uses to pre-tick nodes while the tree is filled.
Partial Public Class frmChooseOutlookFolders4
    Inherits System.Windows.Forms.Form

#Region "Fields"

#End Region 'Fields

#Region "Methods"

    ''' <summary>
    ''' Works in two modes. With no parent node it adds a root node for the folder and, when
    ''' expandIt is True, fills it at once. With a parent node it adds the folder's subfolders under
    ''' that parent. Errors are shown once by ErrorHandler, and nodes added before the failure stay
    ''' in the tree.
    ''' </summary>
    Private Overloads Sub GetFolderNames(ByRef myBaseRDOParentFolder As Redemption.RDOFolder,
                                         Optional ByRef storeName As String = "", Optional ByRef parent_Renamed As TreeNode = Nothing, Optional expandIt As Boolean = False)
        On Error GoTo ErrorHandler
        Dim rootNode As TreeNode = Nothing
        Dim folderNode As TreeNode = Nothing
        Dim parentNode As TreeNode
        Dim tempNode As TreeNode
        Dim myFolder As Redemption.RDOFolder
        Dim myFolders As Redemption.RDOFolders
        Dim tableFolders As Redemption.MAPITable
        Dim allFolders As Object
        Dim folderName As String
        Dim entryID As String
        Dim storeId As String
        Dim folderType As String
        Dim hasSubfoldersText As String
        Dim lastEntryIdAdded As String = ""
        Dim hasSubfolders As Boolean
        Dim imageKey As String
        Dim previousNode As TreeNode = Nothing
        ' Checkpoint value shown by ErrorHandler; each stage below sets its own value so a failure
        ' message tells which stage was reached.
        Dim lineNumber as Integer = 2
        ' Folder properties are read through this RDOFolder2 reference; the original reference is
        ' only used below for its Session.
        Dim myBaseRDOParentFolder2 As Redemption.RDOFolder2 = CType(myBaseRDOParentFolder, Redemption.RDOFolder2)

        If parent_Renamed Is Nothing Then
            lineNumber = 4
            'Get the entryID for the parent folder - we'll need it to re-identify the folder from the treeview
            On Error Resume Next
            'Add all folders under this folder
            Dim parentEntryID As String
            parentEntryID = myBaseRDOParentFolder2.EntryID
            ' Because of Resume Next, a failed EntryID read leaves the string empty, so the method
            ' logs a warning and stops quietly instead of raising the error dialog.
            If parentEntryID = "" Then
                WriteToLog("Warning: Couldn't get the folder", vbOKOnly, "GetFolderNames(RDO)")
                Exit Sub
            End If
            On Error GoTo ErrorHandler
            lineNumber = 5
            ' A caller-supplied store name overrides the folder's own name as the root node's
            ' text.
            If storeName <> "" Then
                folderName = storeName
            Else
                folderName = myBaseRDOParentFolder2.Name
            End If
            imageKey = "PersonalFolders"
            ' The node key is the folder's EntryID and Tag is its StoreID; AfterExpand and
            ' AfterCheck read both back through Name and Tag to reopen or record the folder.
            rootNode = TreeView1.Nodes.Add(parentEntryID, folderName, imageKey)
            rootNode.Tag = myBaseRDOParentFolder2.StoreID

            ' Without expandIt the root gets only the placeholder, and its contents are fetched
            ' later by AfterExpand when the user opens it.
            If Not expandIt Then
                tempNode = rootNode.Nodes.Add("", m_expandingSubfoldersText, "TopLevelFolders")
                Exit Sub
            End If
        Else
            parentNode = parent_Renamed.FirstNode
            parentNode = Nothing
        End If

        lineNumber = 10
        ' The subfolders are read as one MAPI table query rather than one folder at a time; the
        ' session is kept for CompareEntryIDs in the loop.
        myFolders = myBaseRDOParentFolder2.Folders
        tableFolders = myFolders.MAPITable
        Dim session As Redemption.RDOSession = myBaseRDOParentFolder.Session

        lineNumber = 12
        WriteToLog("Fetching folders from MAPI", vbOKOnly, "GetFolderNames")

        allFolders = Nothing
        ' If the query fails, allFolders stays Nothing and the whole add loop below is skipped, so
        ' the parent simply ends up with no children.
        On Error Resume Next

        'Get a list of all subfolders and their FullNames
        allFolders = tableFolders.ExecSQL("SELECT FullName, EntryID, ""http://schemas.microsoft" &
                ".com/mapi/proptag/0x0FFB0102"" As StoreId, ""http://schemas.microsoft.com/mapi/proptag/0x360A" &
                "000B"" As HasSubfolders, ""http://schemas.microsoft.com/mapi/proptag/0x3613001E"" As DefaultItemType FROM Folders ORDER BY FullName")
        ' Discards any error from the query so it does not show up in later Err checks.
        Err.Clear()

        On Error GoTo ErrorHandler
        If Not allFolders Is Nothing Then
            lineNumber = 14
            WriteToLog("Adding " & allFolders.RecordCount & " folders to the treeview", vbOKOnly, "GetFolderNames")
            Dim previousFolderName As String = ""
            ' The cursor moves only through MoveNext at the end of each pass, so every Fields read
            ' in one pass comes from the same row.
            For row As Integer = 1 To allFolders.RecordCount
                lineNumber = 16
                'Add the folder to the treeview with folder's EntryID as the node key, folder's name as the node text, and folder's StoreID as the node's Tag property
                folderName = allFolders.Fields("FullName").Value & ""
                entryID = allFolders.Fields("EntryID").Value & ""
                storeId = allFolders.Fields("StoreId").Value & ""
                folderType = allFolders.Fields("DefaultItemType").Value & ""
                ' The returned key must be one of the names registered in LoadImageList, or the
                ' node shows no image.
                imageKey = GetContainerFolderImage(folderName, folderType)

                hasSubfoldersText = allFolders.Fields("HasSubfolders").Value & ""
                hasSubfolders = False
                ' Only the exact text "True" counts; an empty or any other value is treated as a
                ' folder without subfolders, so it gets no placeholder and cannot be expanded.
                If hasSubfoldersText = "True" Then
                    hasSubfolders = True
                End If

                lineNumber = 18
                ' Rows come sorted by FullName, so a repeated name sits right after its twin and
                ' only the first row gets a node. For rows "Archive", "Archive", "Inbox", two
                ' nodes are added.
                If folderName = previousFolderName Then
                    'We've already added this one
                    previousFolderName = folderName    'keep this folder name as a remembered folder name for the next one
                Else
                    myFolder = Nothing
                    ' rootNode is set only in the no-parent path, which reaches this loop only
                    ' when expandIt is True. In that case children go under the new root;
                    ' otherwise they go under the given parent.
                    If Not (rootNode Is Nothing) Then
                        'Using R.GetFolderNames start on this folder
                        WriteToLog("Now Adding " & folderName & " to " & myBaseRDOParentFolder2.FolderPath, vbOKOnly, "GetFolderNames")
                        ' look before we leap
                        If entryID = lastEntryIdAdded Then
                            WriteToLog("ENTRYIds ARE NOT UNIQUE", vbOKOnly, "GetFolderNames")
                        End If
                        lastEntryIdAdded = entryID
                        folderNode = rootNode.Nodes.Add(entryID, folderName, imageKey)
                        lineNumber = 22
                        folderNode.Tag = storeId
                    Else
                        'Using R.GetFolderNames start on this folder
                        lineNumber = 24
                        WriteToLog("Adding " & folderName & " to " & myBaseRDOParentFolder2.FolderPath, vbOKOnly, "GetFolderNames")
                        ' look before we leap
                        If entryID = lastEntryIdAdded Then
                            WriteToLog("ENTRYIDS ARE NOT UNIQUE", vbOKOnly, "GetFolderNames")
                        End If
                        lastEntryIdAdded = entryID
                        folderNode = parent_Renamed.Nodes.Add(entryID, folderName, imageKey)
                        folderNode.Tag = storeId
                    End If
                    'Check the node if it is supposed to be checked
                    folderNode.Checked = IsNodeInFolderList(folderNode.FullPath)
                    If folderNode.Checked Then
                        ' Records that the tree has already been scrolled to a ticked folder.
                        m_ensureVisibleCalled = True
                        folderNode.EnsureVisible()
                    End If
                    lineNumber = 18
                    'Add a dummy node if this node has subfolders (in which case gets included in the "+" sign)
                    If hasSubfolders Then
                        ' The placeholder's text is the marker that AfterExpand and FindRecursive
                        ' look for to tell that a node's children have not been loaded yet.
                        tempNode = folderNode.Nodes.Add("", m_expandingSubfoldersText, "TopLevelFolders")
                    End If

                    'See if this is the user's default inbox - if so, then make it the root node
                    If m_defaultInboxNode Is Nothing Then
                        ' Only the first match is kept. Entry IDs are compared by the session, so
                        ' two forms of the same folder's ID can still match, while store IDs must
                        ' match as exact strings.
                        If session.CompareEntryIDs(entryID, m_defaultInboxEntryId) And storeId = m_defaultInboxStoreId Then
                            m_defaultInboxNode = folderNode
                        End If
                    End If

                End If

                'Keep track of last folder name, in case we need to resume in the case of an error within the loop
                previousFolderName = folderName

                lineNumber = 20
                allFolders.MoveNext()

                ' References are dropped each pass so no row's node or placeholder is carried into
                ' the next.
                folderNode = Nothing
                tempNode = Nothing
            Next row
            WriteToLog("Finished adding " & allFolders.RecordCount & " folders to the treeview", vbOKOnly, "GetFolderNames")
            If (Not previousNode Is Nothing) Then
                TreeView1.Nodes.RemoveAt(previousNode.Index)
            End If
        End If
        ' Releases the COM-backed references held by this call before returning.
        previousNode = Nothing
        myBaseRDOParentFolder2 = Nothing
        allFolders = Nothing
        rootNode = Nothing
        tableFolders = Nothing
        myFolders = Nothing
        Exit Sub

ErrorHandler:
        ' After the dialog the method ends, so any nodes already added remain in the tree.
        YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, vbOKOnly, "ChooseOutlookFolders" & ".GetFolderNames(RDO)")
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Linear scan of the 1-based path collection. A node with FullPath "Mailbox\Inbox" is compared
    ''' as "\\Mailbox\Inbox". It returns False when nothing matches or when an error occurs.
    ''' </summary>
    Private Function IsNodeInFolderList(ByVal nodeFullPath As String) As Boolean
        On Error GoTo ErrorHandler
        Dim X As Integer
        Dim fullPath As String = "\\" & nodeFullPath
        For X = 1 To m_folderListFullPaths.Count
            If m_folderListFullPaths(X) = fullPath Then Return True
        Next
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".IsNodeInList")
    End Function

    Private Function CreateFolderListFullPaths(ByVal myRDOSession As Redemption.RDOSession) As Boolean
        On Error GoTo ErrorHandler
        ' The list is rebuilt from scratch each time. A folder that can't be opened (gone from
        ' its store) is skipped.
        m_folderListFullPaths = New Collection
        ' With no folder list given (ShowIt then shows the Inbox in bold), no folder is ticked.
        If m_folderList Is Nothing Then Return True
        ' Each saved folder is reopened by its EntryId and StoreId to read its current FolderPath,
        ' so the ticks follow a folder even if it was renamed or moved. False is returned only on
        ' an error, leaving the paths gathered so far.
        Dim X As Integer
        Dim rdoFolder2 As Redemption.RDOFolder2
        Dim rdoFolder As Redemption.RDOFolder
        Dim folder As CFolder
        'Create a list of FullPaths from the m_folderList collection (generated when user clicked Properties button)
        For X = 1 To m_folderList.Count
            folder = m_folderList(X)
            rdoFolder = GetRDOFolder(myRDOSession, folder.EntryId, folder.StoreId, "")
            rdoFolder2 = CType(rdoFolder, Redemption.RDOFolder2)
            If Not rdoFolder2 Is Nothing Then m_folderListFullPaths.Add(rdoFolder2.FolderPath)
        Next
        Return True

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".CreateFolderListFullPaths")
        Return False
    End Function

#End Region 'Methods

    ''' <summary>
    ''' Runs on every expansion but only does work when the node's sole child is the placeholder.
    ''' Nodes whose children are already loaded pass straight through.
    ''' </summary>
    Private Sub TreeView1_AfterExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterExpand
        Dim theNode As TreeNode = eventArgs.Node

        On Error GoTo ErrorHandler
        Dim needsExpanding As Boolean = False

        WriteToLog("Checking " & theNode.FullPath & " with " & theNode.GetNodeCount(False) & " child subfolder(s)", vbOKOnly, "ChooseOutlookFolders" & ".Expand")
        If theNode.GetNodeCount(False) = 1 Then
            If theNode.FirstNode.Text = m_expandingSubfoldersText Then
                needsExpanding = True
            End If
        End If

        If needsExpanding Then
            'If not done already, expand/populate sub-folders under this selected folder
            Cursor.Current = Cursors.WaitCursor
            ' Repainting is suspended while nodes are swapped, and both the normal path and
            ' ErrorHandler call EndUpdate so the tree is not left frozen.
            TreeView1.BeginUpdate()

            'Remove the subfolder dummy node
            theNode.FirstNode.Remove()

            'Get the RDO folder, and expand the user-selected node in the treeview with all
            'its subfolders, indicating that we want to populate all subfolders under the
            'user - selected parent folder.
            WriteToLog("Full folder text: \\" & theNode.FullPath, vbOKOnly, "ChooseOutlookFolders" & ".Expand")
            ' A new session is attached to the existing namespace's MAPI object, so it works in
            ' the already logged-on profile.
            Dim myRDOSession As Redemption.RDOSession = CreateObject("SSOutlook.SSRDOSession")
            myRDOSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT

            ' Name holds the EntryID and Tag holds the StoreID, as set by GetFolderNames, with
            ' FullPath passed as well.
            Dim baseRDOFolder As Redemption.RDOFolder = GetRDOFolder(myRDOSession, theNode.Name, theNode.Tag, theNode.FullPath)
            If baseRDOFolder Is Nothing Then
                WriteToLog("Error occurred: Could not find folder", vbOKOnly, "ChooseOutlookFolders" & ".Expand")
            Else
                WriteToLog("Expanding " & baseRDOFolder.Name, vbOKOnly, "ChooseOutlookFolders" & ".Expand")
            End If

            Dim emptyString As String = ""
            ' Passing theNode as the parent makes GetFolderNames add the children under it.
            ' expandIt keeps its default, which only matters for the root path.
            GetFolderNames(baseRDOFolder, emptyString, theNode)
            baseRDOFolder = Nothing
            myRDOSession = Nothing

            'Expand all subfolders if the user held down the "Control" key while they
            'expanded the subfolder
            WriteToLog("Modifiers: " & Control.ModifierKeys.ToString() & "; (Control = " & Keys.Control & ")", vbOKOnly, "ChooseOutlookFolders" & ".Expand")
            ' The test is exact, so Ctrl combined with Shift or Alt does not count. ExpandAll
            ' opens each descendant, and any of them still holding only a placeholder is filled
            ' the same way when it expands.
            If Control.ModifierKeys = Keys.Control Then
                theNode.ExpandAll()
            End If
            m_node = Nothing
            ' Keeps the node most recently filled for use elsewhere in the form.
            m_node = theNode

            TreeView1.EndUpdate()
            Cursor.Current = Cursors.Default
        End If

        Exit Sub

ErrorHandler:
        TreeView1.EndUpdate()
        Cursor.Current = Cursors.Default
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "ChooseOutlookFolders" & ".Expand")
        Err.Clear()
    End Sub

    Private Sub TreeView1_AfterCheck(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterCheck
        Dim theNode As TreeNode = eventArgs.Node

        On Error GoTo ErrorHandler
        ' Static nesting counter. Setting a child's Checked below raises this handler again, and
        ' only the outermost call (counter 1) edits the folder lists.
        Static m_onCheckNodeLock As Integer
        Dim X As Integer
        Dim node As TreeNode
        ' Ticks made while the form loads, such as those from IsNodeInFolderList, must not edit
        ' the lists. The exit happens before the counter is raised, so the counter stays balanced.
        If m_initializing Then Exit Sub

        m_onCheckNodeLock += 1
        If theNode.Checked Then
            'Add this node to the list of chosen folders user wants to share
            If m_onCheckNodeLock = 1 Then
                WriteToLog("Modifiers: " & Control.ModifierKeys.ToString() & "; (Control = " & Keys.Control & ")", vbOKOnly, "ChooseOutlookFolders" & ".AfterCheck")
                If Control.ModifierKeys = Keys.Control Then
                    ' With Ctrl held, the folder is recorded as wanting its subfolders; otherwise
                    ' only the folder itself is recorded. Name carries the EntryID and Tag the
                    ' StoreID.
                    AddToSubfoldersWantedList(theNode.Text, theNode.Name, theNode.Tag)
                Else
                    AddToFolderList(theNode.Text, theNode.Name, theNode.Tag)
                End If
            End If

            ' Cascades the tick to the loaded children. Each nested call, with Ctrl still held,
            ' cascades further, so the whole loaded subtree is ticked while only the top folder
            ' enters a list.
            If Control.ModifierKeys = Keys.Control Then
                For X = 0 To theNode.Nodes.Count - 1
                    node = theNode.Nodes.Item(X)
                    node.Checked = True
                    node = Nothing
                Next
            End If
        Else
            If m_onCheckNodeLock = 1 Then
                If Control.ModifierKeys = Keys.Control Then
                    RemoveFromSubfoldersWantedList(theNode.Text, theNode.Name, theNode.Tag)
                Else
                    RemoveFromFolderList(theNode.Text, theNode.Name, theNode.Tag)
                End If
            End If

            If Control.ModifierKeys = Keys.Control Then
                For X = 0 To theNode.Nodes.Count - 1
                    node = theNode.Nodes.Item(X)
                    node.Checked = False
                    node = Nothing
                Next
            End If
        End If
        m_onCheckNodeLock -= 1
        Exit Sub

ErrorHandler:
        ' Lowers the counter on failure too, so later clicks still reach the outermost-call
        ' branch.
        m_onCheckNodeLock -= 1
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "ChooseOutlookFolders" & ".NodeCheck")
    End Sub

    Private Function GetLongTermEntryId(ByVal folderEntryId As String, ByVal folderStoreId As String) As String
        Dim myBaseRDOSession As Redemption.RDOSession
        Dim myBaseRDOFolder As Redemption.RDOFolder
        Dim baseEntryId As String

        ' IDs beginning with "0" are returned unchanged. Any other ID is reopened through
        ' GetRDOFolder, and the EntryID reported by the opened folder is returned instead. If the
        ' folder cannot be opened, the input comes back unchanged.
        GetLongTermEntryId = folderEntryId   'since we already know we have one

        If Not folderEntryId.StartsWith("0") Then
            'Get the short-term entryId for this folder
            myBaseRDOSession = CreateObject("SSOutlook.SSRDOSession")
            myBaseRDOSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT
            myBaseRDOFolder = GetRDOFolder(myBaseRDOSession, folderEntryId, folderStoreId, "")
            If Not myBaseRDOFolder Is Nothing Then
                baseEntryId = myBaseRDOFolder.EntryID
            Else
                baseEntryId = folderEntryId
            End If
            GetLongTermEntryId = baseEntryId
            myBaseRDOFolder = Nothing
            myBaseRDOSession = Nothing
        End If
    End Function

    ''' <summary>
    ''' Adds the folder under the key outlookEntryId &amp; ":" &amp; folderStoreId. A folder already
    ''' stored under either the raw ID or the converted ID is left alone, so the same folder is
    ''' never stored twice in different ID forms.
    ''' </summary>
    Private Overloads Sub AddToFolderList(ByVal folderName As String, ByVal folderEntryId As String, ByVal folderStoreId As String)
        On Error GoTo ErrorHandler
        Dim p_folder As CFolder
        Dim outlookEntryId As String
        If folderEntryId.StartsWith("0") Then
            outlookEntryId = folderEntryId
        Else
            outlookEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)
        End If

        If m_folderList.Contains(folderEntryId & ":" & folderStoreId) Or m_folderList.Contains(outlookEntryId & ":" & folderStoreId) Then
            Exit Sub
        Else
            p_folder = New CFolder
            p_folder.Name = folderName
            p_folder.EntryId = outlookEntryId
            p_folder.StoreId = folderStoreId
            ' The stored CFolder and its key always use the converted ID, whichever form the node
            ' supplied.
            m_folderList.Add(p_folder, outlookEntryId & ":" & folderStoreId)
        End If
        Exit Sub

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "SharedFolders.AddToFoldersList")
    End Sub

    ''' <summary>
    ''' Tries the raw key first and converts the ID only if that key is missing, so the folder is
    ''' reopened only when needed. With no handler here, an error is shown by the calling
    ''' AfterCheck.
    ''' </summary>
    Private Overloads Sub RemoveFromFolderList(ByVal folderName As String, ByVal folderEntryId As String, ByVal folderStoreId As String)
        If m_folderList.Contains(folderEntryId & ":" & folderStoreId) Then
            m_folderList.Remove(folderEntryId & ":" & folderStoreId)
        Else
            Dim outlookEntryId As String = GetLongTermEntryId(folderEntryId, folderStoreId)
            If m_folderList.Contains(outlookEntryId & ":" & folderStoreId) Then
                m_folderList.Remove(outlookEntryId & ":" & folderStoreId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same rules as AddToFolderList, applied to the list of folders whose subfolders are wanted.
    ''' </summary>
    Private Overloads Sub AddToSubfoldersWantedList(ByVal folderName As String, ByVal folderEntryId As String, ByVal folderStoreId As String)
        On Error GoTo ErrorHandler
        Dim p_folder As CFolder
        Dim outlookEntryId As String
        If folderEntryId.StartsWith("0") Then
            outlookEntryId = folderEntryId
        Else
            outlookEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)
        End If

        If m_subfoldersWantedList.Contains(folderEntryId & ":" & folderStoreId) Or m_subfoldersWantedList.Contains(outlookEntryId & ":" & folderStoreId) Then
            Exit Sub
        Else
            p_folder = New CFolder
            p_folder.Name = folderName
            p_folder.EntryId = outlookEntryId
            p_folder.StoreId = folderStoreId
            m_subfoldersWantedList.Add(p_folder, outlookEntryId & ":" & folderStoreId)
        End If
        Exit Sub

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "SharedFolders.AddToSubfoldersWantedList")
    End Sub

    ''' <summary>
    ''' Same two-step key lookup as RemoveFromFolderList, applied to the subfolders list.
    ''' </summary>
    Private Overloads Sub RemoveFromSubfoldersWantedList(ByVal folderName As String, ByVal folderEntryId As String, ByVal folderStoreId As String)
        If m_subfoldersWantedList.Contains(folderEntryId & ":" & folderStoreId) Then
            m_subfoldersWantedList.Remove(folderEntryId & ":" & folderStoreId)
        Else
            Dim outlookEntryId As String = GetLongTermEntryId(folderEntryId, folderStoreId)
            If m_subfoldersWantedList.Contains(outlookEntryId & ":" & folderStoreId) Then
                m_subfoldersWantedList.Remove(outlookEntryId & ":" & folderStoreId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk that returns False at the first unticked descendant, and True for a node
    ''' with no children. A placeholder child is tested like any other node.
    ''' </summary>
    Private Function AllChildrenChecked(ByRef rootNode As TreeNode) As Boolean
        On Error GoTo ErrorHandler
        Dim aNode As TreeNode
        Dim allChecked As Boolean

        aNode = rootNode.FirstNode
        allChecked = True
        While Not aNode Is Nothing
            If aNode.Checked = False Then
                AllChildrenChecked = False
                aNode = Nothing
                Exit Function
            End If

            ' Recursing before moving to the sibling means a fully ticked child is searched
            ' through completely before the next sibling is tried.
            allChecked = AllChildrenChecked(aNode)
            If allChecked Then
                aNode = aNode.NextNode
            Else
                aNode = Nothing
            End If

        End While
        AllChildrenChecked = allChecked
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "ChooseOutlookFolders" & ".AllChildrenChecked")
    End Function

    ''' <summary>
    ''' Adds the folder and every subfolder beneath it to m_folderList. Each subfolder is added here
    ''' and again as the root of its recursive call, and the Contains check in AddToFolderList keeps
    ''' it to one entry.
    ''' </summary>
    Private Sub EnumerateAllChildrenIntoList(ByRef rootFolder As Redemption.RDOFolder)
        On Error GoTo ErrorHandler

        AddToFolderList(rootFolder.Name, rootFolder.EntryID, rootFolder.StoreID)
        Dim X As Integer
        Dim nFolderCount As Integer
        Dim subfolder As Redemption.RDOFolder
        Dim childFolder As CFolder

        nFolderCount = rootFolder.Folders.Count
        For X = 1 To nFolderCount
            subfolder = rootFolder.Folders.Item(X)
            AddToFolderList(subfolder.Name, subfolder.EntryID, subfolder.StoreID)
            If Not subfolder.Folders Is Nothing Then
                If subfolder.Folders.Count > 0 Then
                    EnumerateAllChildrenIntoList(subfolder)
                End If
            End If

            childFolder = Nothing
            subfolder = Nothing
        Next

' Falling into the handler ends the walk silently, with no message, and keeps the entries already
' added.
ErrorHandler:
    End Sub

    ''' <summary>
    ''' Matches nodes by FullPath text, depth-first. Example: searching for "Mailbox\Inbox\Sub" at a
    ''' node "Mailbox\Inbox" that holds only the placeholder expands it first, since the path
    ''' contains the node's path. AfterExpand then loads the real children so the loop can descend.
    ''' </summary>
    Private Function FindRecursive(ByVal givenPath As String, ByVal theNode As TreeNode) As TreeNode
        'NOTE:  This relies on the fact that we have already expanded all the folders that we want to search
        'through, to find the folder(s) with the custom name.
        Dim treeNodeFound As TreeNode = Nothing
        If theNode.FullPath = givenPath Then
            treeNodeFound = theNode
        Else
            'Expand this node if it only has one child, being the subfolder dummy
            If theNode.GetNodeCount(False) = 1 Then
                If theNode.FirstNode.Text = m_expandingSubfoldersText Then
                    'Root node hasn't been expanded yet
                    If givenPath.Contains(theNode.FullPath) Then
                        theNode.Expand()
                    End If
                End If
            End If

            For Each childNode As TreeNode In theNode.Nodes
                If childNode.FullPath = givenPath Then
                    treeNodeFound = childNode
                    Exit For
                Else
                    treeNodeFound = FindRecursive(givenPath, childNode)
                    If Not treeNodeFound Is Nothing Then Exit For
                End If
            Next
        End If
        FindRecursive = treeNodeFound
    End Function

    Private Function FindNodeAtPath(ByVal givenPath As String) As System.Windows.Forms.TreeNode
        On Error GoTo ErrorHandler
        'NOTE:  This relies on the fact that we have already expanded all the folders that we want to search
        'through, to find the folder(s) with the custom name.
        Dim nodePath As String

        ' Node FullPath values have no leading "\\", so it is stripped from a folder path before
        ' comparing. Each root is searched in turn, and the result is Nothing when no root holds
        ' the path.
        If givenPath.StartsWith("\\") Then
            nodePath = givenPath.Substring(2)
        Else
            nodePath = givenPath
        End If
        For Each theNode As TreeNode In TreeView1.Nodes
            FindNodeAtPath = FindRecursive(nodePath, theNode)
            If Not FindNodeAtPath Is Nothing Then
                Exit Function
            End If
        Next
        Exit Function                              'Folder was not found

ErrorHandler:
        YSUtil_MsgBox("Error occurred searching for '" & givenPath & "' .  Reason: " & Err.Description, MsgBoxResult.Ok, "FindNodeAtPath")
    End Function

    ''' <summary>
    ''' Walks the path one level at a time. For "\\A\B\C" it looks up "A" from the whole tree, then
    ''' "A\B" and "A\B\C" under the previous match, and expands and scrolls to each match.
    ''' </summary>
    Private Function ExpandToFolder(ByVal givenPath As String) As Boolean
        'NOTE:  This relies on the fact that we have already expanded all the folders that we want to search
        'through, to find the folder(s) with the custom name.
        Dim partialPath As String
        Dim theFolders() As String
        Dim X As Integer
        Dim matchingNode As TreeNode = Nothing
        Dim currentMatchingNode As TreeNode

        partialPath = ""
        ' Substring(2) drops the leading "\\", so givenPath must have at least two characters.
        theFolders = Split(givenPath.Substring(2), "\")
        For X = theFolders.GetLowerBound(0) To theFolders.GetUpperBound(0)
            If partialPath = "" Then
                partialPath = theFolders(X)
            Else
                partialPath = partialPath & "\" & theFolders(X)
            End If
            If matchingNode Is Nothing Then
                matchingNode = FindNodeAtPath(partialPath)
            Else
                currentMatchingNode = matchingNode
                ' If a level is not found, matchingNode stays Nothing and the next, longer prefix
                ' is searched from the whole tree again.
                matchingNode = Nothing
                'Still nodes to find
                matchingNode = FindRecursive(partialPath, currentMatchingNode)
                If Not matchingNode Is Nothing Then
                    matchingNode.ExpandAll()
                    matchingNode.EnsureVisible()
                End If
            End If
        Next
    End Function


    Private Sub LoadImageList()
        ' Width and height are set in two steps, giving 18x18 images; the size is set before any
        ' image is added.
        ImageList1.ImageSize = New Drawing.Size(18, ImageList1.ImageSize.Height)
        ImageList1.ImageSize = New Drawing.Size(ImageList1.ImageSize.Width, 18)
        Dim sVersion As String = "OL2003"
        ' Each file is read from images\Toolbars beside the executable, named with the "OL2003-"
        ' prefix, for example "OL2003-Inbox.bmp". A missing file makes FromFile throw, and this
        ' method has no handler of its own.
        Dim myPath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "Toolbars", sVersion)
        ' The keys must match those used by GetFolderNames and GetContainerFolderImage.
        ' "MailItems" and "Inbox" share the same bitmap.
        ImageList1.Images.Add("MailItems", System.Drawing.Image.FromFile(myPath & "-Inbox.bmp"))
        ImageList1.Images.Add("PostItems", System.Drawing.Image.FromFile(myPath & "-Subfolders.bmp"))
        ImageList1.Images.Add("CalendarItems", System.Drawing.Image.FromFile(myPath & "-Calendar.bmp"))
        ImageList1.Images.Add("ContactItems", System.Drawing.Image.FromFile(myPath & "-Contacts.bmp"))
        ImageList1.Images.Add("DeletedItems", System.Drawing.Image.FromFile(myPath & "-DeletedItems.bmp"))
        ImageList1.Images.Add("Inbox", System.Drawing.Image.FromFile(myPath & "-Inbox.bmp"))
        ImageList1.Images.Add("Drafts", System.Drawing.Image.FromFile(myPath & "-Drafts.bmp"))
        ImageList1.Images.Add("JournalItems", System.Drawing.Image.FromFile(myPath & "-Journal.bmp"))
        ImageList1.Images.Add("JunkEmail", System.Drawing.Image.FromFile(myPath & "-JunkEmail.bmp"))
        ImageList1.Images.Add("NoteItems", System.Drawing.Image.FromFile(myPath & "-Notes.bmp"))
        ImageList1.Images.Add("Outbox", System.Drawing.Image.FromFile(myPath & "-Outbox.bmp"))
        ImageList1.Images.Add("PersonalFolders", System.Drawing.Image.FromFile(myPath & "-PersonalFolders.bmp"))
        ImageList1.Images.Add("SentItems", System.Drawing.Image.FromFile(myPath & "-SentItems.bmp"))
        ImageList1.Images.Add("Subfolders", System.Drawing.Image.FromFile(myPath & "-SubFolders.bmp"))
        ImageList1.Images.Add("TaskItems", System.Drawing.Image.FromFile(myPath & "-Tasks.bmp"))
        ImageList1.Images.Add("TopLevelFolders", System.Drawing.Image.FromFile(myPath & "-TopLevelFolders.bmp"))
        m_imageListLoaded = True
    End Sub

End Class
