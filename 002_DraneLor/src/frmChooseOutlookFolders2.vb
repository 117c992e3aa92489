' A Windows Forms dialog that lets the user pick one Outlook folder, or several, from a tree built
' out of the MAPI namespace, and returns the picks as CFolder entries in folderList. ShowIt drives
' everything: it may hand off to Outlook's own picker, otherwise it fills the tree a couple of
' levels at a time, re-keys and pre-checks the list, shows the form modally, then either commits
' the picks or restores the list. Each tree node stores the Outlook EntryID as its Name and
' "level:StoreID" as its Tag, and the handlers decode these to map nodes back to folders. The
' check, select and clear handlers edit m_folderList, keyed "EntryId:StoreId". Ctrl-ticked
' branches go into a separate list that ShowIt expands into all their descendants when the dialog
' is accepted. Application and folderList must both be set before ShowIt runs.
Imports Outlook = Microsoft.Office.Interop.Outlook

Friend Class frmChooseOutlookFolders2
#Region "Variables"
    Private m_nameSpace As Microsoft.Office.Interop.Outlook.NameSpace
    ''' <summary>
    ''' Picked folders as CFolder objects. While the dialog is open, each entry is keyed
    ''' "EntryId:StoreId" so the add and remove helpers can find it by key.
    ''' </summary>
    Private m_folderList As Collection
    ''' <summary>
    ''' Folders ticked with Ctrl held. Each one stands for a whole branch, and ShowIt adds that
    ''' branch to m_folderList only when the user accepts.
    ''' </summary>
    Private m_subfoldersWantedList As Collection
    ''' <summary>
    ''' Unkeyed copy of m_folderList taken at the start of ShowIt, so a cancelled dialog can put the
    ''' original entries back.
    ''' </summary>
    Private m_clonedList As Collection
    Private m_singleFolderOnly As Boolean
    Private m_level As Integer
    ''' <summary>
    ''' Deepest tree level GetFolderNames will add in the current pass. Root stores are level 1, so
    ''' the starting value of 2 loads stores plus their direct subfolders.
    ''' </summary>
    Private m_masterLevel As Integer
    Private m_olVersion As String
    Private m_imageListLoaded As Boolean
    Private m_lastFolderChosen As String
    ''' <summary>
    ''' Nonzero means ShowIt skips the tree and uses Outlook's PickFolder instead. It is read only
    ''' when single-folder mode is switched on.
    ''' </summary>
    Private m_useNativeOutlookPickFolders As Integer
#End Region
#Region "Public Properties"
    Public WriteOnly Property MainLabel() As String
        Set(value As String)
            lblMain.Text = value
        End Set
    End Property
    Public WriteOnly Property Application() As Microsoft.Office.Interop.Outlook.Application
        Set(value As Microsoft.Office.Interop.Outlook.Application)
            m_olVersion = value.Version
            m_olVersion = Strings.Left(m_olVersion, 2)
            m_nameSpace = Nothing
            m_nameSpace = value.GetNamespace("MAPI")
        End Set
    End Property
    ''' <summary>
    ''' The list ShowIt pre-checks and then edits. It must be assigned before ShowIt, which reads
    ''' its Count.
    ''' </summary>
    Public Property folderList() As Collection
        Get
            'Return the data stored in the private variable
            folderList = m_folderList
        End Get
        Set(ByVal Value As Collection)
            'Store the value to the private variable
            m_folderList = Value
        End Set
    End Property
    Public Property LastFolderChosen() As String
        Get
            'Return the data stored in the private variable
            LastFolderChosen = m_lastFolderChosen
        End Get
        Set(ByVal Value As String)
            'Store the value to the private variable
            m_lastFolderChosen = Value
        End Set
    End Property
    ''' <summary>
    ''' Converts twips at 1440 per inch using the form's horizontal DPI. For example, 350 twips at
    ''' 96 DPI gives 350*96/1440 = 23.3, which rounds to 23 pixels. On error it shows two messages
    ''' and returns 0.
    ''' </summary>
    Private Function TwipsToPixelsX(ByVal Twips As Integer) As Integer
        ' Convert a horizontal Twips distance to pixels

        ' Determine the horizontal resolution of this Window
        On Error GoTo L0

        Dim pixels As Integer
        Dim myGraphics As Graphics

        pixels = 0

        myGraphics = CreateGraphics()
        pixels = CInt(Twips * myGraphics.DpiX / 1440.0!)
        myGraphics.Dispose()

        Return pixels
L0:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok,
                       m_section & ".TwipsToPixelsX")
        Call YSUtil_MsgBox("Twips: " & Twips, MsgBoxResult.Ok, m_section & ".TwipsToPixelsX")
        Return Nothing
    End Function
    ''' <summary>
    ''' Switches the tree between single selection (no checkboxes and no Clear button, with
    ''' AfterSelect replacing the list) and multi selection (checkboxes, with AfterCheck and
    ''' cmdClear editing the list). Set it before ShowIt, because the tree layout depends on it.
    ''' </summary>
    Public Property SingleFolderOnly() As Boolean
        Get
            SingleFolderOnly = m_singleFolderOnly
        End Get
        Set(ByVal Value As Boolean)
            m_singleFolderOnly = Value

            If m_singleFolderOnly Then
                TreeView1.Indent = TwipsToPixelsX(350)
                TreeView1.CheckBoxes = False
                TreeView1.Sorted = False
                TreeView1.ShowRootLines = True
                cmdClear.Visible = False
                ' The stored setting is converted to Integer, and a nonzero value later sends
                ' ShowIt to NativePickFolder.
                m_useNativeOutlookPickFolders = GetSetting(GetAppTitle(), m_section, "UseNativeOutlookPickFolders", CStr(0))
            Else
                TreeView1.Indent = TwipsToPixelsX(350)
                Me.Text = "Choose Folder(s)"
                lblMain.Text = "Choose the folder(s)"
                TreeView1.CheckBoxes = True
                TreeView1.Sorted = False
                TreeView1.ShowRootLines = True
                cmdClear.Visible = True
            End If
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Drops the namespace and both lists, so the form must be given new ones before ShowIt is
    ''' called again.
    ''' </summary>
    Public Sub Terminate()
        m_nameSpace = Nothing
        m_subfoldersWantedList = Nothing
        m_folderList = Nothing
    End Sub
#Region "Buttons Clicked"
    Private Sub cmdCancel_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        Me.Hide()
    End Sub
    Private Sub cmdOK_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

        Me.Hide()
    End Sub
    ''' <summary>
    ''' Replaces m_folderList with the single folder chosen in Outlook's own dialog, storing it
    ''' without a key. It returns True on a pick and False when the user cancels or an error occurs.
    ''' </summary>
    Private Function NativePickFolder() As Boolean

        On Error GoTo L0

        ' Display the MAPIFolder requester
        Dim objOutlookFolder As Outlook.MAPIFolder
        Dim theFolder As CFolder
        ' PickFolder returns Nothing when the user dismisses Outlook's dialog, and the list is
        ' then left untouched.
        objOutlookFolder = m_nameSpace.PickFolder()
        If Not (objOutlookFolder Is Nothing) Then
            m_folderList = Nothing
            m_folderList = New Collection
            theFolder = New CFolder
            theFolder.Name = objOutlookFolder.Name
            theFolder.EntryId = objOutlookFolder.EntryID
            theFolder.StoreId = objOutlookFolder.StoreID
            m_folderList.Add(theFolder)
            theFolder = Nothing
            Return True
        End If

        ' Reaching this line means the user cancelled, and the function result keeps its default
        ' of False.
        Exit Function
L0:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok,
                       m_section & ".NativePickFolder")
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns True when the dialog is accepted and False on cancel, on a missing namespace or on
    ''' an error. Accepting commits the edits made to m_folderList and expands the Ctrl-ticked
    ''' branches into it. Cancelling restores the list's original entries.
    ''' </summary>
    Public Function ShowIt() As Boolean
        On Error GoTo L0

        Dim bReturnValue As Boolean = False

        Dim k As Integer
        Dim theFolder As CFolder
        Dim folderPath As String
        Dim myOutlookFolder As Outlook.MAPIFolder
        Dim flushFolderCache As Boolean
        Dim inboxNode As TreeNode
        Dim clickedNode As TreeNode
        Dim subfoldersChecked As Boolean

        Dim returnValue As DialogResult

        ' The native picker takes over completely here, with no tree, no image list and no saved
        ' last folder.
        If m_useNativeOutlookPickFolders Then
            Return NativePickFolder()
        End If

        If Not m_imageListLoaded Then
            LoadImageList()
        End If

        If (m_nameSpace Is Nothing) Then
            Return Nothing
        End If
        If Not (m_nameSpace.Folders Is Nothing) Then
            TreeView1.BeginUpdate()
            ' The flush flag is reset to False as soon as it is read, so a request to rebuild the
            ' tree takes effect on one call only.
            flushFolderCache = GetSetting(GetAppTitle(), m_section, "FlushOutlookFolderCache", "False")
            SaveSetting(GetAppTitle(), m_section, "FlushOutlookFolderCache", CStr(False))
            If flushFolderCache Then TreeView1.Nodes.Clear()

            TreeView1.ImageList = ImageList1
            ' The tree survives between calls and is only rebuilt when empty. The first build
            ' loads the stores and one level below them, and deeper levels load on expand.
            If (TreeView1.Nodes.Count = 0) Then
                m_level = 0
                m_masterLevel = 2
                GetFolderNames(m_nameSpace.Folders)
            End If
            '' preserve the m_folderList collection to restore to its default values if the user cancels the operation
            m_clonedList = New Collection
            For k = 1 To m_folderList.Count
                theFolder = m_folderList(k)
                m_clonedList.Add(theFolder)
                theFolder = Nothing
            Next k
            ' The entries are re-added with an "EntryId:StoreId" key, which lets Contains and
            ' Remove find them by key, including entries handed in through folderList or restored
            ' after a cancel. Two entries with the same pair would make the keyed Add raise, which
            ' lands in the error handler.
            m_folderList.Clear()
            For k = 1 To m_clonedList.Count
                theFolder = m_clonedList(k)
                m_folderList.Add(theFolder, theFolder.EntryId & ":" & theFolder.StoreId)
                theFolder = Nothing
            Next k

            ' choose the default 'Inbox' folder
            If m_lastFolderChosen = "" Then
                ' With no last folder remembered, each listed folder that can be found in the tree
                ' is ticked and scrolled into view, and the Inbox is then bolded. In single-folder
                ' mode nothing is ticked, because the tree has no checkboxes.
                If Not m_singleFolderOnly Then
                    ' ensure subfolders are visible
                    For k = 1 To m_folderList.Count
                        theFolder = m_folderList(k)
                        ' Setting Checked raises AfterCheck, which calls AddToFolderList. The
                        ' folder is already in the list, so nothing is added twice.
                        myOutlookFolder = CType(m_nameSpace, Outlook._NameSpace).GetFolderFromID(theFolder.EntryId, theFolder.StoreId)
                        clickedNode = WalkTheNodes(myOutlookFolder.FolderPath)
                        If Not clickedNode Is Nothing Then
                            clickedNode.Checked = True
                            clickedNode.EnsureVisible()
                            subfoldersChecked = True
                        End If
                        myOutlookFolder = Nothing
                        theFolder = Nothing
                    Next k
                End If

                myOutlookFolder = Nothing
                myOutlookFolder = m_nameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
                ' The Inbox node is found by its Name, which holds the EntryID. This assumes the
                ' default store's Inbox was loaded into the tree, because nodes(0) is read without
                ' checking Length.
                Dim nodes() As TreeNode = TreeView1.Nodes.Find(myOutlookFolder.EntryID, True)
                inboxNode = nodes(0)
                inboxNode.NodeFont = New Font(Me.Font, FontStyle.Bold)
                inboxNode.Text = If(inboxNode.Text, "")
                ' The view scrolls to the Inbox only when no listed folder was scrolled to
                ' already.
                If Not subfoldersChecked Then inboxNode.EnsureVisible()
            End If

            ' Sorting is turned on after the tree is built, so nodes are added in Outlook's own
            ' order and only then arranged alphabetically.
            TreeView1.Sorted = True
            TreeView1.EndUpdate()

            ' User can (un)select additional folders
            m_subfoldersWantedList = Nothing
            ' The Ctrl-ticked list starts empty on every showing, so branches ticked in an earlier
            ' session are not expanded again.
            m_subfoldersWantedList = New Collection

            ' Display the folder requester
            returnValue = Me.ShowDialog()
            ' Every result other than Cancel counts as accepted.
            If returnValue <> System.Windows.Forms.DialogResult.Cancel Then

                theFolder = Nothing
                myOutlookFolder = Nothing
                ' The folder saved as the last one chosen is the highlighted node if there is one,
                ' and otherwise the first listed folder. With neither, nothing is saved.
                clickedNode = TreeView1.SelectedNode
                If clickedNode Is Nothing Then
                    If m_folderList.Count > 0 Then theFolder = m_folderList(1)
                Else
                    theFolder = New CFolder
                    theFolder.Name = clickedNode.Text
                    theFolder.EntryId = clickedNode.Name
                    theFolder.StoreId = ExtractStoreId(clickedNode.Tag)
                End If
                If theFolder IsNot Nothing Then
                    myOutlookFolder = CType(m_nameSpace, Outlook._NameSpace).GetFolderFromID(theFolder.EntryId, theFolder.StoreId)
                    If Not (myOutlookFolder Is Nothing) Then
                        folderPath = myOutlookFolder.FolderPath
                        ' Only a non-empty FolderPath is written to the LastFolderChosen setting.
                        If folderPath <> "" Then
                            SaveSetting(GetAppTitle(), m_section, "LastFolderChosen", folderPath)
                        End If
                    End If
                End If

                ' Each Ctrl-ticked folder is expanded into m_folderList together with all of its
                ' descendants, each keyed like the others and added only if absent.
                For k = 1 To m_subfoldersWantedList.Count
                    theFolder = m_subfoldersWantedList(k)
                    myOutlookFolder = CType(m_nameSpace, Outlook._NameSpace).GetFolderFromID(theFolder.EntryId, theFolder.StoreId)
                    If Not (myOutlookFolder Is Nothing) Then EnumerateAllChildrenIntoList(myOutlookFolder)
                    myOutlookFolder = Nothing
                    theFolder = Nothing
                Next k
                ' The expansion only adds folders, so a folder unticked on its own stays out
                ' unless a Ctrl-ticked branch covers it.
                bReturnValue = True
            Else
                '' restore the original m_folderList collection values
                m_folderList.Clear()
                ' Restored entries are added without keys. The next ShowIt re-keys them before any
                ' keyed lookup happens.
                For k = 1 To m_clonedList.Count
                    theFolder = m_clonedList(k)
                    m_folderList.Add(theFolder)
                    theFolder = Nothing
                Next k
                bReturnValue = False
            End If
        End If

        Return bReturnValue
L0:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly,
                       "SharedModules.ChooseOutlookFolders")
        Return bReturnValue
    End Function

    ''' <param name="outlookFolderPath">Outlook folder path</param>
    ''' <returns>CHECKBOX NODE</returns>
    Private Function WalkTheNodes(outlookFolderPath As String) As TreeNode
        ' find the TreeView node corresponding to the outlook folder path
        Dim foundNode As TreeNode = Nothing

        ' Outlook folder paths begin with two backslashes, so splitting "\\Mailbox\Inbox\Sub"
        ' gives "", "", "Mailbox", "Inbox", "Sub". Index 2 is the store, which is compared with
        ' the root node texts. Returns Nothing when no node along the path matches.
        Dim pathParts() As String
        pathParts = outlookFolderPath.Split("\"c)

        Dim rootNode As TreeNode
        Dim partIndex As Integer = 2
        Dim existingNode As Boolean = False
        For i As Integer = 0 To TreeView1.Nodes.Count - 1
            rootNode = TreeView1.Nodes(i)
            ' Root nodes whose text differs from the store name are skipped.
            If rootNode.Text <> pathParts(partIndex) Then
                rootNode = Nothing
                Continue For
            End If
            If partIndex = UBound(pathParts) Then
                foundNode = rootNode
                existingNode = True
                Exit For
            Else
                ' FetchNode matches the remaining path parts below the store node and loads
                ' missing levels from Outlook as it goes, so a folder deeper than the loaded tree
                ' can still be found.
                foundNode = FetchNode(pathParts, partIndex + 1, rootNode)
                If foundNode IsNot Nothing Then
                    existingNode = True
                    Exit For
                End If
                partIndex += 1
            End If
            rootNode = Nothing
        Next
        Return foundNode
    End Function
    ''' <param name="olFolders">outlook folder</param>
    ''' <param name="parent_Renamed">checkbox tree node</param>
    Private Sub GetFolderNames(ByRef olFolders As Outlook.Folders, Optional ByRef parent_Renamed As TreeNode = Nothing)
        ' Adds one node for each folder in olFolders under parent_Renamed, or as roots when no
        ' parent is given, then recurses into subfolders until m_masterLevel is passed. errorLine
        ' tracks the last step reached, so the error message shows where the failure happened.
        On Error GoTo L0
        Dim i As Integer
        Dim OutlookFolder As Outlook.MAPIFolder
        Dim newNode As TreeNode
        Dim level As Integer
        Dim theEntryId As String
        Dim childFolders As Outlook.Folders

        Dim errorLine As Integer = 2

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

        ' determine folder node level for indentation purposes
        If parent_Renamed Is Nothing Then
            level = 0
        Else
            ' A child's level is one more than the level stored in its parent's Tag.
            level = ExtractLevel(CStr(parent_Renamed.Tag))
        End If

        errorLine = 4
        ' Keep 'level' within m_masterLevel levels of the folder hierarchy.
        level = level + 1
        ' For example, with m_masterLevel 2 the stores get level 1 and their subfolders level 2.
        ' Their children would be level 3, so the call returns without adding them.
        If level > m_masterLevel Then
            level = level - 1
            System.Windows.Forms.Cursor.Current = Cursors.Default
            Exit Sub
        End If

        errorLine = 6
        ' recursively walk the thru Outlook folders and add each folder to Profile/Outlook section folder
        ' consider the process "enumerating outlook folders"
        For i = 1 To olFolders.Count
            errorLine = 8
            OutlookFolder = olFolders.Item(i)
            If Not (OutlookFolder Is Nothing) Then
                'Let's see whether even trying to read the EntryID triggers an error if
                'we are offline (EntryID is stored in the OST file)
                If parent_Renamed Is Nothing Then
                    ' A store whose EntryID cannot be read, or comes back empty, is skipped
                    ' instead of ending the whole walk.
                    On Error Resume Next
                    theEntryId = ""
                    theEntryId = OutlookFolder.EntryID
                    Err.Clear()
                    On Error GoTo L0
                    If theEntryId <> "" Then
                        errorLine = 12
                        WriteToLog("SharedModules", "ChooseOutlookFolders", "Adding parent folder " & OutlookFolder.Name)
                        errorLine = 120
                        WriteToLog("SharedModules", "ChooseOutlookFolders", "'" & OutlookFolder.EntryID & "'")
                        errorLine = 122
                        WriteToLog("SharedModules", "ChooseOutlookFolders", "Folder Path: " & OutlookFolder.FolderPath)
                        errorLine = 126
                        WriteToLog("SharedModules", "ChooseOutlookFolders", "IsSharepointFolder: " & CStr(OutlookFolder.IsSharePointFolder))
                        errorLine = 128
                        WriteToLog("SharedModules", "ChooseOutlookFolders", "Offline: " & CStr(m_nameSpace.Offline))


                        errorLine = 10
                        ' The node key is the EntryID, which later Find calls, NodeExists and the
                        ' AfterSelect and AfterCheck handlers read back through Name.
                        newNode = TreeView1.Nodes.Add(OutlookFolder.EntryID, OutlookFolder.Name)
                        errorLine = 132
                        ' Tag holds "level:StoreID", for example "1:S1". ExtractLevel and
                        ' ExtractStoreId split it at the first colon.
                        newNode.Tag = level & ":" & OutlookFolder.StoreID

                        'Add a image index to newly added node
                        If OutlookFolder.Name = "Personal Folders" Then
                            newNode.ImageKey = "PersonalFolders"
                        Else
                            newNode.ImageKey = "TopLevelFolders"
                        End If

                        'determine if OutlookFolder has subfolders, and if yes, recursively traverse the folder structure
                        If Not (OutlookFolder.Folders Is Nothing) Then
                            errorLine = 14
                            childFolders = OutlookFolder.Folders
                            GetFolderNames(childFolders, newNode)
                        End If
                    End If
                Else
                    errorLine = 15
                    On Error Resume Next
                    theEntryId = ""
                    theEntryId = OutlookFolder.EntryID
                    Err.Clear()
                    On Error GoTo L0
                    If theEntryId <> "" Then
                        WriteToLog("SharedModules", "ChooseOutlookFolders", "Adding child folder " & OutlookFolder.Name)
                        WriteToLog("SharedModules", "ChooseOutlookFolders", "'" & theEntryId & "'")
                        WriteToLog("SharedModules", "ChooseOutlookFolders", "Folder Path: " & OutlookFolder.FolderPath)
                        WriteToLog("SharedModules", "ChooseOutlookFolders", "IsSharepointFolder: " & CStr(OutlookFolder.IsSharePointFolder))
                        WriteToLog("SharedModules", "ChooseOutlookFolders", "Offline: " & CStr(m_nameSpace.Offline))
                    End If
                    errorLine = 16
                    ' NodeExists treats an empty EntryID as present, so an unreadable child is
                    ' never added. Folders already in the tree are skipped, which lets this method
                    ' be re-run on a partly loaded branch.
                    If (Not NodeExists(theEntryId)) Then
                        errorLine = 18
                        ' The parent is looked up again by its EntryID anywhere in the tree, and
                        ' the new node is added under the first match.
                        newNode = TreeView1.Nodes.Find(parent_Renamed.Name, True)(0).Nodes.Add("")
                        errorLine = 20
                        newNode.Name = theEntryId
                        newNode.Tag = level & ":" & OutlookFolder.StoreID

                        newNode.Text = OutlookFolder.Name

                        'Add a image index to newly added node
                        newNode.ImageKey = GetFolderImage(OutlookFolder)

                        If Not (OutlookFolder.Folders Is Nothing) Then
                            errorLine = 22
                            childFolders = OutlookFolder.Folders
                            GetFolderNames(childFolders, newNode)
                        End If
                    End If
                End If

            End If
            OutlookFolder = Nothing
        Next i


        OutlookFolder = Nothing

        level = level - 1
        System.Windows.Forms.Cursor.Current = Cursors.Default
        Exit Sub
L0:
        level = level - 1
        System.Windows.Forms.Cursor.Current = Cursors.Default
        Call YSUtil_MsgBox("Error occurred at line " & errorLine & ".  Reason: " & Err.Description, MsgBoxStyle.OkOnly,
                       "ChooseOutlookFolders.GetFolderNames")
        Err.Clear()
        ' This second message reads OutlookFolder.Name, which raises again if the failure happened
        ' before a folder was fetched.
        Call YSUtil_MsgBox("Error occurred regarding folder: " & OutlookFolder.Name, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.GetFolderNames")
    End Sub
    ''' <summary>
    ''' Returns True when any node anywhere in the tree has folderEntryId as its Name, True for an
    ''' empty id, and False for an empty tree.
    ''' </summary>
    Private Function NodeExists(ByRef folderEntryId As String) As Boolean
        On Error GoTo L0
        If folderEntryId = "" Then Return True
        Dim i As Integer
        Dim foundNode As TreeNode
        NodeExists = False
        Dim nodes() As TreeNode
        For i = 0 To TreeView1.Nodes.Count - 1
            foundNode = TreeView1.Nodes(i)
            If foundNode.Name = folderEntryId Then
                NodeExists = True
                foundNode = Nothing
                Exit For
            End If
            foundNode = Nothing
            nodes = Nothing
            ' Find with searchAllChildren searches the whole tree, not just the current root, so a
            ' match under any root is caught on the first pass.
            nodes = TreeView1.Nodes.Find(folderEntryId, True)
            If nodes.Length > 0 Then
                foundNode = nodes(0)
                If foundNode IsNot Nothing Then
                    NodeExists = True
                    foundNode = Nothing
                    Exit For
                End If
            End If
            foundNode = Nothing
        Next i
        Exit Function
L0:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.NodeExists")
        Return Nothing
    End Function
    ''' <summary>
    ''' In single-folder mode, selecting a node makes it the only entry in the list. In multi-folder
    ''' mode, selection does not change the list.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(ByVal sender As Object, e As TreeViewEventArgs) Handles TreeView1.AfterSelect
        Dim clickedNode As TreeNode = e.Node
        If m_singleFolderOnly Then
            Dim index As Integer
            ' Items are removed from the last index back to 1, so earlier indexes do not shift
            ' while removing.
            For index = m_folderList.Count To 1 Step -1
                m_folderList.Remove(index)
            Next index

            Dim theFolder As New CFolder
            theFolder.Name = clickedNode.Text
            theFolder.EntryId = clickedNode.Name
            theFolder.StoreId = ExtractStoreId(clickedNode.Tag)
            m_folderList.Add(theFolder, theFolder.EntryId & ":" & theFolder.StoreId)
        End If
    End Sub
    ''' <summary>
    ''' Expanding a node of level L raises m_masterLevel to L+2 and loads the children of each of
    ''' its child nodes. Each visible child can then show its own expand sign before it is opened.
    ''' </summary>
    Private Sub TreeView1_AfterExpand(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterExpand
        Dim Node As System.Windows.Forms.TreeNode = eventArgs.Node
        ' The flag is set while Sort runs, so any AfterExpand raised during sorting skips the
        ' loading.
        Static sorting As Boolean = False
        Dim childNode As TreeNode
        On Error GoTo L0


        If Not sorting Then
            ' For example, expanding a store (level 1) sets m_masterLevel to 3, so GetFolderNames
            ' adds the level-3 grandchildren below each level-2 child.
            m_masterLevel = CInt(ExtractLevel(CStr(Node.Tag))) + 2
            Dim OutlookFolder As Outlook.MAPIFolder = CType(m_nameSpace, Outlook._NameSpace).GetFolderFromID(Node.Name)
            If OutlookFolder.Folders.Count > 0 Then
                childNode = Node.FirstNode
                For i As Integer = 1 To OutlookFolder.Folders.Count
                    If childNode IsNot Nothing Then
                        ' Each child node is matched to an Outlook subfolder by display name.
                        ' Folders already in the tree are skipped by NodeExists.
                        Dim childSubfolders As Outlook.Folders = OutlookFolder.Folders(childNode.Text).Folders()
                        GetFolderNames(childSubfolders, childNode)
                        childNode = childNode.NextNode
                    End If
                Next
                sorting = True
                TreeView1.Sort()
                sorting = False
            End If
            OutlookFolder = Nothing
        End If
        Exit Sub

L0:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly,
                       "ChooseOutlookFolders.Expand")
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Records a tick or untick in a list. Without Ctrl, the folder is added to or removed from
    ''' m_folderList. With Ctrl held, it goes into the Ctrl-ticked list instead and the new state is
    ''' cascaded to all descendant nodes.
    ''' </summary>
    Private Sub TreeView1_AfterCheck(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterCheck
        Dim nde As System.Windows.Forms.TreeNode = eventArgs.Node
        ' checkDepth counts nested calls, so only the node the user actually ticked (depth 1) is
        ' recorded. Descendants ticked by the cascade only change on screen, because ShowIt
        ' expands the recorded branch itself.
        Static checkDepth As Integer
        Dim i As Integer
        Dim subNode As TreeNode
        On Error GoTo L0

        checkDepth = checkDepth + 1
        If nde.Checked Then

            'DESCRIPTION: Adds a subfolder to to treeviews's subfolders list collection.


            ' also need to add parent folders to main list
            If checkDepth = 1 Then
                ' Ctrl is read when the event is handled, so the same click can go to either list
                ' depending on the key state at that moment.
                If Control.ModifierKeys = Keys.Control Then
                    AddToSubfoldersWantedList(nde.Text, nde.Name, ExtractStoreId(nde.Tag))
                Else
                    AddToFolderList(nde.Text, nde.Name, ExtractStoreId(nde.Tag))
                End If
            End If
            If Control.ModifierKeys = Keys.Control Then
                'recursively loop through all the child nodes checking each node as we find it

                For i = 0 To nde.Nodes.Count - 1
                    subNode = nde.Nodes(i)
                    subNode.Checked = True
                    TreeView1_AfterCheck(TreeView1, New System.Windows.Forms.TreeViewEventArgs(subNode))
                    subNode = Nothing
                Next i
            End If
        Else
            ' DESCRIPTION:  Remove a subfolder from treeviews's subfolders list collection.

            If checkDepth = 1 Then
                If Control.ModifierKeys = Keys.Control Then
                    RemoveFromSubfoldersWantedList(nde.Text, nde.Name, ExtractStoreId(nde.Tag))
                Else
                    RemoveFromFolderList(nde.Text, nde.Name, ExtractStoreId(nde.Tag))
                End If
            End If
            If Control.ModifierKeys = Keys.Control Then
                'recursively loop through all the child nodes unchecking each node as we find it

                For i = 0 To nde.Nodes.Count - 1
                    subNode = nde.Nodes(i)
                    subNode.Checked = False
                    TreeView1_AfterCheck(TreeView1, New System.Windows.Forms.TreeViewEventArgs(subNode))
                    subNode = Nothing
                Next i
            End If
        End If
        checkDepth = checkDepth - 1
        Exit Sub
L0:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly,
                       "ChooseOutlookFolders.NodeCheck")
        checkDepth = checkDepth - 1
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Keys the entry "EntryId:StoreId" and ignores a folder that is already listed.
    ''' </summary>
    Private Sub AddToFolderList(ByVal folderName As String,
                                    ByVal folderEntryId As String,
                                    ByVal folderStoreId As String)
        Dim theFolder As New CFolder

        theFolder.Name = folderName
        theFolder.EntryId = folderEntryId
        theFolder.StoreId = folderStoreId

        If Not m_folderList.Contains(folderEntryId & ":" & folderStoreId) Then
            m_folderList.Add(theFolder, folderEntryId & ":" & folderStoreId)
        End If

    End Sub
    ''' <summary>
    ''' Does nothing when the key is absent, for example for a folder that was never ticked.
    ''' </summary>
    Private Sub RemoveFromFolderList(ByVal folderName As String,
                                        ByVal folderEntryId As String,
                                        ByVal folderStoreId As String)

        If m_folderList.Contains(folderEntryId & ":" & folderStoreId) Then
            m_folderList.Remove(folderEntryId & ":" & folderStoreId)
        End If

    End Sub
    ''' <summary>
    ''' Same keying and duplicate rule as AddToFolderList, applied to the Ctrl-ticked list.
    ''' </summary>
    Private Sub AddToSubfoldersWantedList(ByVal folderName As String,
                                        ByVal folderEntryId As String,
                                        ByVal folderStoreId As String)

        Dim theFolder As New CFolder

        theFolder.Name = folderName
        theFolder.EntryId = folderEntryId
        theFolder.StoreId = folderStoreId

        If Not m_subfoldersWantedList.Contains(folderEntryId & ":" & folderStoreId) Then
            m_subfoldersWantedList.Add(theFolder, folderEntryId & ":" & folderStoreId)
        End If


    End Sub
    Private Sub RemoveFromSubfoldersWantedList(ByVal folderName As String,
                                        ByVal folderEntryId As String,
                                        ByVal folderStoreId As String)


        If m_subfoldersWantedList.Contains(folderEntryId & ":" & folderStoreId) Then
            m_subfoldersWantedList.Remove(folderEntryId & ":" & folderStoreId)
        End If

    End Sub


    ''' <summary>
    ''' Returns the text before the first colon. For the Tag "2:S1", InStr gives 2 and Left(…, 1)
    ''' gives "2". A tag with no colon makes Left receive -1, which raises.
    ''' </summary>
    Private Function ExtractLevel(ByRef tag_Renamed As String) As String
        Dim separator As Integer
        separator = InStr(1, tag_Renamed, ":")
        Return Strings.Left(tag_Renamed, separator - 1)
    End Function

    ''' <summary>
    ''' Returns everything after the first colon, so colons later in the store id are kept. For
    ''' "2:S1", the length is 4 and the separator is at 2, so Right(…, 2) gives "S1". A tag with no
    ''' colon is returned whole.
    ''' </summary>
    Private Function ExtractStoreId(ByRef tag_Renamed As String) As String
        Dim separator As Integer
        separator = InStr(1, tag_Renamed, ":")
        Return Strings.Right(tag_Renamed, Len(tag_Renamed) - separator)
    End Function
    ''' <summary>
    ''' Depth-first check that every descendant of rootNode is ticked. It returns False at the first
    ''' unticked one and True for a node with no children.
    ''' </summary>
    Private Function AllChildrenChecked(ByRef rootNode As TreeNode) As Boolean
        On Error GoTo L0

        Dim childrenChecked As Boolean

        Dim subNode As TreeNode = rootNode.FirstNode
        childrenChecked = True
        While Not (subNode Is Nothing)
            If Not subNode.Checked Then
                AllChildrenChecked = False
                subNode = Nothing
                Exit Function
            End If

            ' A fully ticked child is only accepted once its own subtree also passes. The first
            ' subtree that fails ends the walk.
            childrenChecked = AllChildrenChecked(subNode)
            If childrenChecked Then
                subNode = subNode.NextNode
            Else
                subNode = Nothing
            End If

        End While

        Return childrenChecked
L0:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly,
                       "ChooseOutlookFolders.AllChildrenChecked")
        Return Nothing
    End Function
    ''' <summary>
    ''' Adds rootFolder, then each child, each unless already listed. Each grandchild is passed
    ''' back in here, so every folder below rootFolder ends up in the list once.
    ''' </summary>
    Private Sub EnumerateAllChildrenIntoList(ByRef rootFolder As Outlook.MAPIFolder)
        ' A folder met again through the recursion is not re-added, because of the key check.
        On Error GoTo L0
        Dim childOutlookFolder As Outlook.MAPIFolder
        Dim childFolders As Outlook.Folders
        Dim i As Integer

        Dim theFolder As New CFolder
        theFolder.Name = rootFolder.Name
        theFolder.EntryId = rootFolder.EntryID
        theFolder.StoreId = rootFolder.StoreID
        ' The root of each branch is listed too, so the Ctrl-ticked folder itself ends up in
        ' m_folderList.
        If Not m_folderList.Contains(theFolder.EntryId & ":" & theFolder.StoreId) Then m_folderList.Add(theFolder, theFolder.EntryId & ":" & theFolder.StoreId)
        theFolder = Nothing

        childFolders = rootFolder.Folders
        For i = 1 To childFolders.Count
            childOutlookFolder = childFolders.Item(i)


            theFolder = New CFolder
            theFolder.Name = childOutlookFolder.Name
            theFolder.EntryId = childOutlookFolder.EntryID
            theFolder.StoreId = childOutlookFolder.StoreID
            If Not m_folderList.Contains(theFolder.EntryId & ":" & theFolder.StoreId) Then m_folderList.Add(theFolder, theFolder.EntryId & ":" & theFolder.StoreId)
            theFolder = Nothing

            If Not (childOutlookFolder.Folders Is Nothing) Then
                Dim subchildOutlookFolder As Outlook.MAPIFolder
                Dim subchildFolders As Outlook.Folders
                Dim k As Integer
                subchildFolders = childOutlookFolder.Folders
                For k = 1 To subchildFolders.Count
                    subchildOutlookFolder = subchildFolders.Item(k)
                    ' Each grandchild becomes the root of a recursive call, which lists it and
                    ' then its own children and deeper levels.
                    EnumerateAllChildrenIntoList(subchildOutlookFolder)
                    subchildOutlookFolder = Nothing
                Next k
            End If

            childOutlookFolder = Nothing
        Next i
        Exit Sub
L0:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok,
                       "ChooseOutlookFolders.ExportNodeChildren.ExportChildren")
    End Sub
    ''' <summary>
    ''' Looks the folder up by EntryID alone first, then with the store id as well. Any error is
    ''' swallowed, and the result is Nothing when neither lookup succeeds.
    ''' </summary>
    Private Function GetOutlookFolder(ByRef EntryId As String, ByRef StoreId As String) As Outlook.MAPIFolder
        On Error Resume Next
        Dim myOutlookFolder As Outlook.MAPIFolder
        myOutlookFolder = CType(m_nameSpace, Outlook._NameSpace).GetFolderFromID(EntryId)
        If (myOutlookFolder Is Nothing) Then
            myOutlookFolder = CType(m_nameSpace, Outlook._NameSpace).GetFolderFromID(EntryId, StoreId)
        End If
        Err.Clear()
        GetOutlookFolder = myOutlookFolder
        myOutlookFolder = Nothing
    End Function
    ''' <summary>
    ''' Finds the child of startingFromNode whose text equals the path part at
    ''' lookForFolderNamesIndex, then recurses one part deeper. It returns the node that matches the
    ''' last part, or Nothing.
    ''' </summary>
    Private Function FetchNode(ByRef lookForFolderNames() As String,
                        ByRef lookForFolderNamesIndex As Integer,
                        ByRef startingFromNode As TreeNode) As TreeNode

        FetchNode = Nothing
        Dim subNode As TreeNode
        Dim myOutlookFolder As Outlook.MAPIFolder
        If startingFromNode Is Nothing Then Return Nothing
        subNode = startingFromNode.FirstNode
        Dim matchFound As Boolean = False
        While Not (subNode Is Nothing)
            If subNode.Text = lookForFolderNames(lookForFolderNamesIndex) Then  ' <=> pathParts(partIndex)
                If UBound(lookForFolderNames) = lookForFolderNamesIndex Then    ' Then partIndex = UBound(pathParts)
                    ' we've found the node
                    matchFound = True
                    FetchNode = subNode
                Else

                    ' does subNode have children do we need to populate before recursing so that all child nodes are available in FetchNode recursive calls
                    If subNode.GetNodeCount(False) = 0 Then
                        ' A matching node with no loaded children is filled from Outlook first, so
                        ' the recursive search has child nodes to compare against.
                        Dim nodeEntryId As String
                        Dim nodeStoreId As String
                        Dim savedMasterLevel As Integer
                        nodeEntryId = subNode.Name
                        nodeStoreId = ExtractStoreId(CStr(subNode.Tag))
                        myOutlookFolder = GetOutlookFolder(nodeEntryId, nodeStoreId)
                        If (myOutlookFolder IsNot Nothing) Then
                            If myOutlookFolder.Folders.Count > 0 Then
                                savedMasterLevel = m_masterLevel  ' save masterLevel so that we can restore it
                                ' Setting the limit to the node's level + 1 makes GetFolderNames
                                ' load exactly one level below it. The previous limit is restored
                                ' afterwards, so lazy loading on expand is not changed.
                                m_masterLevel = ExtractLevel(CStr(subNode.Tag)) + 1
                                GetFolderNames(myOutlookFolder.Folders, subNode)
                                m_masterLevel = savedMasterLevel  ' restore masterLevel
                            End If
                        End If
                        myOutlookFolder = Nothing
                    End If

                    ' we know this node returned true on lookForFolderNames(lookForFolderNamesIndex - 1)


                    ' need to look in subFolders for next node
                    FetchNode = FetchNode(lookForFolderNames, lookForFolderNamesIndex + 1, subNode)
                End If
            End If

            ' The loop stops at the first sibling whose subtree produces a match, and otherwise
            ' moves on to the next sibling.
            If FetchNode Is Nothing Then
                subNode = subNode.NextNode
            Else
                subNode = Nothing
            End If
        End While
    End Function
#End Region
#Region "Imagelist"
    ''' <summary>
    ''' Loads the icons once per form, keyed by the names that GetFolderNames and GetFolderImage
    ''' assign. A missing bitmap makes FromFile raise, and with no error handler here the exception
    ''' goes back to ShowIt.
    ''' </summary>
    Private Sub LoadImageList()
        ImageList1.ImageSize = New System.Drawing.Size(19, 20)
        Dim toolbarsFolder As String
        Dim olVersionString As String = "OL2003"
        ' The name prefix is appended without a separator, so each file is read from
        ' images\Toolbars under the application folder. For example, "OL2003-Inbox.bmp".
        toolbarsFolder = IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "Toolbars", olVersionString)

        'just so we have them in the list
        ImageList1.Images.Add("MailItems", Image.FromFile(toolbarsFolder & "-Inbox.bmp"))
        ImageList1.Images.Add("PostItems", Image.FromFile(toolbarsFolder & "-Subfolders.bmp"))
        ImageList1.Images.Add("CalendarItems", Image.FromFile(toolbarsFolder & "-Calendar.bmp"))
        ImageList1.Images.Add("ContactItems", Image.FromFile(toolbarsFolder & "-Contacts.bmp"))
        ImageList1.Images.Add("DeletedItems", Image.FromFile(toolbarsFolder & "-DeletedItems.bmp"))
        ImageList1.Images.Add("Inbox", Image.FromFile(toolbarsFolder & "-Inbox.bmp"))
        ImageList1.Images.Add("Drafts", Image.FromFile(toolbarsFolder & "-Drafts.bmp"))
        ImageList1.Images.Add("JournalItems", Image.FromFile(toolbarsFolder & "-Journal.bmp"))
        ImageList1.Images.Add("JunkEmail", Image.FromFile(toolbarsFolder & "-JunkEmail.bmp"))
        ImageList1.Images.Add("NoteItems", Image.FromFile(toolbarsFolder & "-Notes.bmp"))
        ImageList1.Images.Add("Outbox", Image.FromFile(toolbarsFolder & "-Outbox.bmp"))
        ImageList1.Images.Add("PersonalFolders", Image.FromFile(toolbarsFolder & "-PersonalFolders.bmp"))
        ImageList1.Images.Add("SentItems", Image.FromFile(toolbarsFolder & "-SentItems.bmp"))
        ImageList1.Images.Add("Subfolders", Image.FromFile(toolbarsFolder & "-SubFolders.bmp"))
        ImageList1.Images.Add("TaskItems", Image.FromFile(toolbarsFolder & "-Tasks.bmp"))
        ImageList1.Images.Add("TopLevelFolders", Image.FromFile(toolbarsFolder & "-TopLevelFolders.bmp"))

        m_imageListLoaded = True
    End Sub

    ''' <summary>
    ''' Chooses an image key first by the English names of the well-known folders, then by the
    ''' folder's default item type. Mail, post and unrecognised folders all get "Subfolders".
    ''' </summary>
    Private Function GetFolderImage(ByRef olFolder As Outlook.MAPIFolder) As String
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

        ElseIf olFolder.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem Then
            Return "CalendarItems"

        ElseIf olFolder.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olContactItem Then
            Return "ContactItems"

        ElseIf olFolder.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olDistributionListItem Then
            Return "ContactItems"

        ElseIf olFolder.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olJournalItem Then
            Return "JournalItems"

        ElseIf olFolder.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olMailItem Then
            Return "Subfolders"

        ElseIf olFolder.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olNoteItem Then
            Return "NoteItems"

        ElseIf olFolder.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olPostItem Then
            Return "Subfolders"

        ElseIf olFolder.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem Then
            Return "TaskItems"

        Else
            Return "Subfolders"
        End If
    End Function
#End Region
    ''' <summary>
    ''' Unticks every listed folder that can be found in the tree, and each untick raises
    ''' AfterCheck, which removes that entry from m_folderList. This works only when Ctrl is not
    ''' held, because with Ctrl the entries would go to the other list.
    ''' </summary>
    Private Sub cmdClear_Click(sender As Object, e As EventArgs) Handles cmdClear.Click
        On Error GoTo L0

        Dim index As Integer
        Dim myTreeNode As TreeNode
        Dim theFolder As CFolder
        Dim myOutlookFolder As Outlook.Folder

        ' The loop runs backwards because each untick can remove the current entry, which would
        ' shift later indexes.
        For index = m_folderList.Count To 1 Step -1
            theFolder = m_folderList(index)
            If Not theFolder Is Nothing Then
                myOutlookFolder = CType(m_nameSpace, Outlook._NameSpace).GetFolderFromID(theFolder.EntryId, theFolder.StoreId)
                If Not myOutlookFolder Is Nothing Then
                    myTreeNode = WalkTheNodes(myOutlookFolder.FolderPath)
                    If Not myTreeNode Is Nothing Then
                        ' A folder whose node is not in the tree is not unticked, so its entry
                        ' stays in the list.
                        myTreeNode.Checked = False
                    End If
                    myTreeNode = Nothing
                End If
                myOutlookFolder = Nothing
            End If
            theFolder = Nothing
        Next index
        ' Ctrl-ticked folders are forgotten too, and their branches unticked.
        For Each theFolder In m_subfoldersWantedList
            myOutlookFolder = GetOutlookFolder(theFolder.EntryId, theFolder.StoreId)
            If Not myOutlookFolder Is Nothing Then myTreeNode = WalkTheNodes(myOutlookFolder.FolderPath)
            If Not myTreeNode Is Nothing Then UncheckNodeAndChildren(myTreeNode)
            myTreeNode = Nothing
        Next
        ' The Ctrl-ticked list is replaced, not cleared, after its branches have been unticked.
        m_subfoldersWantedList = New Collection
        Exit Sub
L0:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly,
                       m_section & ".ClearAll")
    End Sub
    ''' <summary>
    ''' Unticks the node and its whole subtree. Each change raises AfterCheck for that node.
    ''' </summary>
    Private Sub UncheckNodeAndChildren(ByVal theNode As TreeNode)
        theNode.Checked = False
        For Each childNode As TreeNode In theNode.Nodes
            UncheckNodeAndChildren(childNode)
        Next
    End Sub
End Class
