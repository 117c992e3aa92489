Imports Redemption
Imports C1.Win.C1Command

Partial Public Class frmChooseOutlookFolders3
    Inherits System.Windows.Forms.Form

    Private Sub cmdNewFolder_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNewFolder.Click
        On Error GoTo vbErrorHandler

        Dim myFolder As CFolder

        Dim myRDOParentFolder As Redemption.RDOFolder
        Dim myRDONewFolder As Redemption.RDOFolder
        Dim newFolderForm As frmNewOutlookFolder

        Dim entryID As String
        Dim imageName As String

        Dim myNode As System.Windows.Forms.TreeNode
        Dim newFolderName As String
        Dim iLine As Integer = 2
        Dim result As System.Windows.Forms.DialogResult
        Dim messageText As String
        Dim messageTitle As String
        Dim msg As String

        ' A new folder needs a tree node that was recorded earlier and is still the selected node.
        ' Otherwise a message is shown and nothing is created.
        If m_node Is Nothing Then
            messageText = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 228)
            messageTitle = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 229)
            MsgBox(messageText, , messageTitle)
            Exit Sub
        End If

        If Not m_node.IsSelected Then
            messageText = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 230)
            messageTitle = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 229)
            MsgBox(messageText, , messageTitle)
            Exit Sub
        End If

        ' The parent is expanded first so the new child is visible under it.
        m_node.Expand()




        ' The parent is rebuilt from the node's Name (entry ID) and Tag (store ID), following the
        ' tree's node convention.
        myFolder = New CFolder
        myFolder.Name = m_node.Text
        myFolder.EntryId = m_node.Name
        myFolder.StoreId = CStr(m_node.Tag)

        iLine = 4
        myRDOParentFolder = GetRDOFolder(myFolder.EntryId, myFolder.StoreId, "")

        If Not myRDOParentFolder Is Nothing Then
            'get user input
            newFolderForm = New frmNewOutlookFolder
            If myRDOParentFolder.DefaultItemType = 1 Then
                newFolderForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 231)
            ElseIf myRDOParentFolder.DefaultItemType = 2 Then
                newFolderForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 232)
            ElseIf myRDOParentFolder.DefaultItemType = 4 Then
                newFolderForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 233)
            ElseIf myRDOParentFolder.DefaultItemType = 0 Then
                newFolderForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 234)
            ElseIf myRDOParentFolder.DefaultItemType = 5 Then
                newFolderForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 235)
            ElseIf myRDOParentFolder.DefaultItemType = 6 Then
                newFolderForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 236)
            ElseIf myRDOParentFolder.DefaultItemType = 3 Then
                newFolderForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 237)
            Else
                newFolderForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 234)
            End If
            newFolderForm.LangStrings = m_langStrings
            newFolderForm.FolderParentName = myRDOParentFolder.Name

            result = newFolderForm.ShowDialog()

            If result = System.Windows.Forms.DialogResult.OK Then
                'okay, try to add the new folder
                newFolderName = newFolderForm.NewOutlookFolderName

                msg = "New Folder Name to add: " & newFolderName
                WriteToLog(msg, MsgBoxStyle.OkOnly, "NewFolder")

                ' An empty name creates nothing. If Folders.Add fails, the handler reports step 6.
                If newFolderName <> "" Then
                    iLine = 6
                    myRDONewFolder = myRDOParentFolder.Folders.Add(newFolderName)
                    entryID = myRDONewFolder.EntryID

                    iLine = 8
                    imageName = GetFolderImage(myRDONewFolder)
                    ' The new node follows the tree's convention, with the entry ID as its key and
                    ' the store ID in its Tag, so later lookups from this node work.
                    myNode = m_node.Nodes.Add(entryID, myRDONewFolder.Name, imageName)
                    myNode.Tag = myRDONewFolder.StoreID


                    iLine = 10
                    ' The new node is selected and scrolled into view only while the first tab is
                    ' showing.
                    If vsIndexTab1.SelectedIndex = 0 Then
                        TreeView1.SelectedNode = myNode
                        myNode.EnsureVisible()
                        TreeView1.Focus()
                        TreeView1.Refresh()
                    End If
                    myNode = Nothing
                    myRDONewFolder = Nothing

                    iLine = 12
                    messageText = "New folder created"
                    WriteToLog(messageText, MsgBoxStyle.OkOnly, "NewFolder")
                End If


            End If
        End If

        myRDOParentFolder = Nothing

        myFolder = Nothing

        Exit Sub

vbErrorHandler:
        ' iLine is a step marker set before each risky call, not a source line number.
        msg = "Error occurred at line " & iLine & ".  Reason: " & Err.Description
        Globals_Renamed.YSUtil_MsgBox(msg, MsgBoxResult.Ok, Globals_Renamed.m_section & ".NewFolder")

    End Sub

    ''' <summary>
    ''' Returns False if any step raises. The root node shows the store's display name rather than
    ''' the IPM root folder's name. expandIt is left False, so only a placeholder child is added and
    ''' the folders are loaded later.
    ''' </summary>
    Private Function LoadFolderNames(ByVal myRDOStore As Redemption.RDOStore) As Boolean
        On Error GoTo vbErrorHandler

        LoadFolderNames = False

        Dim iLine As Integer = 2
        Dim myIPMRootFolder As Redemption.RDOFolder
        Dim storeName As String
        Dim defaultStore As Boolean

        iLine = 4
        myIPMRootFolder = myRDOStore.IPMRootFolder
        If Not myIPMRootFolder Is Nothing Then
            iLine = 6
            defaultStore = myRDOStore.Default

            iLine = 8
            With myRDOStore
                storeName = .Name
                GetFolderNames(myIPMRootFolder, storeName, , defaultStore)
                .Name = storeName
            End With

            iLine = 10
            myIPMRootFolder = Nothing
        End If

        myRDOStore = Nothing

        LoadFolderNames = True

        Exit Function

vbErrorHandler:
        Dim msg As String

        msg = "Error occurred at line " & iLine & ".  Reason: " & Err.Description
        Globals_Renamed.YSUtil_MsgBox(msg, MsgBoxResult.Ok, "frmChooseOutlookFolders3.LoadFolderNames")

    End Function

    Private Function PrepareFolderlist() As Boolean
        On Error GoTo vbErrorHandler

        PrepareFolderlist = False

        Dim myRDOFolder As Redemption.RDOFolder
        Dim myFolder As CFolder
        Dim folderFullPath As String = ""
        Dim myNode As System.Windows.Forms.TreeNode = Nothing
        Dim msg As String

        Dim iLine As Integer = 30

        ' Modes are checked in priority order: deleted, MRU, selected folder, cancelled, then
        ' normal choosing. Deleted mode replaces the list with only the Deleted Items folder.
        If m_deleted Then
            iLine = 32
            m_folderList = Nothing
            m_folderList = New Dictionary(Of String, CFolder)

            myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems)
            myFolder = New CFolder
            myFolder.Name = myRDOFolder.Name
            myFolder.EntryId = myRDOFolder.EntryID
            myFolder.StoreId = myRDOFolder.StoreID
            m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)
            myFolder = Nothing

            myRDOFolder = Nothing


        ElseIf m_pickedMRU Then
            iLine = 34

        ElseIf m_pickedSelectedFolder Then
            iLine = 35

        ElseIf m_cancelled Then
            iLine = 36
            m_folderList = Nothing
            m_folderList = New Dictionary(Of String, CFolder)
            'do nothing
        Else

            iLine = 38
            'we choose some folders, but first let's check if we have a single folder selected, otherwise,
            'let's check for multiple folders selected 
            If m_singleFolderOnly Then
                ' In single-folder mode the list is rebuilt from the current tree selection alone.
                ' With no selection, myNode is Nothing and the handler runs, so the function
                ' returns False.
                m_folderList = Nothing
                m_folderList = New Dictionary(Of String, CFolder)

                iLine = 380
                myNode = TreeView1.SelectedNode


                myFolder = New CFolder
                myFolder.Name = myNode.Text
                folderFullPath = myNode.FullPath
                ' Recent-list paths carry the same "\\" prefix as Redemption FolderPath values.
                ' For example, "Mailbox\Inbox" becomes "\\Mailbox\Inbox".
                If Strings.Left(folderFullPath, 2) <> "\\" Then
                    folderFullPath = "\\" & folderFullPath
                End If

                myFolder.EntryId = myNode.Name
                myFolder.StoreId = CStr(myNode.Tag)

                iLine = 382

                myRDOFolder = GetRDOFolder(myFolder.EntryId, myFolder.StoreId, "")

                ' The IDs read from the tree are replaced with the ones reported by the opened
                ' folder and its store. This keeps the "EntryID:StoreID" key in the store's own
                ' form.
                myFolder.EntryId = myRDOFolder.EntryID

                iLine = 384
                myFolder.StoreId = myRDOFolder.Store.EntryID
                iLine = 386
                m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)

                iLine = 388
                Dim recentFolder As CFolder = New CFolder
                recentFolder.Name = folderFullPath
                recentFolder.EntryId = myFolder.EntryId
                recentFolder.StoreId = myFolder.StoreId

                Dim folders As CFolders = New CFolders
                ' The chosen folder goes to the front of the saved recent-folders list. The list
                ' is loaded first so that earlier entries are kept when it is saved.
                folders.Load("")
                folders.AddToFront(recentFolder)
                msg = "Adding " & folderFullPath & " to cache list"
                WriteToLog(msg, MsgBoxStyle.OkOnly, "ChooseOutlookFolder3")
                folders.Save("")

                iLine = 392
                'set the following varialbe to default to when the UI is active too, if our selected folder has a subfolder, expand and select the first subfolder for them
                m_lastFolderChosen = folderFullPath

            Else

                iLine = 40
                'look for the root folders we just chose to process user preferences into placing into memory/cache
                For Each myFolder In m_folderList.Values

                    ''027-177 Comparing both EntryId and store EntryId works following the migration to the cloud (Entry Id only unique by store)
                    myRDOFolder = GetRDOFolder(myFolder.EntryId, myFolder.StoreId, "")
                    If Not myRDOFolder Is Nothing Then
                        myFolder.EntryId = myRDOFolder.EntryID
                    End If

                    myRDOFolder = Nothing
                    myFolder = Nothing
                Next

                iLine = 42

                'look for the subfolders to process 
                For Each myFolder In m_subfoldersWantedList.Values

                    myRDOFolder = GetRDOFolder(myFolder.EntryId, myFolder.StoreId, "")

                    If Not myRDOFolder Is Nothing Then

                        'for each of the folders in the root folder list, proess its contents into sub folders!
                        EnumerateAllChildrenIntoList(myRDOFolder)

                    End If

                    myRDOFolder = Nothing
                    myFolder = Nothing
                Next

                'Loading the Treeview content with folders is now done when the user selects Each Tab individually

            End If

        End If 'prepare the folder list differently depending on it being called for account setup, vs doing a validate,
        'vs being called for running it, or for validate-multiple-folders

        Return True

vbErrorHandler:
        msg = "Error occurred at line " & iLine & ".  Reason: " & Err.Description
        Globals_Renamed.YSUtil_MsgBox(msg, MsgBoxResult.Ok, Globals_Renamed.m_section & ".PrepareFolderList")

    End Function


    ''' <summary>
    ''' recursively add folders to specified parent node.  
    ''' Each node is expanded automatically if it contains messages or subfolders that
    ''' are in the folder list
    ''' </summary>
    ''' <param name="myBaseRDOParentFolder">The folder of which to expand all the subfolders</param>
    ''' <param name="storeName">(Optional) Primary folder to list at the top of the treeview with all root store subfolders underneath it (pass "")</param>
    ''' <param name="parent_Renamed">(Optional) The node into which to add the subfolders</param>
    ''' <param name="expandIt">true to expand everything below this node.  default is true if no node is passed or root node. must be false otherwise.</param>
    ''' <remarks>if parent is passed representing a folder that has already been expanded, this method avoids much of the UI refresher work to speed up</remarks>
    Private Sub GetFolderNames(ByRef myBaseRDOParentFolder As Redemption.RDOFolder, Optional ByRef storeName As String = "", Optional ByRef parent_Renamed As System.Windows.Forms.TreeNode = Nothing, Optional ByVal expandIt As Boolean = False)
        On Error GoTo vbErrorHandler

        Dim i As Integer
        Dim newNode As System.Windows.Forms.TreeNode = Nothing
        Dim myTempNode As System.Windows.Forms.TreeNode
        Dim dmyNode As System.Windows.Forms.TreeNode
        Dim iLine As Integer = 2
        Dim myRDOFolders As Redemption.RDOFolders
        Dim myMapiTable As Redemption.MAPITable
        Dim rs As Object
        Dim strName As String
        Dim entryId As String
        Dim storeId As String
        Dim children As String
        Dim myImage As String
        Dim subfolderType As String
        Dim previous As String
        Dim expandSw As Boolean
        Dim previousEntryId As String = ""
        Dim myDummy As System.Windows.Forms.TreeNode = Nothing

        Dim msg As String

        Dim myRDOFolder2 As Redemption.RDOFolder2 = CType(myBaseRDOParentFolder, Redemption.RDOFolder2)
        Dim myRDOFolder As Redemption.RDOFolder
        If parent_Renamed Is Nothing Then
            iLine = 4

            ' A failed EntryID read leaves entryId empty. The method then logs a warning and
            ' returns without adding a node.
            On Error Resume Next
            entryId = myRDOFolder2.EntryID

            If entryId = "" Then
                msg = "Warning: Couldn't get the folder"
                WriteToLog(msg, MsgBoxStyle.OkOnly, "GetFolderNames(RDO)")
                Exit Sub
            End If

            On Error GoTo vbErrorHandler


            iLine = 5

            '*************
            'NOTE: passing the storename ONLY at this first level to bypass the migration to the cloud problem
            '*************

            If storeName <> "" Then
                strName = storeName
            Else
                strName = myRDOFolder2.Name
            End If

            myImage = "PersonalFolders"
            ' Every folder node uses the same convention: Name holds the entry ID and Tag holds
            ' the store ID. Other code rebuilds folders from these two values.
            newNode = TreeView1.Nodes.Add(entryId, strName, myImage)
            newNode.Tag = myRDOFolder2.StoreID

            ' Without expandIt the root gets only a placeholder child. Its real children are added
            ' when this method is later called with a parent node.
            If Not expandIt Then
                dmyNode = newNode.Nodes.Add("", m_expandingSubfoldersText, "TopLevelFolders")
                Exit Sub
            End If

            'NOTE: we are not processing the first level children!
        Else
            myTempNode = parent_Renamed.FirstNode
            myTempNode = Nothing
        End If

        iLine = 10
        myRDOFolders = myRDOFolder2.Folders 'this one works with stores on the mapi session other than just the default folders

        myMapiTable = myRDOFolders.MAPITable

        iLine = 12

        msg = "Fetching folders from MAPI"
        WriteToLog(msg, MsgBoxStyle.OkOnly, "GetFolderNames")

        rs = Nothing
        On Error Resume Next
        ' A failed query is swallowed here: rs stays Nothing, no rows are added, and no error
        ' dialog is shown.
        rs = myMapiTable.ExecSQL("SELECT FullName, EntryID, ""http://schemas.microsoft.com/mapi/proptag/0x0FFB0102"" As StoreId, ""http://schemas.microsoft.com/mapi/proptag/0x360A000B"" As HasSubfolders, ""http://schemas.microsoft.com/mapi/proptag/0x3613001E"" As DefaultItemType FROM Folders ORDER BY FullName")
        Err.Clear()


        On Error GoTo vbErrorHandler
        If Not rs Is Nothing Then
            iLine = 14

            msg = "Adding " & rs.RecordCount & " folders to the treeview"
            WriteToLog(msg, MsgBoxStyle.OkOnly, "GetFolderNames")

            previous = ""
            For i = 1 To rs.RecordCount
                iLine = 16

                'UPGRADE_WARNING: Couldn't resolve default property of object rs.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                strName = rs.Fields("FullName").Value & ""
                'UPGRADE_WARNING: Couldn't resolve default property of object rs.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                entryId = rs.Fields("EntryID").Value & ""
                'UPGRADE_WARNING: Couldn't resolve default property of object rs.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                storeId = rs.Fields("StoreId").Value & ""
                'UPGRADE_WARNING: Couldn't resolve default property of object rs.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                subfolderType = rs.Fields("DefaultItemType").Value & ""
                myImage = GetContainerFolderImage(strName, subfolderType)
                'UPGRADE_WARNING: Couldn't resolve default property of object rs.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                children = rs.Fields("HasSubfolders").Value & ""
                expandSw = False
                If children = "True" Then
                    'if we have children and the node is checked we need to expand it.
                    expandSw = True
                End If


                iLine = 18


                'avoid 2nd+ entry for same node duplicating in treeview too!
                If previous = strName Then
                    previous = strName
                    GoTo skipNode
                End If

                myRDOFolder = Nothing
                If Not newNode Is Nothing Then
                    msg = "Now Adding " & strName & " to " & myRDOFolder2.FolderPath
                    WriteToLog(msg, MsgBoxStyle.OkOnly, "GetFolderNames")
                    If entryId = previousEntryId Then
                        msg = "ENTRYIds ARE NOT UNIQUE"
                        WriteToLog(msg, MsgBoxStyle.OkOnly, "GetFolderNames")
                    End If
                    previousEntryId = entryId
                    myTempNode = newNode.Nodes.Add(entryId, strName, myImage)
                    iLine = 22
                    myTempNode.Tag = storeId
                Else
                    iLine = 24

                    msg = "Adding " & strName & " to " & myRDOFolder2.FolderPath
                    WriteToLog(msg, MsgBoxStyle.OkOnly, "GetFolderNames")
                    If entryId = previousEntryId Then
                        msg = "ENTRYIDS ARE NOT UNIQUE"
                        WriteToLog(msg, MsgBoxStyle.OkOnly, "GetFolderNames")
                    End If
                    previousEntryId = entryId
                    myTempNode = parent_Renamed.Nodes.Add(entryId, strName, myImage)
                    myTempNode.Tag = storeId
                End If


                ' A node is checked when "\\" plus its tree path equals a stored FolderPath. For
                ' example, "Mailbox\Inbox" is matched as "\\Mailbox\Inbox", so the root node's
                ' text must match the store part of FolderPath.
                myTempNode.Checked = IsNodeInFolderList(myTempNode.FullPath)

                If myTempNode.Checked Then
                    'we expand stuff now for the tree-walk to get to our checked items, however the treeview check box 
                    'issue of having nodes expanded causes a huge slowdown in processing a debug.xml or console app
                    'so we always expand the parent, and really need to keep their folder expansion setting intact for future sane operation                        
                    m_ensureVisibleCalled = True
                    myTempNode.EnsureVisible()
                End If

                iLine = 18
                'expand all the subfolders and top level node if either one held mail that was chosen
                If expandSw Then
                    ' The placeholder child gives the node an expand glyph before its subfolders
                    ' are loaded. HasSubfolders arrives as a Boolean turned into text, so "True"
                    ' is the only value that matches.
                    dmyNode = myTempNode.Nodes.Add("", m_expandingSubfoldersText, "TopLevelFolders")
                End If


                If m_defaultInboxNode Is Nothing Then
                    ' The default inbox is searched for only until it is found. Entry IDs are only
                    ' unique within a store, so the store ID must match as well.
                    If m_rdoSession.CompareEntryIDs(entryId, m_defaultInboxEntryId) And (storeId = m_defaultInboxStoreId) Then
                        m_defaultInboxNode = myTempNode
                    End If
                End If

skipNode:
                previous = strName

                iLine = 20
                'UPGRADE_WARNING: Couldn't resolve default property of object rs.MoveNext. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                rs.MoveNext()

                myTempNode = Nothing
                dmyNode = Nothing
            Next i


            msg = "Finished adding " & rs.RecordCount & " folders to the treeview"
            WriteToLog(msg, MsgBoxStyle.OkOnly, "GetFolderNames")
            If Not myDummy Is Nothing Then
                TreeView1.Nodes.RemoveAt(myDummy.Index)
            End If

        End If


        myDummy = Nothing
        myRDOFolder2 = Nothing
        'UPGRADE_NOTE: Object rs may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        rs = Nothing
        newNode = Nothing
        myMapiTable = Nothing
        myRDOFolders = Nothing

        Exit Sub

vbErrorHandler:
        ' The error is cleared and the tree keeps whatever nodes were added before the failure.
        msg = "Error occurred at line " & iLine & ".  Reason: " & Err.Description
        Globals_Renamed.YSUtil_MsgBox(msg, , "ChooseOutlookFolders.GetFolderNames(RDO)")
        Call Err.Clear()
    End Sub

    ''' <summary>
    ''' check folder list to see if we found the node we're looking at. when false and we are being run/ select folders - the node will not be checked.
    ''' </summary>
    ''' <param name="nodeFullPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsNodeInFolderList(ByVal nodeFullPath As String) As Boolean
        On Error GoTo vbErrorHandler

        IsNodeInFolderList = False

        Dim lookForPath As String

        ' Tree paths lack the leading "\\" that Redemption FolderPath values carry, so it is added
        ' before comparing. On error the result stays False.
        lookForPath = "\\" & nodeFullPath

        For Each fullPath As String In m_folderListFullPaths.Values
            If fullPath = lookForPath Then
                Return True
            End If
        Next


        Exit Function

vbErrorHandler:
        Dim msg As String

        msg = "Error occurred.  Reason: " & Err.Description
        Globals_Renamed.YSUtil_MsgBox(msg, MsgBoxResult.Ok, Globals_Renamed.m_section & ".IsNodeInList")

    End Function

    ''' <summary>
    ''' create a list of folders to be used for string matching against the treeview nodes fullpath property
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>used to check items for unread or various other needs in selecting folders to run/validate</remarks>
    Private Function CreateFolderListFullPaths() As Boolean
        On Error GoTo vbErrorHandler

        Dim myRDOFolder As Redemption.RDOFolder = Nothing
        CreateFolderListFullPaths = False

        m_folderListFullPaths = New Dictionary(Of String, String)

        Dim myRDOFolder2 As Redemption.RDOFolder2
        Dim myFolder As CFolder
        Dim msg As String

        For Each myFolder In m_folderList.Values
            ' "Uninitialized" entries are resolved by name, and only for Inbox and Contacts. Any
            ' other name reports an error and falls through to the Nothing branch below.
            If myFolder.EntryId = "Uninitialized" Then
                If myFolder.Name = "Inbox" Then
                    myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)

                ElseIf myFolder.Name = "Contacts" Then
                    myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts)
                Else
                    msg = "Error occurred trying to fetch IDs of folder '" & myFolder.Name & "'.  Reason: " & Err.Description
                    Globals_Renamed.YSUtil_MsgBox(msg, , Globals_Renamed.m_section & ".CreateFolderListFullPaths")
                End If
            Else
                ''027-177 Comparing both EntryId and store EntryId works following the migration to the cloud (Entry Id only unique by store)
                myRDOFolder = GetRDOFolder(myFolder.EntryId, myFolder.StoreId, "")
            End If
            myRDOFolder2 = CType(myRDOFolder, Redemption.RDOFolder2)
            If myRDOFolder2 Is Nothing Then
                msg = "Error occurred: myRDOFolder2 is Nothing for folder '" & myFolder.Name & "'"
                Globals_Renamed.YSUtil_MsgBox(msg)

                msg = "More Information: myFolder.EntryId='" & myFolder.EntryId & "'"
                Globals_Renamed.YSUtil_MsgBox(msg)

                msg = "More Information: myFolder.StoreId='" & myFolder.StoreId & "'"
                Globals_Renamed.YSUtil_MsgBox(msg)

                If m_rdoSession Is Nothing Then
                    msg = "Error occurred: m_RDOSession is Nothing!"
                    Globals_Renamed.YSUtil_MsgBox(msg)
                Else
                    myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)

                    msg = "Error occurred: Details for folder '" & myRDOFolder.Name & "'"
                    Globals_Renamed.YSUtil_MsgBox(msg)

                    msg = "More Information: myFolder.EntryId='" & myRDOFolder.EntryID & "'"
                    Globals_Renamed.YSUtil_MsgBox(msg)

                    msg = "More Information: myFolder.StoreId='" & myRDOFolder.StoreID & "'"
                    Globals_Renamed.YSUtil_MsgBox(msg)
                End If

            Else
                ' Keys are "EntryID:StoreID". A folder that appears twice makes Add throw, so the
                ' error handler runs, the remaining folders are skipped, and the function returns
                ' False.
                m_folderListFullPaths.Add(myRDOFolder2.EntryID & ":" & myRDOFolder2.StoreID, myRDOFolder2.FolderPath)
            End If
            myRDOFolder2 = Nothing
            ' Clearing the folder here keeps an unresolved entry in a later pass from reusing the
            ' previous folder.
            myRDOFolder = Nothing
        Next


        Return True

vbErrorHandler:
        msg = "Error occurred.  Reason: " & Err.Description
        Globals_Renamed.YSUtil_MsgBox(msg, MsgBoxResult.Ok, Globals_Renamed.m_section & ".CreateFolderListFullPaths")


    End Function

End Class
