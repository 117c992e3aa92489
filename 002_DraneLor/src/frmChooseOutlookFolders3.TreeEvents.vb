' Shows the mail store's folders, read through Redemption's RDO objects, in a checkable tree, and
' records which folders the user picks. Child nodes are filled lazily: a node whose only child
' carries m_expandingSubfoldersText is filled on its first expand. Before a check or a selection,
' the folder is tested, and the test may refuse it or ask the user first. Checks and unchecks
' update two dictionaries keyed "entryId:storeId", one for chosen folders and one for folders
' whose subfolders are wanted. Path-search helpers expand placeholder nodes as they go, and the
' image helpers return keys of images that LoadImageList adds. While m_initializing is set, the
' vetoes and list updates are skipped.
Imports Redemption
Imports RDO = Redemption

Partial Public Class frmChooseOutlookFolders3
    Inherits System.Windows.Forms.Form

#Region "Class variables"

#End Region

    ''' <summary>
    ''' Fills a node's children the first time it is expanded. Once the placeholder is replaced by
    ''' real children, later expands of the same node only log. The node's Name and Tag go to the
    ''' folder lookup and are used here as entry ID and store ID, matching how the list methods
    ''' below use them. GetFolderNames adds the child nodes. The node is then kept in m_node.
    ''' </summary>
    Private Sub TreeView1_AfterExpand(eventSender As Object, eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterExpand
        Dim iLine As Integer
        Dim myNode As TreeNode
        Dim rdoFolder As RDO.RDOFolder
        Dim expandWanted As Boolean

        myNode = eventArgs.Node

        'Create the child nodes
        On Error GoTo ErrHandler

        ' iLine marks how far the handler got and is reported in the error message.
        iLine = 2
        expandWanted = False
        ' GetNodeCount(False) counts only direct children. One child whose text is the placeholder
        ' gives expandWanted = True. Two children, or a single real child, give False.
        If myNode.GetNodeCount(False) = 1 Then
            'Test for the dummy node
            If myNode.FirstNode.Text = m_expandingSubfoldersText Then
                expandWanted = True
            End If
        End If
        WriteToLog("Inspecting " & myNode.FullPath & " with " & myNode.GetNodeCount(False) & " child subfolder(s); ExpandWanted: " & expandWanted, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.Expand")
        If expandWanted Then
            iLine = 4
            Cursor.Current = Cursors.WaitCursor

            TreeView1.BeginUpdate()
            ' The placeholder is removed before filling, so it never sits among the real
            ' subfolders and the node is not treated as unloaded again.
            myNode.FirstNode.Remove()
            WriteToLog("Full folder text: \\" & myNode.FullPath, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.Expand")
            iLine = 6
            rdoFolder = GetRDOFolder(myNode.Name, myNode.Tag, myNode.FullPath)
            If rdoFolder Is Nothing Then
                WriteToLog("Error occurred: Could not find folder", MsgBoxStyle.OkOnly, "ChooseOutlookFolders.Expand")
            Else
                WriteToLog("Expanding " & rdoFolder.Name, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.Expand")
            End If

            Call GetFolderNames(rdoFolder, "", myNode, False)

            rdoFolder = Nothing

            WriteToLog("Modifiers: " & Control.ModifierKeys.ToString & "; (Control = " & Keys.Control & ")", MsgBoxStyle.OkOnly, "ChooseOutlookFolders.Expand")
            ' Equality means Control alone. With Control+Shift held, ModifierKeys differs from
            ' Keys.Control, so the subtree is not expanded.
            If Control.ModifierKeys = Keys.Control Then
                myNode.ExpandAll()
            End If

            m_node = Nothing
            m_node = myNode
            ' EndUpdate is reached only on the branch that called BeginUpdate. This keeps the pair
            ' matched on the normal path.
            TreeView1.EndUpdate()
            Cursor.Current = Cursors.Default
        End If
        Exit Sub

' Restores the cursor and redrawing, reports how far the handler got through iLine, and clears the
' error. A node that failed mid-fill may already have lost its placeholder.
ErrHandler:
        Cursor.Current = Cursors.Default
        TreeView1.EndUpdate()
        Call YSUtil_MsgBox("Error occurred at line " & iLine & ".  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.Expand")
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Unchecking is never vetoed. Checking is tested by IsInvalidFolder, which may show a message
    ''' or a Yes/No prompt, and cancelling leaves the box unchecked. If the folder cannot be found,
    ''' the check is allowed. Child checks set in code by AfterCheck also pass through here, so each
    ''' child can be prompted or refused on its own.
    ''' </summary>
    Private Sub TreeView1_BeforeCheck(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeCheck
        Dim myNode As TreeNode

        myNode = e.Node

        If Not m_initializing Then
            If myNode.Checked Then
            Else
                'If it's invalid, you can't select it
                Dim myFolder As Redemption.RDOFolder = GetRDOFolder(myNode.Name, myNode.Tag, myNode.FullPath)
                If myFolder IsNot Nothing Then
                    e.Cancel = IsInvalidFolder(myFolder)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selection is vetted only in single-folder mode and never while initializing. The folder is
    ''' cast to RDOFolder2 only to log its FolderPath.
    ''' </summary>
    Private Sub TreeView1_BeforeSelect(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeSelect
        Dim myNode As TreeNode

        myNode = e.Node

        If Not m_initializing Then
            If m_singleFolderOnly Then
                If Not (myNode Is Nothing) Then
                    Dim myFolder As Redemption.RDOFolder = GetRDOFolder(myNode.Name, myNode.Tag, myNode.FullPath)
                    If myFolder IsNot Nothing Then
                        Dim extendedFolder As Redemption.RDOFolder2 = myFolder

                        WriteToLog("Considering node: " & extendedFolder.FolderPath, MsgBoxStyle.OkCancel, "frmChooseOutlookFolders3.BeforeSelect")
                        e.Cancel = IsInvalidFolder(myFolder)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True to refuse a folder. Root folders, search folders, top-level store folders and
    ''' the default Outbox are refused with a message. The default Drafts, Conflicts, Sync Issues
    ''' and Journal folders prompt with Yes/No, and No refuses. Because each test can show a dialog,
    ''' every call has visible side effects. The default folders' IDs are cached in form fields on
    ''' first use.
    ''' </summary>
    Private Function IsInvalidFolder(ByVal myRDOFolder As Redemption.RDOFolder) As Boolean
        Dim message As String
        Dim extendedFolder As Redemption.RDOFolder2
        Dim rc As Microsoft.VisualBasic.MsgBoxResult
        Dim folderFullPath As String

        On Error GoTo ErrHandler

        IsInvalidFolder = False

        If myRDOFolder.FolderKind = Redemption.rdoFolderKind.fkRoot Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
            IsInvalidFolder = True
            Exit Function
        End If

        If myRDOFolder.FolderKind = Redemption.rdoFolderKind.fkSearch Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
            IsInvalidFolder = True
            Exit Function
        End If

        extendedFolder = myRDOFolder
        folderFullPath = extendedFolder.FolderPath
        ' Example: "\\Mailbox\Inbox" becomes "Mailbox\Inbox", which still contains "\", so the
        ' tests continue. "\\Mailbox" becomes "Mailbox", which has no "\", so it is refused as the
        ' top of a store. Replace removes every "\\" in the path, not only the leading one.
        folderFullPath = folderFullPath.Replace("\\", "")
        WriteToLog("Checking folder validity for " & folderFullPath, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.OnSelectFolder")
        If folderFullPath.Contains("\") = False Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
            IsInvalidFolder = True
            Exit Function
        End If

        ' The default folder is fetched only while the cached name is still empty, and its entry
        ' ID is then reused on later calls. The same pattern repeats for each default folder
        ' below.
        If m_defaultOutboxFolderName = "" Then
            Dim defaultOutboxFolder As Redemption.RDOFolder2
            defaultOutboxFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderOutbox)
            m_defaultOutboxFolderName = defaultOutboxFolder.Name
            m_defaultOutboxEntryId = defaultOutboxFolder.EntryID
            m_defaultOutboxStoreId = defaultOutboxFolder.EntryID
        End If
        ' CompareEntryIDs lets the session decide whether two IDs name the same folder, rather
        ' than comparing the strings directly.
        If m_rdoSession.CompareEntryIDs(extendedFolder.EntryID, m_defaultOutboxEntryId) Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
            IsInvalidFolder = True
        End If

        ' Each later test runs only while the folder is still accepted, so a single call shows at
        ' most one refusal or prompt.
        If IsInvalidFolder = False Then
            If m_defaultDraftsFolderName = "" Then
                Dim defaultDraftsFolder As Redemption.RDOFolder2
                defaultDraftsFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDrafts)
                m_defaultDraftsFolderName = defaultDraftsFolder.Name
                m_defaultDraftsEntryId = defaultDraftsFolder.EntryID
                m_defaultDraftsStoreId = defaultDraftsFolder.EntryID
            End If
            If m_rdoSession.CompareEntryIDs(extendedFolder.EntryID, m_defaultDraftsEntryId) Then
                message = "Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?"
                rc = MsgBox(message, MsgBoxStyle.YesNo, "Non Standard Folders")
                If rc = vbNo Then
                    IsInvalidFolder = True
                End If
            End If
        End If

        If IsInvalidFolder = False Then
            If m_defaultConflictsFolderName = "" Then
                Dim defaultConflictsFolder As Redemption.RDOFolder2
                defaultConflictsFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderConflicts)
                m_defaultConflictsFolderName = defaultConflictsFolder.Name
                m_defaultConflictsEntryId = defaultConflictsFolder.EntryID
                m_defaultConflictsStoreId = defaultConflictsFolder.EntryID
            End If
            If m_rdoSession.CompareEntryIDs(extendedFolder.EntryID, m_defaultConflictsEntryId) Then
                message = "Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?"
                rc = MsgBox(message, MsgBoxStyle.YesNo, "Non Standard Folders")
                If rc = vbNo Then
                    IsInvalidFolder = True
                End If
            End If
        End If

        If IsInvalidFolder = False Then
            If m_defaultSyncIssuesFolderName = "" Then
                Dim defaultSyncIssuesFolder As Redemption.RDOFolder2
                defaultSyncIssuesFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSyncIssues)
                m_defaultSyncIssuesFolderName = defaultSyncIssuesFolder.Name
                m_defaultSyncIssuesEntryId = defaultSyncIssuesFolder.EntryID
                m_defaultSyncIssuesStoreId = defaultSyncIssuesFolder.EntryID
            End If
            If m_rdoSession.CompareEntryIDs(extendedFolder.EntryID, m_defaultSyncIssuesEntryId) Then
                message = "Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?"
                rc = MsgBox(message, MsgBoxStyle.YesNo, "Non Standard Folders")
                If rc = vbNo Then
                    IsInvalidFolder = True
                End If
            End If
        End If

        If IsInvalidFolder = False Then
            If m_defaultJournalFolderName = "" Then
                Dim defaultJournalFolder As Redemption.RDOFolder2
                defaultJournalFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderJournal)
                m_defaultJournalFolderName = defaultJournalFolder.Name
                m_defaultJournalEntryId = defaultJournalFolder.EntryID
                m_defaultJournalStoreId = defaultJournalFolder.EntryID
            End If
            If m_rdoSession.CompareEntryIDs(extendedFolder.EntryID, m_defaultJournalEntryId) Then
                message = "Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?"
                rc = MsgBox(message, MsgBoxStyle.YesNo, "Non Standard Folders")
                If rc = vbNo Then
                    IsInvalidFolder = True
                    Exit Function
                End If
            End If
        End If

        Exit Function

' On an error, the function reports it and returns whatever value was set so far. That is False
' unless an earlier test had already refused the folder.
ErrHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.IsInvalidFolder")
    End Function

    ''' <summary>
    ''' Updates the folder lists when a box changes. The Static counter is shared across calls.
    ''' Setting childNode.Checked raises this handler again from inside the loop, and there the
    ''' counter exceeds 1. So only the node the user clicked is added to or removed from a list,
    ''' while its descendants are only ticked or cleared.
    ''' </summary>
    Private Sub TreeView1_AfterCheck(eventSender As Object, eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterCheck
        Static counter As Integer
        Dim myNode As TreeNode
        Dim childNode As TreeNode
        Dim i As Integer

        myNode = eventArgs.Node

        On Error GoTo Err_Handler

        If Not m_initializing Then
            counter += 1

            If myNode.Checked Then
                ' Example: the user Control-clicks folder F. The counter becomes 1, so F goes to
                ' the subfolders-wanted list. Each child's nested call sees 2 and adds nothing.
                ' Without Control, F goes to the plain folder list instead.
                If counter = 1 Then
                    WriteToLog("Modifiers: " & Control.ModifierKeys.ToString & "; (Control = " & Keys.Control & ")", MsgBoxStyle.OkOnly, "ChooseOutlookFolders.AfterCheck")
                    If Control.ModifierKeys = Keys.Control Then
                        Call AddToSubfoldersWantedList(myNode.Text, myNode.Name, myNode.Tag)
                    Else
                        Call AddToFolderList(myNode.Text, myNode.Name, myNode.Tag)
                    End If
                End If

                ' Each nested call still sees Control held and ticks its own children in turn. The
                ' check therefore cascades through every descendant that has already been loaded.
                If Control.ModifierKeys = Keys.Control Then
                    For i = 0 To myNode.Nodes.Count - 1
                        childNode = myNode.Nodes(i)
                        childNode.Checked = True
                        childNode = Nothing
                    Next
                End If
            Else
                If counter = 1 Then
                    ' The folder leaves whichever list its check put it in, with Control held or
                    ' not. Single-folder mode keeps no subfolders-wanted list.
                    If Not m_singleFolderOnly Then
                        Call RemoveFromSubfoldersWantedList(myNode.Text, myNode.Name, myNode.Tag)
                    End If
                    Call RemoveFromFolderList(myNode.Text, myNode.Name, myNode.Tag)
                End If

                If Control.ModifierKeys = Keys.Control Then
                    For i = 0 To myNode.Nodes.Count - 1
                        childNode = myNode.Nodes(i)
                        childNode.Checked = False
                        childNode = Nothing
                    Next
                End If
            End If
            ' The decrement undoes the increment, so the next user click starts again at a counter
            ' of 1.
            counter -= 1
        End If
        Exit Sub

Err_Handler:
        ' Decrementing on failure keeps the counter balanced. Otherwise every later click would
        ' look nested and skip the list update.
        counter -= 1
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.NodeCheck")
    End Sub

    ''' <summary>
    ''' Returns the ID unchanged when its first character is "0". Otherwise it looks the folder up
    ''' and returns that folder's EntryID. If the lookup fails, the input ID is returned.
    ''' </summary>
    Private Function GetLongTermEntryId(ByVal folderEntryId As String, folderStoreId As String) As String
        Dim rdoFolder As Redemption.RDOFolder

        GetLongTermEntryId = folderEntryId
        If Not folderEntryId.StartsWith("0") Then
            rdoFolder = GetRDOFolder(folderEntryId, folderStoreId, "")
            If Not rdoFolder Is Nothing Then
                GetLongTermEntryId = rdoFolder.EntryID
            Else
                GetLongTermEntryId = folderEntryId
            End If
            rdoFolder = Nothing
        End If
    End Function

    ''' <summary>
    ''' The entry is stored under the looked-up ID. Duplicates are caught under either the given ID
    ''' or the looked-up one, so one folder reached through two ID forms is stored once. The key is
    ''' built as "entryId:storeId".
    ''' </summary>
    Private Sub AddToFolderList(folderName As String, folderEntryId As String, folderStoreId As String)
        Dim cFolder As CFolder
        Dim longTermEntryId As String

        On Error GoTo ErrHandler

        If folderEntryId.StartsWith("0") Then
            longTermEntryId = folderEntryId
        Else
            longTermEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)
        End If
        If m_folderList.ContainsKey(folderEntryId & ":" & folderStoreId) Or m_folderList.ContainsKey(longTermEntryId & ":" & folderStoreId) Then
            Exit Sub
        End If
        cFolder = New CFolder
        cFolder.Name = folderName
        cFolder.EntryId = longTermEntryId
        cFolder.StoreId = folderStoreId
        m_folderList.Add(cFolder.EntryId & ":" & cFolder.StoreId, cFolder)
        Exit Sub

ErrHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "SharedFolders.AddToFoldersList")
    End Sub

    ''' <summary>
    ''' Tries the key built from the given ID first, then the looked-up form, which is the form
    ''' AddToFolderList stores under. A folder in neither form is silently ignored.
    ''' </summary>
    Private Sub RemoveFromFolderList(folderName As String, folderEntryId As String, folderStoreId As String)
        Dim longTermEntryId As String

        If m_folderList.ContainsKey(folderEntryId & ":" & folderStoreId) Then
            m_folderList.Remove(folderEntryId & ":" & folderStoreId)
        Else
            longTermEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)
            If m_folderList.ContainsKey(longTermEntryId & ":" & folderStoreId) Then
                m_folderList.Remove(longTermEntryId & ":" & folderStoreId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works the same way as AddToFolderList, but on m_subfoldersWantedList. AfterCheck uses it
    ''' when the user checks with Control held.
    ''' </summary>
    Private Sub AddToSubfoldersWantedList(folderName As String, folderEntryId As String, folderStoreId As String)
        Dim cFolder As CFolder
        Dim longTermEntryId As String

        On Error GoTo ErrHandler

        If folderEntryId.StartsWith("0") Then
            longTermEntryId = folderEntryId
        Else
            longTermEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)
        End If
        If m_subfoldersWantedList.ContainsKey(folderEntryId & ":" & folderStoreId) Or m_subfoldersWantedList.ContainsKey(longTermEntryId & ":" & folderStoreId) Then
            Exit Sub
        End If
        cFolder = New CFolder
        cFolder.Name = folderName
        cFolder.EntryId = longTermEntryId
        cFolder.StoreId = folderStoreId
        m_subfoldersWantedList.Add(cFolder.EntryId & ":" & cFolder.StoreId, cFolder)
        Exit Sub

ErrHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "SharedFolders.AddToSubfoldersWantedList")
    End Sub

    ''' <summary>
    ''' Works the same way as RemoveFromFolderList, but on m_subfoldersWantedList. Removing a
    ''' missing entry does nothing.
    ''' </summary>
    Private Sub RemoveFromSubfoldersWantedList(folderName As String, folderEntryId As String, folderStoreId As String)
        Dim longTermEntryId As String

        If m_subfoldersWantedList.ContainsKey(folderEntryId & ":" & folderStoreId) Then
            m_subfoldersWantedList.Remove(folderEntryId & ":" & folderStoreId)
        Else
            longTermEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)
            If m_subfoldersWantedList.ContainsKey(longTermEntryId & ":" & folderStoreId) Then
                m_subfoldersWantedList.Remove(longTermEntryId & ":" & folderStoreId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks loaded descendants depth-first and stops at the first unchecked one. A node with no
    ''' children gives True. Example: A is checked but its child A1 is not. The recursion into A
    ''' returns False, the loop stops, and B is never visited. An unloaded placeholder child counts
    ''' as unchecked. On error, the result is the Boolean default, False.
    ''' </summary>
    Private Function AllChildrenChecked(ByRef rootNode As TreeNode) As Boolean
        Dim currentNode As TreeNode
        Dim checkedOK As Boolean

        On Error GoTo ErrHandler

        currentNode = rootNode.FirstNode
        checkedOK = True
        While Not currentNode Is Nothing
            If currentNode.Checked = False Then
                AllChildrenChecked = False
                currentNode = Nothing
                Exit Function
            End If
            checkedOK = AllChildrenChecked(currentNode)
            If checkedOK Then
                currentNode = currentNode.NextNode
            Else
                currentNode = Nothing
            End If
        End While
        AllChildrenChecked = checkedOK
        Exit Function

ErrHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.AllChildrenChecked")
    End Function

    ''' <summary>
    ''' Adds a folder and every descendant to m_folderList, keyed by each folder's own EntryID and
    ''' StoreID with no long-term lookup. Each recursion level has its own error handler. A failure
    ''' deep in the tree is reported there, and the walk continues with the parent's next subfolder.
    ''' </summary>
    Private Sub EnumerateAllChildrenIntoList(ByRef rootFolder As Redemption.RDOFolder)
        Dim i As Integer
        Dim fCount As Integer
        Dim subfolder As Redemption.RDOFolder
        Dim cFolder As CFolder

        On Error GoTo ErrHandler

        cFolder = New CFolder
        cFolder.Name = rootFolder.Name
        cFolder.EntryId = rootFolder.EntryID
        cFolder.StoreId = rootFolder.StoreID
        If Not m_folderList.ContainsKey(cFolder.EntryId & ":" & cFolder.StoreId) Then
            m_folderList.Add(cFolder.EntryId & ":" & cFolder.StoreId, cFolder)
        End If

        cFolder = Nothing
        ' RDO folder collections are read from index 1 to Count.
        fCount = rootFolder.Folders.Count
        For i = 1 To fCount
            subfolder = rootFolder.Folders.Item(i)
            cFolder = New CFolder
            cFolder.Name = subfolder.Name
            cFolder.EntryId = subfolder.EntryID
            cFolder.StoreId = subfolder.StoreID
            ' Like the root, each subfolder is added only if absent. Any error here ends the walk
            ' and is reported, with the list as filled so far.
            If Not m_folderList.ContainsKey(cFolder.EntryId & ":" & cFolder.StoreId) Then
                m_folderList.Add(cFolder.EntryId & ":" & cFolder.StoreId, cFolder)
            End If

            If subfolder.Folders IsNot Nothing Then
                If subfolder.Folders.Count > 0 Then
                    EnumerateAllChildrenIntoList(subfolder)
                End If
            End If

            cFolder = Nothing
            subfolder = Nothing
        Next
        Exit Sub

ErrHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.EnumerateAllChildrenIntoList")
    End Sub

    ''' <summary>
    ''' Depth-first search for the node whose FullPath equals givenPath. On the way, it expands
    ''' placeholder nodes whose path occurs in givenPath. Contains is a substring test, not a prefix
    ''' test, so such a node is expanded wherever its path appears inside the target.
    ''' </summary>
    Private Function FindRecursive(givenPath As String, theNode As TreeNode) As TreeNode
        Dim aNode As TreeNode

        FindRecursive = Nothing
        If theNode.FullPath = givenPath Then
            FindRecursive = theNode
        Else
            If theNode.GetNodeCount(False) = 1 Then
                'Test for the dummy node
                If theNode.FirstNode.Text = m_expandingSubfoldersText Then
                    If givenPath.Contains(theNode.FullPath) Then
                        ' Expand raises AfterExpand, which swaps the placeholder for real
                        ' children. The children are therefore in place before the loop below
                        ' walks them.
                        theNode.Expand()
                    End If
                End If
            End If
            For Each aNode In theNode.Nodes
                If aNode.FullPath = givenPath Then
                    FindRecursive = aNode
                    Exit Function
                End If
                FindRecursive = FindRecursive(givenPath, aNode)
                If FindRecursive IsNot Nothing Then
                    Exit Function
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Searches every root node in order and returns the first match, or Nothing. On error, it
    ''' reports the error and returns Nothing.
    ''' </summary>
    Private Function FindNodeAtPath(givenPath As String) As TreeNode
        Dim aNode As TreeNode
        Dim shortenedPath As String

        On Error GoTo ErrHandler

        FindNodeAtPath = Nothing
        ' Node FullPath values carry no leading "\\". For example, "\\Mailbox\Inbox" is searched
        ' as "Mailbox\Inbox".
        If givenPath.StartsWith("\\") Then
            shortenedPath = givenPath.Substring(2)
        Else
            shortenedPath = givenPath
        End If
        For Each aNode In TreeView1.Nodes
            FindNodeAtPath = FindRecursive(shortenedPath, aNode)
            If FindNodeAtPath IsNot Nothing Then
                Exit Function
            End If
        Next
        Exit Function

ErrHandler:
        Call YSUtil_MsgBox("Error occurred searching for '" & givenPath & "' .  Reason: " & Err.Description, MsgBoxResult.Ok, "FindNodeAtPath")
    End Function

    ''' <summary>
    ''' Walks down the tree one path segment at a time. The path must start with two characters to
    ''' drop, such as "\\". Example: "\\Store\Inbox\Sub" yields "Store", "Store\Inbox" and
    ''' "Store\Inbox\Sub". The first prefix is searched across the whole tree. Each later prefix is
    ''' searched only beneath the node just found, which is then fully expanded and scrolled into
    ''' view. When a prefix is not found, the next prefix is searched across the whole tree again.
    ''' </summary>
    Private Function ExpandToFolder(givenPath As String) As Boolean
        Dim srcNode As TreeNode
        Dim folderNames() As String
        Dim strippedPath As String
        Dim i As Integer
        Dim fullPath As String

        srcNode = Nothing
        fullPath = ""

        strippedPath = givenPath.Substring(2)
        'Split it up
        folderNames = Split(strippedPath, "\")
        For i = folderNames.GetLowerBound(0) To folderNames.GetUpperBound(0)
            If fullPath = "" Then
                fullPath = folderNames(i)
            Else
                fullPath = fullPath & "\" & folderNames(i)
            End If
            If srcNode Is Nothing Then
                srcNode = FindNodeAtPath(fullPath)
            Else
                Dim tmpNode As TreeNode
                tmpNode = srcNode
                srcNode = Nothing
                srcNode = FindRecursive(fullPath, tmpNode)
                If srcNode IsNot Nothing Then
                    srcNode.ExpandAll()
                    srcNode.EnsureVisible()
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Loads 18 by 18 icons from images\Toolbars under the application folder, with files named
    ''' "OL2003-&lt;name&gt;.png". The keys are the strings returned by the two image functions
    ''' below, and "MailItems" and "Inbox" share one file. Image.FromFile has no handler here, so a
    ''' missing file throws, and m_imageListLoaded is then never set.
    ''' </summary>
    Private Sub LoadImageList()
        Dim imageBasePath As String
        Dim olVersion As String

        ImageList1.ImageSize = New Size(18, ImageList1.ImageSize.Height)
        ImageList1.ImageSize = New Size(ImageList1.ImageSize.Width, 18)
        olVersion = "OL2003"
        imageBasePath = IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "Toolbars", olVersion)
        ImageList1.Images.Add("MailItems", Image.FromFile(imageBasePath & "-Inbox.png"))
        ImageList1.Images.Add("PostItems", Image.FromFile(imageBasePath & "-Subfolders.png"))
        ImageList1.Images.Add("CalendarItems", Image.FromFile(imageBasePath & "-Calendar.png"))
        ImageList1.Images.Add("ContactItems", Image.FromFile(imageBasePath & "-Contacts.png"))
        ImageList1.Images.Add("DeletedItems", Image.FromFile(imageBasePath & "-DeletedItems.png"))
        ImageList1.Images.Add("Inbox", Image.FromFile(imageBasePath & "-Inbox.png"))
        ImageList1.Images.Add("Drafts", Image.FromFile(imageBasePath & "-Drafts.png"))
        ImageList1.Images.Add("JournalItems", Image.FromFile(imageBasePath & "-Journal.png"))
        ImageList1.Images.Add("JunkEmail", Image.FromFile(imageBasePath & "-JunkEmail.png"))
        ImageList1.Images.Add("NoteItems", Image.FromFile(imageBasePath & "-Notes.png"))
        ImageList1.Images.Add("Outbox", Image.FromFile(imageBasePath & "-Outbox.png"))
        ImageList1.Images.Add("PersonalFolders", Image.FromFile(imageBasePath & "-PersonalFolders.png"))
        ImageList1.Images.Add("SentItems", Image.FromFile(imageBasePath & "-SentItems.png"))
        ImageList1.Images.Add("Subfolders", Image.FromFile(imageBasePath & "-SubFolders.png"))
        ImageList1.Images.Add("TaskItems", Image.FromFile(imageBasePath & "-Tasks.png"))
        ImageList1.Images.Add("TopLevelFolders", Image.FromFile(imageBasePath & "-TopLevelFolders.png"))
        m_imageListLoaded = True
    End Sub

    ''' <summary>
    ''' Exact folder names are tested first, then prefixes of the default item type. Example:
    ''' "Inbox" gives "Inbox" whatever its item type, and a folder with type "IPF.Appointment.X"
    ''' gives "CalendarItems". Anything unmatched gives "Subfolders".
    ''' </summary>
    Private Function GetContainerFolderImage(ByRef folderFullname As String, ByRef folderDefaultItemType As String) As String
        If folderFullname = "Deleted Items" Then
            Return "DeletedItems"
        ElseIf folderFullname = "Inbox" Then
            Return "Inbox"
        ElseIf folderFullname = "Drafts" Then
            Return "Drafts"
        ElseIf folderFullname = "Junk E-mail" Then
            Return "JunkEmail"
        ElseIf folderFullname = "Outbox" Then
            Return "Outbox"
        ElseIf folderFullname = "Sent Items" Then
            Return "SentItems"
        ElseIf folderDefaultItemType.StartsWith("IPF.Appointment") Then
            Return "CalendarItems"
        ElseIf folderDefaultItemType.StartsWith("IPF.Contact") Then
            Return "ContactItems"
        ElseIf folderDefaultItemType.StartsWith("IPF.Note") Then
            Return "Subfolders"
        ElseIf folderDefaultItemType.StartsWith("IPF.Journal") Then
            Return "JournalItems"
        ElseIf folderDefaultItemType.StartsWith("IPF.StickyNote") Then
            Return "NoteItems"
        ElseIf folderDefaultItemType.StartsWith("IPF.Task") Then
            Return "TaskItems"
        Else
            Return "Subfolders"
        End If
    End Function

    ''' <summary>
    ''' The same name tests come first, then the numeric DefaultItemType. Values 2 and 7 both give
    ''' "ContactItems". Values 0 and 6, and any value not listed, give "Subfolders".
    ''' </summary>
    Private Function GetFolderImage(ByRef olFolder As Redemption.RDOFolder) As String
        If olFolder.Name = "Deleted Items" Then
            Return "DeletedItems"
        ElseIf olFolder.Name = "Inbox" Then
            Return "Inbox"
        ElseIf olFolder.Name = "Drafts" Then
            Return "Drafts"
        ElseIf olFolder.Name = "Junk E-mail" Then
            Return "JunkEmail"
        ElseIf olFolder.Name = "Outbox" Then
            Return "Outbox"
        ElseIf olFolder.Name = "Sent Items" Then
            Return "SentItems"
        ElseIf olFolder.DefaultItemType = 1 Then
            Return "CalendarItems"
        ElseIf olFolder.DefaultItemType = 2 Then
            Return "ContactItems"
        ElseIf olFolder.DefaultItemType = 7 Then
            Return "ContactItems"
        ElseIf olFolder.DefaultItemType = 4 Then
            Return "JournalItems"
        ElseIf olFolder.DefaultItemType = 0 Then
            Return "Subfolders"
        ElseIf olFolder.DefaultItemType = 5 Then
            Return "NoteItems"
        ElseIf olFolder.DefaultItemType = 6 Then
            Return "Subfolders"
        ElseIf olFolder.DefaultItemType = 3 Then
            Return "TaskItems"
        Else
            Return "Subfolders"
        End If
    End Function

End Class
