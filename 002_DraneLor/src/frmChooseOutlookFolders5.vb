' Lets the user pick one or several Outlook folders and hands the choice back as a Collection of
' CFolder objects through the FoldersChosen event. A caller sets Application, then MainLabel,
' SingleFolderOnly and optionally folderList, and calls ShowIt. ShowIt either hands off to
' Redemption's own folder dialog in NativePickFolder, when the UseNativeOutlookPickFolders setting
' is nonzero, or fills TreeView1 with every store's folders read through an RDOSession and shows
' this form modally. The tree loads lazily: a node with subfolders gets a placeholder child, and
' TreeView1_AfterExpand swaps it for the real children through GetFolderNames. Checking or
' selecting nodes edits m_folderList and m_subfoldersWantedList, and on OK or Cancel
' PrepareFolderlist turns them into the final list before the event is raised; the m_initializing
' flag, cleared by a one-shot Timer1 tick, mutes the check and select handlers while the form or
' dialog is being set up.
Imports System.Windows.Forms
Imports Redemption
Imports ADODB

' This form contains the user's choice of Outlook folders (used, for example, to select folders
' from which send data should be retrieved).  This version can also use the native Outlook folder
' picking dialog.
'
' 12/13/2016 Use new structure to a form-centric class.

Public Class frmChooseOutlookFolders5

  ' This uses the Redemption interfaces.
    Private Const m_friendlyName As String = "Elneto Software"
    ''' <summary>
    ''' Section name used by the GetSetting and SaveSetting calls here other than the MRU list, so
    ''' the saved window geometry, the native-picker switch and the cache-flush flag all live under
    ''' this one section; the language strings are also loaded under it.
    ''' </summary>
    Private Const m_engineSection As String = "ElnetoSoftware"

    ''' <summary>
    ''' Text of the placeholder child that marks a node whose subfolders are not loaded yet. ShowIt
    ''' replaces it with a localized string. AfterExpand and FindRecursive recognise a placeholder
    ''' only by comparing node text with this field, so it must hold the same value when a
    ''' placeholder is created and when it is tested.
    ''' </summary>
    Private m_expandingSubfoldersText As String = "Expanding Subfolders..."
    ''' <summary>
    ''' Raised by cmdOk_Click and cmdCancel_Click after PrepareFolderlist has run, and by ShowIt
    ''' after the native picker returns, so a handler receives the finished list; after this form's
    ''' Cancel button that list is empty.
    ''' </summary>
    Public Event FoldersChosen(ByRef foldersSelected As Collection)

    ''' <summary>
    ''' Non-Nothing only while NativePickFolder runs; WithEvents wires OnBeforeClose and
    ''' OnSelectFolder, which read and write the dialog's properties while it is open.
    ''' </summary>
    Private WithEvents m_pickFoldersDialog As RDOSelectFoldersDialog

    ''' <summary>
    ''' Set by the Application property; its MAPIOBJECT is handed to each RDOSession created here,
    ''' so Application must be set before ShowIt.
    ''' </summary>
    Private m_nameSpace As Microsoft.Office.Interop.Outlook.NameSpace
    ''' <summary>
    ''' Created anew by ShowIt or NativePickFolder and used by every folder lookup here;
    ''' GetRDOFolder suppresses the error if it is still unset and returns Nothing.
    ''' </summary>
    Private m_rdoSession As RDOSession   'Redemption session
    ''' <summary>
    ''' Node that the New Folder button creates under; kept by AfterSelect and AfterExpand, and set
    ''' to the default Inbox node by ShowIt when nothing was preselected.
    ''' </summary>
    Private m_node As System.Windows.Forms.TreeNode         'The current node
    Private m_parent As System.Windows.Forms.TreeNode    'The parent of that node

    'Default folder variables
    Private m_defaultInboxNode As System.Windows.Forms.TreeNode
    ''' <summary>
    ''' The default Inbox name, path and IDs are fetched once by ShowIt while the name is empty and
    ''' reused on later calls. GetFolderNames matches each added row against the entry and store IDs
    ''' to set m_defaultInboxNode, and ShowIt finds that node by path if loading did not; a cache
    ''' flush clears the node because the tree it pointed into is removed.
    ''' </summary>
    Private m_defaultInboxEntryId As String
    Private m_defaultInboxStoreId As String
    Private m_defaultInboxFullPath As String
    Private m_defaultInboxName As String
    Private m_defaultContactsName As String
    Private m_defaultContactsEntryId As String
    Private m_defaultContactsStoreId As String
    ''' <summary>
    ''' The Outbox, Drafts, Conflicts, Sync Issues and Journal fields below are filled lazily by
    ''' IsInvalidFolder the first time each is needed, with an empty name as the signal, and kept
    ''' for the life of the form.
    ''' </summary>
    Private m_defaultOutboxFolderName As String
    Private m_defaultOutboxEntryId As String
    Private m_defaultOutboxStoreId As String

    'The index that may be in the title bar if there are dupe names
    Private m_folderIndex As Integer
    Private m_defaultDraftsFolderName As String
    Private m_defaultDraftsEntryId As String
    Private m_defaultDraftsStoreId As String
    Private m_defaultConflictsFolderName As String
    Private m_defaultConflictsEntryId As String
    Private m_defaultConflictsStoreId As String
    Private m_defaultSyncIssuesFolderName As String
    Private m_defaultSyncIssuesEntryId As String
    Private m_defaultSyncIssuesStoreId As String
    Private m_defaultJournalFolderName As String
    Private m_defaultJournalEntryId As String
    Private m_defaultJournalStoreId As String

    ''' <summary>
    ''' Working and result list of CFolder objects. Entries added through AddToFolderList or
    ''' EnumerateAllChildrenIntoList carry the key "entryId:storeId" used for duplicate tests and
    ''' removal; entries built by NativePickFolder and by PrepareFolderlist's single-folder and
    ''' deleted-items branches carry no key.
    ''' </summary>
    Private m_folderList As Collection

    ''' <summary>
    ''' FolderPath strings, each with its leading "\\", for the folders in m_folderList; rebuilt by
    ''' CreateFolderListFullPaths on each ShowIt, and GetFolderNames checks a new node when its path
    ''' is in here.
    ''' </summary>
    Private m_folderListFullPaths As Collection
    ''' <summary>
    ''' Folders the user checked with Ctrl held; PrepareFolderlist expands each into itself plus all
    ''' its MAPI descendants. Created fresh by ShowIt in multi-folder mode and by cmdClear_Click.
    ''' </summary>
    Private m_subfoldersWantedList As Collection
    ''' <summary>
    ''' Chooses between plain selection, with no checkboxes and BeforeSelect doing the validation,
    ''' and checkbox mode; ShowIt and NativePickFolder both read it.
    ''' </summary>
    Private m_singleFolderOnly As Boolean
    ''' <summary>
    ''' Shown in lblMain and as the native dialog's label text.
    ''' </summary>
    Private m_mainLabel As String

    'Exportimport will check this to see if they need to 
    'get the rest of the info for the folder
    Private m_cancelled As Boolean 'Whether the user cancelled or not
    ''' <summary>
    ''' m_deleted, m_pickedMRU and m_pickedSelectedFolder are reset by ShowIt and tested first by
    ''' PrepareFolderlist: m_deleted replaces the list with the default Deleted Items folder, and
    ''' the other two leave the list untouched.
    ''' </summary>
    Private m_deleted As Boolean

    'Exportimport and exportcalendar will check this to see if the user chose  this folder instead of the 
    'deleted folder
    Private m_pickedMRU As Boolean

    'Exportimport and exportcalendar will check this to see if the user manually created a shared folder, 
    'and it has no name yet
    Private m_pickedSelectedFolder As Boolean
    ''' <summary>
    ''' Reset to False at the start of each ShowIt and read through ErrorOccurred.
    ''' </summary>
    Private m_errorOccurred As Boolean

    ''' <summary>
    ''' First two characters of the Outlook Version string, kept by the Application setter.
    ''' </summary>
    Private m_olVersion As String
    ''' <summary>
    ''' Guards LoadImageList so the images are added once per form instance; OK and Cancel only hide
    ''' the form, so the list survives between ShowIt calls.
    ''' </summary>
    Private m_imageListLoaded As Boolean

    ''' <summary>
    ''' Full path, with leading "\\", of the folder picked in single-folder mode; PrepareFolderlist
    ''' sets it and the next ShowIt scrolls that node into view.
    ''' </summary>
    Private m_lastFolderChosen As String

    'Imports and exports check this to see if they can create a new folder instead of existing one
    Private m_keepGoing As Boolean

    Private m_recordset As Recordset

    ''' <summary>
    ''' While True, BeforeCheck, BeforeSelect, AfterCheck and OnSelectFolder return at once, so
    ''' programmatic checks and preselection neither edit the lists nor pop validation boxes. Set by
    ''' ShowIt, NativePickFolder and cmdClear_Click; cleared by Timer1_Tick, by the end of
    ''' cmdClear_Click and by the error handlers of those three.
    ''' </summary>
    Private m_initializing As Boolean

    ''' <summary>
    ''' Loaded by ShowIt and looked up by number through YSUtil_GetHelpForControl; NativePickFolder
    ''' and cmdNewFolder_Click depend on ShowIt having loaded it first.
    ''' </summary>
    Private m_langStrings As Dictionary(Of String, String)

    ''' <summary>
    ''' Set by GetFolderNames when it checks a node and reveals it, so ShowIt skips ExpandToFolder
    ''' because a listed folder is already on screen. Reset before loading in each ShowIt.
    ''' </summary>
    Private m_ensureVisibleCalled As Boolean

    WriteOnly Property MainLabel() As String
        Set(ByVal Value As String)
            m_mainLabel = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the first two characters of Version are kept, so a version whose major number has one
    ''' digit keeps its dot as well. The MAPI namespace taken here is what ShowIt and
    ''' NativePickFolder attach their RDOSession to.
    ''' </summary>
    WriteOnly Property Application() As Microsoft.Office.Interop.Outlook.Application
        Set(ByVal Value As Microsoft.Office.Interop.Outlook.Application)
            'outlook version
            m_olVersion = Value.Version
            m_olVersion = Microsoft.VisualBasic.Left(m_olVersion, 2)

            m_nameSpace = Nothing
            m_nameSpace = Value.GetNamespace("MAPI")
        End Set
    End Property

    Property LastFolderChosen() As String
    Get
        LastFolderChosen = m_lastFolderChosen
    End Get
    Set(ByVal Value As String)
        m_lastFolderChosen = Value
    End Set
    End Property

    ReadOnly Property ErrorOccurred() As Boolean
    Get
        ErrorOccurred = m_errorOccurred

    End Get
    End Property

    ''' <summary>
    ''' Reading returns the live collection itself, so the caller sees later edits. Writing rebuilds
    ''' the list entry by entry through AddToFolderList, which converts each ID to its long-term
    ''' form when it can, keys it "entryId:storeId" and drops repeats; the caller's collection is
    ''' not kept.
    ''' </summary>
    Property folderList() As Collection
    Get
        folderList = Me.m_folderList
    End Get
    Set(ByVal Value As Collection)

        Dim newCollection As Collection
        Dim loopCount As Integer
        Dim objFolder As CFolder

        'Clear the old collection
        m_folderList = Nothing
        m_folderList = New Collection
        newCollection = Value

        For loopCount = 1 To newCollection.Count
            objFolder = newCollection.Item(loopCount)
            ' If no RDOSession exists yet, GetRDOFolder returns Nothing inside GetLongTermEntryId
            ' and each ID is stored as passed in.
            AddToFolderList(((objFolder.Name)), ((objFolder.EntryId)), ((objFolder.StoreId)))
        Next

        'Clean up
        Value = Nothing
        newCollection = Nothing
    End Set
    End Property

    Property SingleFolderOnly() As Boolean
    Get
        SingleFolderOnly = m_singleFolderOnly
    End Get
    Set(ByVal Value As Boolean)
        m_singleFolderOnly = Value
    End Set
    End Property

    ''' <summary>
    ''' Hiding ends the modal ShowDialog in ShowIt while keeping the form, its tree and its cached
    ''' IDs for the next ShowIt.
    ''' </summary>
    Public Sub HideIt()
        Hide()
    End Sub

    ''' <summary>
    ''' Drops the COM and collection references held between calls; the tree nodes and cached
    ''' default-folder IDs stay. m_nameSpace is set again only by the Application setter, so
    ''' Application must be assigned before another ShowIt.
    ''' </summary>
    Public Sub Terminate()
        m_subfoldersWantedList = Nothing
        m_recordset = Nothing
        m_defaultInboxNode = Nothing
        m_nameSpace = Nothing
        m_node = Nothing
        m_parent = Nothing
        m_folderList = Nothing
        m_rdoSession = Nothing
    End Sub

    ''' <summary>
    ''' Shows Redemption's folder-selection dialog instead of this form and returns True only when
    ''' the user confirmed it. On confirm m_folderList is replaced by the chosen folders; otherwise
    ''' it is left as it was. Saved window geometry and the current m_folderList are applied to the
    ''' dialog before it opens.
    ''' </summary>
    Private Function NativePickFolder() As Boolean
        On Error GoTo PROC_ERR

        NativePickFolder = False

        ' Mutes OnSelectFolder while the dialog is set up and preselected; Timer1_Tick clears it
        ' 100 ms after the timer is started below.
        m_initializing = True

        Dim myRDOFolder2 As RDOFolder2
        Dim retVal As Boolean
        Dim myFolder As CFolder
        Dim selectedEntryId As String
        Dim selectedStoreId As String
        Dim myLocation As Integer
        Dim I As Integer

        ' Create folder picker 
        m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        m_rdoSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT
        m_pickFoldersDialog = m_rdoSession.GetSelectFoldersDialog

        ' Allow dialog resizing (click on right bottom corner and expand).
        m_pickFoldersDialog.AllowSizing = True
        m_pickFoldersDialog.Caption = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 218)
        m_pickFoldersDialog.LabelCaption = m_mainLabel

        ' Show the new button on the form 
        m_pickFoldersDialog.NewCaption = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 222)
        m_pickFoldersDialog.ShowNewButton = True

        ' Enable display of parent folders 
        m_pickFoldersDialog.ShowParentFolders = True

        ' Show public folders. 
        m_pickFoldersDialog.ShowPublicFolders = True

        ' set the top (if saved)
        myLocation = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersTop", 0)
        WriteToLog("Setting location and size of folders window (top): " & myLocation, vbOKOnly, "frmChooseOutlookFolders5.NativePickFolder")
        ' Zero is the GetSetting default and means nothing was saved, so the dialog keeps its own
        ' placement. The same four keys are written by OnBeforeClose and by cmdOk_Click, so both
        ' pickers share one saved geometry.
        If myLocation <> 0 Then
            m_pickFoldersDialog.Top = myLocation
        End If

        ' set the left (if saved)
        myLocation = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersLeft", 0)
        WriteToLog("Setting location and size of folders window (left): " & myLocation, vbOKOnly, "frmChooseOutlookFolders5.NativePickFolder")
        If myLocation <> 0 Then
            m_pickFoldersDialog.Left = myLocation
        End If

        ' set the height (if saved)
        myLocation = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersHeight", 0)
        WriteToLog("Setting location and size of folders window (height): " & myLocation, vbOKOnly, "frmChooseOutlookFolders5.NativePickFolder")
        If myLocation <> 0 Then
            m_pickFoldersDialog.Height = myLocation
        End If

        ' set the width (if saved)
        myLocation = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersWidth", 0)
        WriteToLog("Setting location and size of folders window (width): " & myLocation, vbOKOnly, "frmChooseOutlookFolders5.NativePickFolder")
        If myLocation <> 0 Then
            m_pickFoldersDialog.Width = myLocation
        End If

        myRDOFolder2 = Nothing

        ' In single mode only the first entry of m_folderList is preselected, through
        ' SelectedFolder; in multi mode every entry is passed by ID through SelectedEntryIds.
        If m_singleFolderOnly Then
            m_pickFoldersDialog.AllowMultipleSelection = False

            If Not m_folderList Is Nothing Then
                If m_folderList.Count > 0 Then
                    myFolder = m_folderList.Item(1)
                    selectedEntryId = myFolder.EntryId
                    selectedStoreId = myFolder.StoreId

                    ' The entry ID "Uninitialized" marks a folder known only by name; only "Inbox"
                    ' and "Contacts" can be resolved, to the session's default folders, and any
                    ' other name gets a message and no preselection.
                    If selectedEntryId = "Uninitialized" Then
                        If myFolder.Name = "Inbox" Then
                            myRDOFolder2 = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                        Else
                            If myFolder.Name = "Contacts" Then
                                myRDOFolder2 = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
                            Else
                                YSUtil_MsgBox("Error occurred trying to fetch IDs of folder '" & myFolder.Name & "'.  Reason: " & Err.Description, , m_section & "..NativePickFolder")
                            End If
                        End If
                    Else
                        ' A lookup failure must not abort the dialog, so errors are ignored here
                        ' and a failed lookup just leaves myRDOFolder2 as Nothing, which is logged
                        ' below. An empty StoreId uses the one-argument overload.
                        On Error Resume Next


                        If selectedStoreId = "" Then
                            myRDOFolder2 = m_rdoSession.GetFolderFromID(selectedEntryId)
                        Else
                            myRDOFolder2 = m_rdoSession.GetFolderFromID(selectedEntryId, selectedStoreId)
                        End If

                        Err.Clear()

                        On Error GoTo PROC_ERR
                    End If


                    If Not (myRDOFolder2 Is Nothing) Then
                        ' pre-select the folder or multi-folder here
                        m_pickFoldersDialog.SelectedFolder = myRDOFolder2
                    Else
                        WriteToLog("Error occurred pre-selecting folder '" & myFolder.Name & "'...continuing", vbOKCancel, "NativePickFolder")
                    End If
                End If
            End If
        Else
            m_pickFoldersDialog.AllowMultipleSelection = True

            If Not m_folderList Is Nothing Then
                If m_folderList.Count > 0 Then
                    For I = 1 To m_folderList.Count
                        myFolder = m_folderList.Item(I)
                        selectedEntryId = myFolder.EntryId

                        If selectedEntryId = "Uninitialized" Then
                            ' We don't have the EntryID, this is OK, find the folder
                            ' through default folder ID, e.g.
                            If myFolder.Name = "Inbox" Then
                                myRDOFolder2 = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                                selectedEntryId = myRDOFolder2.EntryID
                            Else
                                If myFolder.Name = "Contacts" Then
                                    myRDOFolder2 = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
                                    selectedEntryId = myRDOFolder2.EntryID
                                Else
                                    YSUtil_MsgBox("Error occurred trying to fetch IDs of folder '" & myFolder.Name & "'.  Reason: " & Err.Description, , m_section & "...NativePickFolder")
                                End If
                            End If
                            ' Only the ID is needed in multi mode, so the resolved folder object
                            ' is dropped once its EntryID has been copied out.
                            myRDOFolder2 = Nothing
                        End If

                        ' An entry whose ID is empty is logged and left out of the preselection.
                        If selectedEntryId <> "" Then
                            ' add the folder to the pick folders dialog selected entry id list.
                            ' pre-select the folder or multi-folder here
                            m_pickFoldersDialog.SelectedEntryIds.Add(selectedEntryId)
                        Else
                            WriteToLog("Error occurred pre-selecting multi-folder '" & myFolder.Name & "'", vbOKCancel, "NativePickFolder")
                        End If

                        myFolder = Nothing
                    Next I
                End If
            End If
        End If

        ' The timer is started before the modal Display call so that its tick clears
        ' m_initializing while the dialog is open, after the preselection events have passed.
        Timer1.Interval = 100
        Timer1.Start()
        WriteToLog("Showing folders window", vbOKOnly, "frmChooseOutlookFolders5.NativePickFolder")
        ' Blocks until the dialog closes; True means the user confirmed a choice.
        retVal = m_pickFoldersDialog.Display()
        WriteToLog("Back from showing folders window", vbOKOnly, "frmChooseOutlookFolders5.NativePickFolder")

        If retVal Then
            ' AllowMultipleSelection was set from m_singleFolderOnly above, so reading it back
            ' picks the branch that matches the mode.
            If Not m_pickFoldersDialog.AllowMultipleSelection Then
                m_folderList = Nothing
                m_folderList = New Collection

                myRDOFolder2 = m_pickFoldersDialog.SelectedFolder
                myFolder = New CFolder
                myFolder.Name = myRDOFolder2.Name
                myFolder.EntryId = myRDOFolder2.EntryID
                myFolder.StoreId = myRDOFolder2.StoreID
                m_folderList.Add(Item:=myFolder)
                myFolder = Nothing

                myRDOFolder2 = Nothing
            Else
                m_folderList = Nothing
                m_folderList = New Collection

                ' Each selected ID is reopened to get its name and store ID; IDs that no longer
                ' open are dropped from the result.
                For I = 1 To m_pickFoldersDialog.SelectedEntryIds.Count
                    selectedEntryId = m_pickFoldersDialog.SelectedEntryIds.Item(I)

                    ' This part creates the collection of items selected
                    myRDOFolder2 = m_rdoSession.GetFolderFromID(selectedEntryId)

                    If Not (myRDOFolder2 Is Nothing) Then
                        myFolder = New CFolder
                        myFolder.Name = myRDOFolder2.Name
                        myFolder.EntryId = myRDOFolder2.EntryID
                        myFolder.StoreId = myRDOFolder2.StoreID
                        m_folderList.Add(Item:=myFolder)
                        myFolder = Nothing
                    End If

                    myRDOFolder2 = Nothing
                Next I
            End If

            NativePickFolder = True
        End If

        WriteToLog("Setting folders window to nothing", vbOKOnly, "frmChooseOutlookFolders5.NativePickFolder")

        ' The dialog is released here, which is why its geometry is saved in OnBeforeClose while
        ' it is still open.
        m_pickFoldersDialog = Nothing

        Exit Function

' Any error above lands here with the result still False, and m_initializing is cleared because
' the timer may not have been started.
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".NativePickFolder")
        m_initializing = False
    End Function

    ''' <summary>
    ''' Runs as the native dialog closes and stores its geometry under the keys NativePickFolder
    ''' reads at the next opening and ShowIt reads for this form.
    ''' </summary>
    Private Sub m_pickFoldersDialog_OnBeforeClose(ByRef Cancel As Boolean) Handles m_pickFoldersDialog.OnBeforeClose
    SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersTop", m_pickFoldersDialog.Top)
    SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersLeft", m_pickFoldersDialog.Left)
    SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersHeight", m_pickFoldersDialog.Height)
    SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersWidth", m_pickFoldersDialog.Width)

    WriteToLog("Set location and size (top): " & m_pickFoldersDialog.Top, vbOKOnly, "frmChooseOutlookFolders5.OnBeforeClose")
    WriteToLog("Set location and size (left): " & m_pickFoldersDialog.Left, vbOKOnly, "frmChooseOutlookFolders5.OnBeforeClose")
    WriteToLog("Set location and size (height): " & m_pickFoldersDialog.Height, vbOKOnly, "frmChooseOutlookFolders5.OnBeforeClose")
    WriteToLog("Set location and size (width): " & m_pickFoldersDialog.Width, vbOKOnly, "frmChooseOutlookFolders5.OnBeforeClose")

End Sub


 ''' <summary>
 ''' Decides whether the native dialog's OK button is enabled for the folder the user moves to, and
 ''' leaves EnableOkButton untouched during preselection. Root and search folders and store top
 ''' folders get their own messages; everything else goes through IsInvalidFolder, which repeats
 ''' those checks and adds the Outbox block and the Yes/No prompts for the other special folders.
 ''' </summary>
 Private Sub m_pickFoldersDialog_OnSelectFolder(Folder As RDOFolder, ByRef EnableOkButton As Boolean) Handles m_pickFoldersDialog.OnSelectFolder
    On Error GoTo PROC_ERR
    If m_initializing = True Then
        Exit Sub
    End If
        'This disables the root folder and enables all other folders. This must be set in this event.
        If (Folder.FolderKind = rdoFolderKind.fkRoot) Then
            MsgBox("Root mailbox folders cannot be selected.  Please choose another folder.", vbOKOnly, "Choose Folders")
            EnableOkButton = False
            Exit Sub
        End If

        If (Folder.FolderKind = rdoFolderKind.fkSearch) Then
            MsgBox("Search folders cannot be selected.  Please choose another folder.", vbOKOnly, "Choose Folders")
            EnableOkButton = False
            Exit Sub
        End If

        Dim oRDOFolder As RDOFolder2 = Folder
        Dim olFolderFullpath As String = oRDOFolder.FolderPath
        ' Replace removes every "\\" pair, so "\\Mailbox" becomes "Mailbox" and "\\Mailbox\Inbox"
        ' becomes "Mailbox\Inbox"; only the first is left with no backslash, which is how a
        ' store's top folder is recognised.
        olFolderFullpath = olFolderFullpath.Replace("\\", "")

        WriteToLog("Checking folder validity for " & olFolderFullpath, vbOKOnly, _
            "frmChooseOutlookFolders5.OnSelectFolder")

        If olFolderFullpath.Contains("\") = False Then
            MsgBox("Root folders cannot be selected.  Please choose another folder.", vbOKOnly, "Choose Folders")
            EnableOkButton = False
            Exit Sub
        End If

        'If the folder is not valid, disable the ok button, and exit sub
        If (IsInvalidFolder(Folder) = True) Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", vbOKOnly, "Choose Folders")
            EnableOkButton = False
            Exit Sub
        End If

        'If we made it this far, the ok button should be enabled
        EnableOkButton = True

    Exit Sub

' An error leaves EnableOkButton unchanged by this handler after reporting the reason.
PROC_ERR:
    YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , m_section & ".m_pickFoldersDialog_OnSelectFolder")
        Exit Sub

 End Sub


    ''' <summary>
    ''' Converts twips, 1440 per inch, to pixels at the form's horizontal DPI and rounds to Integer.
    ''' ShowIt passes 350: at 96 DPI that is 350 × 96 / 1440 = 23.33, stored as 23; at 120 DPI it is
    ''' 29.17, stored as 29.
    ''' </summary>
    Private Function TwipsToPixelsX(Twips As Integer) As Integer
        On Error GoTo PROC_ERR
        Dim pixels As Integer = 0
        Dim localGraphics As Graphics = CreateGraphics()

        pixels = Twips * localGraphics.DpiX / 1440

        localGraphics.Dispose()

        Return pixels
PROC_ERR:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".TwipsToPixelsX")
        YSUtil_MsgBox("Twips: " & Twips, MsgBoxResult.Ok, m_section & ".TwipsToPixelsX")
        Exit Function

    End Function

    ''' <summary>
    ''' PrepareFolderlist must run before RaiseEvent so handlers get the finished list. The form's
    ''' geometry is saved under the same keys that ShowIt and NativePickFolder read, so this form
    ''' and the native dialog reopen in the same place.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        m_cancelled = False
        m_keepGoing = False
        PrepareFolderlist()
        RaiseEvent FoldersChosen(m_folderList)

        ' Save last location
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersTop", Top)
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersLeft", Left)
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersHeight", Height)
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersWidth", Width)

        HideIt()
    End Sub

    ''' <summary>
    ''' Still runs PrepareFolderlist and raises FoldersChosen; with m_cancelled set and none of the
    ''' deleted or MRU flags set, the list handed over is empty. Geometry is not saved on Cancel.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        m_cancelled = True
        m_keepGoing = False

        PrepareFolderlist()
        RaiseEvent FoldersChosen(m_folderList)
        HideIt()
    End Sub

    ''' <summary>
    ''' Recursively clears the check on a node and all its loaded descendants, depth first.
    ''' cmdClear_Click sets m_initializing beforehand, so the AfterCheck fired by each change does
    ''' not touch the folder lists.
    ''' </summary>
    Private Sub UncheckNodeAndChildren(ByVal theNode As System.Windows.Forms.TreeNode)
        On Error GoTo PROC_ERR

        Dim sMessage As String
        Dim I As Integer
        Dim myNode As System.Windows.Forms.TreeNode

        Dim fCollapsed As Boolean

        theNode.Checked = False

        sMessage = "Clearing " & theNode.FullPath

        WriteToLog(sMessage, MsgBoxStyle.OkOnly, "UncheckNodeAndChildren")

        For I = 1 To theNode.Nodes.Count
            myNode = theNode.Nodes.Item(I - 1)
            ' The collapsed state is noted before recursing and restored after it, so the visible
            ' shape of the tree is kept.
            fCollapsed = False

            If myNode.IsExpanded = False Then
                fCollapsed = True
            End If

            UncheckNodeAndChildren(myNode)

            If fCollapsed Then
                 myNode.Collapse()
            End If

            myNode = Nothing
        Next I

        Exit Sub


PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , m_section & ".UncheckNodeAndChildren")
        Exit Sub
    End Sub

    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        On Error GoTo PROC_ERR
        Dim myNode As System.Windows.Forms.TreeNode
        Dim I As Integer
        Dim fExpanded As Boolean

        ' This mutes AfterCheck, so unchecking each node does not edit the lists; they are
        ' reset directly instead. The flag is cleared at the end here, not by Timer1.
        m_initializing = True

        m_folderList = Nothing
        m_folderList = New Collection
        m_subfoldersWantedList = New Collection
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        TreeView1.BeginUpdate()

        For I = 1 To TreeView1.Nodes.Count
            myNode = TreeView1.Nodes.Item(I - 1)
            fExpanded = False

            ' ExpandAll on a collapsed top-level node lets AfterExpand load each placeholder's
            ' children, so UncheckNodeAndChildren reaches the loaded hierarchy; the node is
            ' collapsed again afterwards.
            If myNode.IsExpanded = False Then
                myNode.ExpandAll()
                fExpanded = True
            End If

            UncheckNodeAndChildren(myNode)

            If fExpanded Then
                myNode.Collapse()
            End If

            myNode = Nothing
        Next I

        TreeView1.EndUpdate()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        m_initializing = False

        Exit Sub

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , m_section & ".ClearAll")
        TreeView1.EndUpdate()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        m_initializing = False
    End Sub

    ''' <summary>
    ''' Keeps the last selected node for cmdNewFolder_Click; in single-folder mode BeforeSelect has
    ''' already had the chance to cancel an invalid choice.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(ByVal sender As System.Object, e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        'Get the node you clicked on
        m_node = Nothing
        m_node = e.Node
    End Sub

    ''' <summary>
    ''' Creates a subfolder under the selected tree node in the Outlook store and adds it to the
    ''' tree. Each node's Name holds the folder's entry ID and its Tag the store ID, the convention
    ''' every node builder here follows. cLine records the last step reached so the error message
    ''' can say where a failure occurred.
    ''' </summary>
    Private Sub cmdNewFolder_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNewFolder.Click
        On Error GoTo PROC_ERR

        Dim myCFolder As CFolder
        Dim myNewRDOFolder As RDOFolder
        Dim myParentRDOFolder As RDOFolder
        Dim subfolder As RDOFolder
        Dim newFolderName As String
        Dim newFolderEntryID As String
        Dim newNode As TreeNode
        Dim imageStr As String
        Dim retVal As DialogResult
        Dim cLine As Integer

        cLine = 2

        'Create a new folder and add it to the treeview
        If m_node Is Nothing Then
            MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 228), , CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 229))
            Exit Sub
        End If

        ' m_node can point at a node that is no longer selected, for example after AfterExpand set
        ' it, so the node must still be the selected one.
        If m_node.IsSelected = False Then
            MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 230), , CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 229))
            Exit Sub
        End If

        ' Expanding first lets AfterExpand swap the placeholder for the real children; if the new
        ' node were added next to the placeholder, the node would have two children and
        ' AfterExpand's single-placeholder test would never load the others.
        m_node.Expand()
        Dim frmAdd As frmNewOutlookFolder

        'Get the parent folder RDOFolder
        myCFolder = New CFolder
        myCFolder.Name = m_node.Text
        myCFolder.EntryId = m_node.Name
        myCFolder.StoreId = m_node.Tag

        cLine = 4
        ' Looked up by IDs only, without a path; a Nothing result ends the method without a
        ' message.
        myParentRDOFolder = Me.GetRDOFolder(myCFolder.EntryId, myCFolder.StoreId)

        If myParentRDOFolder IsNot Nothing Then
            'Show New folder dialog here.
            frmAdd = New frmNewOutlookFolder

            ' Picks the type label frmNewOutlookFolder shows from the parent's DefaultItemType;
            ' any value not listed falls back to the same string as 0.
            If myParentRDOFolder.DefaultItemType = 1 Then
                frmAdd.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 231)
            ElseIf myParentRDOFolder.DefaultItemType = 2 Then
                frmAdd.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 232)
            ElseIf myParentRDOFolder.DefaultItemType = 4 Then
                frmAdd.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 233)
            ElseIf myParentRDOFolder.DefaultItemType = 0 Then
                frmAdd.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 234)
            ElseIf myParentRDOFolder.DefaultItemType = 5 Then
                frmAdd.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 235)
            ElseIf myParentRDOFolder.DefaultItemType = 6 Then
                frmAdd.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 236)
            ElseIf myParentRDOFolder.DefaultItemType = 3 Then
                frmAdd.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 237)
            Else
                frmAdd.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 234)
            End If

            frmAdd.LangStrings = m_langStrings
            frmAdd.FolderParentName = myParentRDOFolder.Name

            retVal = frmAdd.ShowDialog()

            If retVal = DialogResult.OK Then
                newFolderName = frmAdd.NewOutlookFolderName

                WriteToLog("New Folder Name to add: " & newFolderName, vbOKOnly, "NewFolder")

                ' An empty name from the dialog adds nothing.
                If newFolderName <> "" Then
                    cLine = 6
                    ' The folder is created in the store here, before and independently of the
                    ' tree update below.
                    myNewRDOFolder = myParentRDOFolder.Folders.Add(newFolderName)
                    newFolderEntryID = myNewRDOFolder.EntryID

                    cLine = 8
                    imageStr = GetFolderImage(myNewRDOFolder)

                    'Create the new node in the tree view and select it
                    newNode = m_node.Nodes.Add(newFolderEntryID, myNewRDOFolder.Name, imageStr)
                    ' Keyed by entry ID with the store ID in Tag, like nodes from GetFolderNames,
                    ' so GetRDOFolder, AddToFolderList and PrepareFolderlist can resolve it; it
                    ' gets no placeholder child because it has no subfolders yet.
                    newNode.Tag = myNewRDOFolder.StoreID

                    cLine = 10
                    ' Setting SelectedNode raises BeforeSelect, which in single-folder mode may
                    ' cancel the selection for an invalid folder.
                    TreeView1.SelectedNode = newNode
                    newNode.EnsureVisible()
                    TreeView1.Focus()
                    TreeView1.Refresh()

                    newNode = Nothing
                    myNewRDOFolder = Nothing

                    cLine = 12

                    WriteToLog("New folder created", vbOKOnly, "NewFolder")

                End If
            End If
        End If

        'Clean up
        myParentRDOFolder = Nothing
        myCFolder = Nothing

        Exit Sub

PROC_ERR:
        YSUtil_MsgBox("Error occurred at line " & cLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".NewFolder")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Shows the picker and returns True, or the native picker's result when that one is used.
    ''' Results come back through FoldersChosen, not the return value, and ShowDialog's own result
    ''' is ignored. An error in the tree path reports the step held in cLine and writes
    ''' UseNativeOutlookPickFolders as 1, so later calls use NativePickFolder.
    ''' </summary>
    Public Function ShowIt() As Boolean
        On Error GoTo PROC_ERR

        Dim myCFolder As CFolder
        Dim myRdoStores As RDOStores
        Dim myRDOStore As RDOStore
        Dim myRDOFolder As RDOFolder
        Dim myNode As System.Windows.Forms.TreeNode
        Dim I As Integer
        Dim fExpanded As Boolean
        Dim configValue As Integer

        Dim cLine As Integer
        cLine = 2

        m_initializing = True

        myNode = Nothing
        ' Flags from a previous run are cleared so PrepareFolderlist's precedence starts fresh.
        m_pickedSelectedFolder = False
        m_cancelled = False
        m_deleted = False
        m_pickedMRU = False
        m_errorOccurred = False
        ShowIt = True
        cLine = 4
        'Load the language dictionary
        CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, m_engineSection)
        cLine = 6
        ' Any nonzero value selects the native dialog. FoldersChosen is raised even when that
        ' dialog was cancelled, in which case the list is whatever it was before.
        configValue = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_engineSection, "UseNativeOutlookPickFolders", 0)

        If configValue Then
            ' Native out look folder pick
            ShowIt = NativePickFolder()

            RaiseEvent FoldersChosen(m_folderList)
            Exit Function
        End If

        cLine = 8

        ' Both modes use the same indent; single mode hides the checkboxes and the Clear button,
        ' while multi mode also starts an empty subfolders-wanted list. Sorted stays off during
        ' loading and is switched on just before the form is shown.
        If m_singleFolderOnly Then
            Me.lblMain.Text = m_mainLabel
            TreeView1.Indent = TwipsToPixelsX(350)
            TreeView1.CheckBoxes = False
            TreeView1.Sorted = False
            TreeView1.ShowRootLines = True
            Me.lblCheckInstructions1.Visible = True
            Me.lblCheckInstructions2.Visible = False
            Me.cmdClear.Visible = False
        Else
            Me.lblMain.Text = m_mainLabel
            TreeView1.Indent = TwipsToPixelsX(350)

            TreeView1.CheckBoxes = True
            TreeView1.Sorted = False
            TreeView1.ShowRootLines = True
            m_subfoldersWantedList = Nothing
            m_subfoldersWantedList = New Collection
            Me.lblCheckInstructions1.Visible = True
            Me.lblCheckInstructions2.Visible = True
            Me.cmdClear.Visible = True
        End If

        ' Zero means nothing saved; these keys are shared with the native dialog, which reads and
        ' writes the same four values.
        configValue = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersTop", 0)
        If configValue <> 0 Then
            Me.Top = configValue
        End If

        configValue = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersLeft", 0)
        If configValue <> 0 Then
            Me.Left = configValue
        End If

        configValue = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersHeight", 0)
        If configValue <> 0 Then
            Me.Height = configValue
        End If

        configValue = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersWidth", 0)
        If configValue <> 0 Then
            Me.Width = configValue
        End If

        cLine = 10
        ' A new session on each call; the tree and the cached default-folder IDs from a previous
        ' call are kept, and all later lookups go through this new session.
        m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        m_rdoSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT


        cLine = 12
        ' Once per form instance; a missing bitmap file throws here and sends ShowIt to its error
        ' handler, which switches to the native picker.
        If Not m_imageListLoaded Then LoadImageList()

        cLine = 14
        m_expandingSubfoldersText = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 247)
        Me.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 218)

        Me.cmdNewFolder.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 222)
        Me.cmdClear.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 223)

        Me.lblCheckInstructions1.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 225)
        Me.lblCheckInstructions2.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 226)


        Dim deletedFolder As String


        cLine = 16

        ' An empty name is the signal that the default Inbox, and below the default Contacts,
        ' still need fetching; after the first ShowIt they are reused.
        If m_defaultInboxName = "" Then
            Dim olFolder As Redemption.RDOFolder2

            olFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
            m_defaultInboxName = olFolder.Name
            m_defaultInboxFullPath = olFolder.FolderPath
            m_defaultInboxEntryId = olFolder.EntryID
            m_defaultInboxStoreId = olFolder.Store.EntryID
            olFolder = Nothing
        End If

        If m_defaultContactsName = "" Then
            Dim olFolder As Redemption.RDOFolder2

            olFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
            m_defaultContactsName = olFolder.Name
            m_defaultContactsEntryId = olFolder.EntryID
            m_defaultContactsStoreId = olFolder.Store.EntryID
            olFolder = Nothing
        End If

        m_ensureVisibleCalled = False

        'Check if we need to flush the folder cache
        cLine = 18
        Dim blnFlushCache As Boolean

        ' One-shot flag: it is read and at once written back as False, so a flush affects only
        ' this call. A flush clears the tree so the store loop below rebuilds it.
        blnFlushCache = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_engineSection, "FlushOutlookFolderCache", False)

        'Clear the setting so it doesn't flush next time
        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_engineSection, "FlushOutlookFolderCache", False)

        If blnFlushCache Then
            'Clear the items in the treeview
            TreeView1.Nodes.Clear()
            m_defaultInboxNode = Nothing
        End If

        cLine = 20
        If TreeView1.ImageList Is Nothing Then
            TreeView1.ImageList = ImageList1
        End If


        'Build the cached list of folder names, etc.
        cLine = 22
        TreeView1.BeginUpdate()

        cLine = 24
        ' Must run before the tree is loaded, because GetFolderNames checks each new node by
        ' looking its path up in the list built here. With a cached tree no nodes are added now,
        ' so existing check marks stay; only nodes loaded later by AfterExpand consult the new
        ' paths.
        CreateFolderListFullPaths()

        ' The tree persists between calls, so stores are enumerated only when it is empty, on the
        ' first call or after a flush. LoadFolderNames reads the default store's top level now and
        ' gives the other stores a placeholder.
        If TreeView1.Nodes.Count = 0 Then
            cLine = 26
            WriteToLog("Loading folder list...", vbOKOnly, "ShowIt")

            myRdoStores = m_rdoSession.Stores
            For I = 1 To myRdoStores.Count
                cLine = 28
                myRDOStore = myRdoStores.Item(I)
                If Not myRDOStore Is Nothing Then
                    cLine = 30
                    LoadFolderNames(myRDOStore)
                End If
                myRDOStore = Nothing
            Next I
            WriteToLog("...Done loading folder list", vbOKOnly, "ShowIt")
            myRdoStores = Nothing
        End If

        cLine = 32
        TreeView1.EndUpdate()

        'Find the path to the last selected folder
        cLine = 34

        ' Reveals the first listed folder unless GetFolderNames already revealed a checked node. A
        ' root folder, or one whose path has no backslash once the "\\" pairs are removed (a
        ' store's top, such as "\\Mailbox"), is replaced by the default Inbox so the tree opens on
        ' something selectable.
        If Not m_ensureVisibleCalled Then
            If Not m_folderList Is Nothing Then
                If m_folderList.Count > 0 Then
                    cLine = 36
                    myCFolder = m_folderList.Item(1)

                    'Try to get the item from the parent's child collection
                    myRDOFolder = GetRDOFolder(myCFolder.EntryId, myCFolder.StoreId)
                    Dim olFolder As RDOFolder2
                    Dim strfolderPath As String

                    If (myRDOFolder IsNot Nothing) Then
                        WriteToLog("FolderKind: " + myRDOFolder.FolderKind.ToString(), MsgBoxStyle.OkOnly, "frmChooseOutlookFolders5.ShowIt")

                        If (myRDOFolder.FolderKind = rdoFolderKind.fkRoot) Then
                            olFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                        Else
                            olFolder = myRDOFolder
                            strfolderPath = olFolder.FolderPath

                            WriteToLog("FolderPath: " + strfolderPath, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders5.ShowIt")

                            strfolderPath = strfolderPath.Replace("\\", "")

                            If (strfolderPath.Contains("\") = False) Then
                                olFolder = Nothing
                                olFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                            End If
                        End If

                        If (Not (olFolder Is Nothing)) Then
                            ' expand this olFolder.FolderPath in the treeview
                            cLine = 38
                            ' FolderPath starts with "\\", which ExpandToFolder drops before
                            ' splitting the path into levels.
                            ExpandToFolder(olFolder.FolderPath)
                            WriteToLog("Expanding to node at " & olFolder.FolderPath, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders5.ShowIt")
                        End If

                        olFolder = Nothing
                    End If

                    myRDOFolder = Nothing

                    myCFolder = Nothing
                End If
            End If
        End If


        cLine = 40
        ' m_lastFolderChosen keeps its leading "\\"; FindNodeAtPath strips it before comparing
        ' with TreeNode.FullPath.
        If m_lastFolderChosen <> "" Then
            WriteToLog("Last folder chosen: " & m_lastFolderChosen, vbOKCancel, "ShowIt")
            myNode = FindNodeAtPath(m_lastFolderChosen)

            If myNode IsNot Nothing Then
                myNode.EnsureVisible()
            Else
                WriteToLog("Warning: node not found", vbOKOnly, "ShowIt")

            End If

            myNode = Nothing
        End If

        cLine = 42
        ' With no preselected folders the default Inbox is shown bold, selected and made the New
        ' Folder target. If loading did not find the Inbox node, it is searched by path, which can
        ' expand placeholders on the way.
        If m_folderList Is Nothing OrElse m_folderList.Count() = 0 Then
            If m_defaultInboxNode Is Nothing Then
                'Ensure that the inbox is visible and selected
                cLine = 44
                m_defaultInboxNode = FindNodeAtPath(m_defaultInboxFullPath)
            End If

            WriteToLog("Inbox full path: " & m_defaultInboxFullPath, vbOKOnly, "ShowIt")

            If Not (m_defaultInboxNode Is Nothing) Then
                cLine = 46
                m_defaultInboxNode.EnsureVisible()

                cLine = 48
                m_defaultInboxNode.NodeFont = New Drawing.Font(TreeView1.Font, FontStyle.Bold)

                TreeView1.SelectedNode = m_defaultInboxNode

                WriteToLog("Ensuring Inbox Visible", vbOKOnly, "ShowIt")
            End If

            m_node = m_defaultInboxNode
        Else
            WriteToLog("m_folderList IsNot Nothing: Count=" & m_folderList.Count(), vbOKOnly, "ShowIt")
        End If

        ' Sorting is switched on only now, after all nodes were added. Timer1 clears
        ' m_initializing 100 ms into the modal ShowDialog, so check and select events fired during
        ' setup are ignored and later user actions are handled.
        cLine = 50
        m_folderIndex = 0
        TreeView1.Sorted = True
        m_keepGoing = True
        Timer1.Interval = 100
        Timer1.Start()

        Dim retVal As DialogResult
        retVal = Me.ShowDialog()

        Exit Function

' After a failure the setting is written as "1", which the nonzero test above reads as a request
' for the native dialog on every later call.
PROC_ERR:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        YSUtil_MsgBox("Error occurred at line " & cLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "frmChooseOutlookFolders5.ChooseOutlookFolders")

        YSUtil_MsgBox("More Information => Switching to using native Outlook folders", MsgBoxResult.Ok, _
            "frmChooseOutlookFolders5.ChooseOutlookFolders")

        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_engineSection, "UseNativeOutlookPickFolders", "1")
        m_initializing = False
    End Function

    ' Function:     LoadFolderNames 
    ' Description:  Add the MAPI folders from MAPI folder store to the folder picker.
    ' Input:        Reference to the current folder store object.
    ' Returns:      Success/Failure
    Private Function LoadFolderNames(myRDOStore As RDOStore) As Boolean
        On Error GoTo PROC_ERR
        LoadFolderNames = False

        Dim folder As RDOFolder
        Dim isDefault As Boolean
        Dim cLine As Integer


        cLine = 2

        cLine = 4
        folder = myRDOStore.IPMRootFolder
        If Not (folder Is Nothing) Then
            cLine = 6
            ' The store's Default flag is passed as GetFolderNames' expandIt argument: the default
            ' store's top-level folders are read now, and other stores get only a root node with a
            ' placeholder.
            isDefault = myRDOStore.Default
            cLine = 8
            GetFolderNames(folder, myRDOStore.Name, , isDefault)
            cLine = 10
            folder = Nothing
        End If
        myRDOStore = Nothing

        Return True
        Exit Function

PROC_ERR:
        YSUtil_MsgBox("Error occurred at line " & cLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "frmChooseOutlookFolders5.LoadFolderNames")
        Exit Function
    End Function

    ''' <summary>
    ''' Turns the UI state into the final m_folderList by precedence: m_deleted gives only the
    ''' default Deleted Items folder; m_pickedMRU or m_pickedSelectedFolder leave the list as it is;
    ''' m_cancelled empties it; single mode builds it from the selected node and records it in the
    ''' MRU list; multi mode converts IDs to long-term form and adds every folder under each
    ''' Ctrl-checked one. Returns True unless an error is reported.
    ''' </summary>
    Private Function PrepareFolderlist() As Boolean
        On Error GoTo PROC_ERR
        PrepareFolderlist = False

        Dim myRDOFolder As RDOFolder
        Dim myCFolder As CFolder
        Dim myMRU As String
        Dim myNode As System.Windows.Forms.TreeNode
        Dim compareResult As Integer
        Dim appTitle As String
        Dim mruFolderName As String
        Dim mruEntryID As String
        Dim mruStoreId As String
        Dim I As Integer
        Dim strCheck As String

        myMRU = ""

        myNode = Nothing
        Dim cLine As Integer

        cLine = 30
        'Do nothing if we are deleting, use mru, or cancelled
        If m_deleted Then
            cLine = 32
            'Set the folderlist to the deleted item folder
            m_folderList = Nothing
            m_folderList = New Collection
            myRDOFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderDeletedItems)
            myCFolder = New CFolder
            myCFolder.Name = myRDOFolder.Name
            myCFolder.EntryId = myRDOFolder.EntryID
            myCFolder.StoreId = myRDOFolder.StoreID
            m_folderList.Add(Item:=myCFolder)
            myCFolder = Nothing
            myRDOFolder = Nothing
        Else
            If m_pickedMRU Then
                cLine = 34
            Else
                If m_pickedSelectedFolder Then
                    cLine = 35
                Else
                    If m_cancelled Then
                        'set the folderlist to nothing
                        cLine = 36
                        m_folderList = Nothing
                        m_folderList = New Collection
                    Else
                        cLine = 38
                        'make sure we wish to save this one as well
                        If m_singleFolderOnly Then
                            'if they didn't pick a deleted item, mru, pickedselectedfolder, or cancel, set the m_folderList
                            'to the contents of the treeview
                            m_folderList = Nothing
                            m_folderList = New Collection

                            cLine = 380
                            'first set the selectednode's value
                            myNode = TreeView1.SelectedNode

                            'Create the cfolder object
                            myCFolder = New CFolder
                            myCFolder.Name = myNode.Text
                            myMRU = myNode.FullPath

                            ' TreeNode.FullPath has no leading "\\" while FolderPath strings and
                            ' the stored MRU paths do, so it is added to make them comparable;
                            ' node path "Mailbox\Inbox" becomes "\\Mailbox\Inbox".
                            If Microsoft.VisualBasic.Left(myMRU, 2) <> "\\" Then
                                myMRU = "\\" + myMRU
                            End If

                            myCFolder.EntryId = myNode.Name
                            myCFolder.StoreId = myNode.Tag
                            cLine = 382
                            ' The folder is reopened so the stored entry ID is the one the folder
                            ' reports, and the store ID is taken from its Store object rather than
                            ' from the node's Tag.
                            myRDOFolder = GetRDOFolder(myCFolder.EntryId, myCFolder.StoreId)
                            myCFolder.EntryId = myRDOFolder.EntryID
                            cLine = 384
                            myCFolder.StoreId = myRDOFolder.Store.EntryID
                            cLine = 386
                            m_folderList.Add(Item:=myCFolder)

                            'compare the result with the most recently used folders
                            cLine = 388
                            compareResult = 0
                            ' The loop searches MRUFolder1 to MRUFolder15 in order and stops at
                            ' the first empty slot; a nonzero YSUtil_Compare result counts as a
                            ' match, and then the MRU list keeps its current order.
                            appTitle = CYSUtil.YSUtil_GetAppTitle()
                            'Try to find the path in the list
                            For I = 1 To 15
                                mruFolderName = GetSetting(appTitle, m_section, "MRUFolder" & _
                                                        I, "")
                                If mruFolderName = "" Then
                                    Exit For
                                End If
                                WriteToLog("Comparing " & myMRU & " and " & mruFolderName, vbOKOnly, "ChooseOutlookFolder")
                                compareResult = CYSUtil.YSUtil_Compare(myMRU, mruFolderName)
                                If compareResult Then
                                    WriteToLog("Found it in the list", vbOKOnly, "ChooseOutlookFolder")
                                    Exit For
                                End If
                            Next I
                            cLine = 390
                            ' On a miss, slots 1 to 14 move down one place, overwriting slot 15,
                            ' and the new folder takes slot 1. Example: with slots 1 to 3 filled,
                            ' 3 moves to 4, 2 to 3 and 1 to 2, and the new path, entry ID and
                            ' store ID are written into slot 1.
                            If compareResult = 0 Then
                                WriteToLog("Did not find it in the list...adding it", vbOKOnly, "ChooseOutlookFolder")

                                'The reason why it is 14 instead of 15 is because the 15th key doesn't get set to anything.
                                For I = 14 To 1 Step -1
                                    mruFolderName = GetSetting(appTitle, m_section, "MRUFolder" & _
                                                               I, "")
                                    mruEntryID = GetSetting(appTitle, m_section, "MRUEntryId" & _
                                                        I, "")
                                    mruStoreId = GetSetting(appTitle, m_section, "MRUStoreId" & _
                                                        I, "")
                                    SaveSetting(appTitle, m_section, "MRUFolder" & _
                                                          (I + 1), mruFolderName)
                                    SaveSetting(appTitle, m_section, "MRUEntryId" & _
                                                          (I + 1), mruEntryID)
                                    SaveSetting(appTitle, m_section, "MRUStoreId" & _
                                                          (I + 1), mruStoreId)
                                Next I

                                myCFolder = m_folderList.Item(1)
                                SaveSetting(appTitle, m_section, "MRUFolder1", myMRU)
                                SaveSetting(appTitle, m_section, "MRUEntryId1", myCFolder.EntryId)
                                SaveSetting(appTitle, m_section, "MRUStoreId1", myCFolder.StoreId)

                                myCFolder = Nothing
                            End If

                            cLine = 392
                            m_lastFolderChosen = myMRU
                        Else
                            cLine = 40
                            'Need to change the entryid of the items in the folderlist to ensure they are the long term ids
                            For I = 1 To m_folderList.Count
                                myCFolder = m_folderList.Item(I)
                                myRDOFolder = GetRDOFolder(myCFolder.EntryId, myCFolder.StoreId)

                                ' Only the EntryId field changes; an entry that was keyed under
                                ' its old ID keeps that key.
                                If Not myRDOFolder Is Nothing Then
                                    myCFolder.EntryId = myRDOFolder.EntryID
                                End If

                                myRDOFolder = Nothing
                                myCFolder = Nothing
                            Next I

                            ' EnumerateAllChildrenIntoList adds the Ctrl-checked folder itself as
                            ' well as its descendants, and skips any key already present in
                            ' m_folderList.
                            cLine = 42
                            ' add the subfolders of every folder for which they were wanted
                            For I = 1 To m_subfoldersWantedList.Count
                                myCFolder = m_subfoldersWantedList.Item(I)
                                myRDOFolder = GetRDOFolder(myCFolder.EntryId, myCFolder.StoreId)

                                If Not myRDOFolder Is Nothing Then
                                    'We found it, enumerate all its children and add them to the master folder list
                                    EnumerateAllChildrenIntoList(myRDOFolder)
                                End If

                                myRDOFolder = Nothing
                                myCFolder = Nothing
                            Next I
                        End If
                    End If
                End If
            End If
        End If
        Return True
        Exit Function

PROC_ERR:
        YSUtil_MsgBox("Error occurred at line " & cLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".PrepareFolderList")
        Exit Function
    End Function

    ''' <summary>
    ''' Adds tree nodes for one folder level. Called without a parent node, it adds a store root
    ''' (entry ID as key, store name as text, store ID in Tag) and, unless expandIt is set, only a
    ''' placeholder child so the store is read on first expansion. Called from AfterExpand with a
    ''' parent node, it reads the children of myBaseRDOParentFolder from its folder table in one
    ''' query and adds them under that node; on a root call with expandIt they go under the new root
    ''' instead.
    ''' </summary>
    Private Sub GetFolderNames(ByRef myBaseRDOParentFolder As RDOFolder, _
        Optional ByRef storeName As String = "", _
        Optional ByRef parent_Renamed As System.Windows.Forms.TreeNode = Nothing, _
        Optional ByVal expandIt As Boolean = False)
        On Error GoTo PROC_ERR
        Dim myRDOFolder As RDOFolder2
        Dim myNewRDOFolder As RDOFolder
        Dim myRDOFolders As RDOFolders
        Dim myMAPITable As MAPITable
        Dim oRows As Object
        Dim lastAddedEntryId As String = ""
        Dim folderFullName As String
        Dim folderEntryId As String
        Dim folderStoreId As String
        Dim folderDisplayName As String
        Dim folderDefaultItemType As String
        Dim hasSubfolders As String
        Dim folderImageStr As String
        Dim previousFullName As String
        Dim myNode As System.Windows.Forms.TreeNode
        Dim I As Integer

        Dim newNode As System.Windows.Forms.TreeNode
        Dim rootNode As System.Windows.Forms.TreeNode = Nothing

        Dim treeParentIndex As System.Windows.Forms.TreeNode

        myRDOFolder = myBaseRDOParentFolder


        treeParentIndex = Nothing


        Dim cLine As Integer


        cLine = 2

        'Test to see if this is the root AKA the first call of the recursive procedure
        If parent_Renamed Is Nothing Then
            'add as top level
            cLine = 4

            ' If the root folder's EntryID cannot be read or comes back empty, the store is logged
            ' and skipped without adding a node.
            On Error Resume Next

            folderEntryId = myRDOFolder.EntryID
            If folderEntryId = "" Then
                WriteToLog("Warning: Couldn't get the folder", vbOKOnly, "GetFolderNames(RDO)")
                Exit Sub
            End If

            On Error GoTo PROC_ERR

            cLine = 5

            'Perhaps this next line is superfluous
            If storeName <> "" Then
                folderDisplayName = storeName
            Else
                folderDisplayName = myRDOFolder.Name
            End If

            folderImageStr = "PersonalFolders"
            rootNode = TreeView1.Nodes.Add(folderEntryId, folderDisplayName, folderImageStr)
            rootNode.Tag = myRDOFolder.StoreID
            If Not expandIt Then
                ' The placeholder's empty key and its m_expandingSubfoldersText text are how
                ' AfterExpand and FindRecursive know this level is not loaded yet.
                myNode = rootNode.Nodes.Add("", m_expandingSubfoldersText, "TopLevelFolders")
                Exit Sub
            End If
        Else
            ' if we are here because the collection was newly created we can remove the phony child
            newNode = parent_Renamed.FirstNode
            newNode = Nothing
        End If

        cLine = 10
        myRDOFolders = myRDOFolder.Folders
        myMAPITable = myRDOFolders.MAPITable

        cLine = 12
        WriteToLog("Fetching folders from MAPI", vbOKOnly, "GetFolderNames")

        oRows = Nothing


        ' The query runs with errors ignored; if it fails, oRows stays Nothing and no children are
        ' added. Columns other than FullName and EntryID are fetched by MAPI property tag and
        ' renamed StoreId, HasSubfolders and DefaultItemType, the names read below.
        On Error Resume Next

        oRows = myMAPITable.ExecSQL("SELECT FullName, EntryID, " &
                                        """http://schemas.microsoft.com/mapi/proptag/0x0FFB0102"" As StoreId, " &
                                        """http://schemas.microsoft.com/mapi/proptag/0x360A000B"" As HasSubfolders, " &
                                        """http://schemas.microsoft.com/mapi/proptag/0x3613001E"" As DefaultItemType" &
                                    " FROM Folders" &
                                    " ORDER BY FullName")

        Err.Clear()

        On Error GoTo PROC_ERR

        If oRows IsNot Nothing Then
            cLine = 14

            WriteToLog("Adding " & oRows.RecordCount & " folders to the treeview", vbOKOnly, "GetFolderNames")

            ' The rows are walked by RecordCount with MoveNext at the end of each pass, so the
            ' duplicate branch also advances to the next row.
            previousFullName = ""

            'Add all of the folders as children of this node (which I suppose are non inbox folders)
            For I = 1 To oRows.RecordCount
                cLine = 16
                ' Appending "" turns each field value into a string for the comparisons below.
                folderFullName = oRows.Fields("FullName").Value & ""
                folderEntryId = oRows.Fields("EntryID").Value & ""
                folderStoreId = oRows.Fields("StoreId").Value & ""
                folderDefaultItemType = oRows.Fields("DefaultItemType").Value & ""

                folderImageStr = GetContainerFolderImage(folderFullName, folderDefaultItemType)

                hasSubfolders = oRows.Fields("HasSubfolders").Value & ""

                Dim hasChildFolders As Boolean = False

                ' HasSubfolders is compared as text, so only a value that converts to "True" gets
                ' a placeholder child.
                If hasSubfolders = "True" Then
                    hasChildFolders = True
                End If

                cLine = 18

                ' Rows are sorted by FullName, so equal names are adjacent and only the first of a
                ' run is added; a second folder with the same display name at this level is not
                ' shown.
                If folderFullName = previousFullName Then
                    ' ignore duplicate folder
                    previousFullName = folderFullName
                Else
                    ' rootNode is set only on a root call with expandIt, so the default store's
                    ' top folders go under the root just made; in the expand case they go under
                    ' the expanded node.
                    myNewRDOFolder = Nothing

                    'Add the folder to the tree
                    If rootNode IsNot Nothing Then
                        WriteToLog("Now Adding " & folderFullName & " to " & myRDOFolder.FolderPath, MsgBoxStyle.OkOnly, "GetFolderNames")

                        If folderEntryId = lastAddedEntryId Then
                            WriteToLog("ENTRYIds ARE NOT UNIQUE", MsgBoxStyle.OkOnly, "GetFolderNames")
                        End If

                        lastAddedEntryId = folderEntryId
                        newNode = rootNode.Nodes.Add(folderEntryId, folderFullName, folderImageStr)
                        cLine = 22
                        newNode.Tag = folderStoreId
                    Else
                        cLine = 24

                        WriteToLog("Adding " & folderFullName & " to " & myRDOFolder.FolderPath, MsgBoxStyle.OkOnly, "GetFolderNames")

                        If folderEntryId = lastAddedEntryId Then
                            WriteToLog("ENTRYIDS ARE NOT UNIQUE", MsgBoxStyle.OkOnly, "GetFolderNames")
                        End If

                        lastAddedEntryId = folderEntryId

                        newNode = parent_Renamed.Nodes.Add(folderEntryId, folderFullName, folderImageStr)
                        newNode.Tag = folderStoreId
                    End If

                    ' A new node is checked when its path is in m_folderListFullPaths. Any check
                    ' events this raises are ignored while m_initializing is set; otherwise they
                    ' go through BeforeCheck and AfterCheck like a user's check, and
                    ' AddToFolderList's key test skips an entry already keyed.
                    newNode.Checked = IsNodeInFolderList(newNode.FullPath)

                    If newNode.Checked Then
                        m_ensureVisibleCalled = True
                        newNode.EnsureVisible()
                    End If

                    cLine = 18

                    If hasChildFolders Then
                        myNode = newNode.Nodes.Add("", m_expandingSubfoldersText, "TopLevelFolders")
                    End If

                    ' The default Inbox is matched with CompareEntryIDs rather than string
                    ' equality, plus an exact store-ID match; the first match is kept.
                    If m_defaultInboxNode Is Nothing Then
                        'see if this is the inbox
                        If m_rdoSession.CompareEntryIDs(folderEntryId, m_defaultInboxEntryId) And folderStoreId = m_defaultInboxStoreId Then
                            m_defaultInboxNode = newNode
                        End If
                    End If
                End If

                previousFullName = folderFullName 'So i can compare it next time to the previous one
                cLine = 20

                oRows.MoveNext()

                newNode = Nothing
                myNode = Nothing
            Next I

            WriteToLog("Finished adding " & oRows.RecordCount & " folders to the treeview", vbOKOnly, "GetFolderNames")

            If Not treeParentIndex Is Nothing Then
                TreeView1.Nodes.RemoveAt(treeParentIndex.Index)
            End If

        End If

        treeParentIndex = Nothing
        myRDOFolder = Nothing
        oRows = Nothing
        rootNode = Nothing
        myMAPITable = Nothing
        myRDOFolders = Nothing

        Exit Sub
PROC_ERR:
        YSUtil_MsgBox("Error occurred at line " & cLine & ".  Reason: " & Err.Description, , "ChooseOutlookFolders.GetFolderNames(RDO)")
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Compares "\\" plus the node's FullPath with each stored FolderPath as whole strings.
    ''' Example: node path "Mailbox\Inbox" is looked up as "\\Mailbox\Inbox". m_folderListFullPaths
    ''' must have been built by CreateFolderListFullPaths first.
    ''' </summary>
    Private Function IsNodeInFolderList(ByVal nodeFullPath As String) As Boolean
        On Error GoTo PROC_ERR

        IsNodeInFolderList = False

        Dim myFullPath As String
        Dim I As Integer

        myFullPath = "\\" & nodeFullPath
        For I = 1 To m_folderListFullPaths.Count
            If m_folderListFullPaths.Item(I) = myFullPath Then
                IsNodeInFolderList = True
                Exit Function
            End If
        Next I

        Exit Function

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".IsNodeInList")
        Exit Function
    End Function

    ''' <summary>
    ''' Requires m_rdoSession; with no m_folderList set, it starts an empty one. Folders that cannot
    ''' be opened are reported in message boxes and left out, so they will not appear checked.
    ''' </summary>
    Private Function CreateFolderListFullPaths() As Boolean
        'scan m_folderList and create a collection of fullpaths
        On Error GoTo PROC_ERR

        Dim myRDOFolder As RDOFolder = Nothing
        Dim myRDOFolder2 As RDOFolder2
        Dim myCFolder As CFolder
        Dim I As Integer

        CreateFolderListFullPaths = False

        m_folderListFullPaths = New Collection
        If m_folderList Is Nothing Then m_folderList = New Collection

        For I = 1 To m_folderList.Count
            myCFolder = m_folderList.Item(I)

            ' Same "Uninitialized" rule as NativePickFolder: only Inbox and Contacts resolve by
            ' name; other entries are opened by their IDs alone.
            If myCFolder.EntryId = "Uninitialized" Then
                If myCFolder.Name = "Inbox" Then
                    myRDOFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                Else
                    If myCFolder.Name = "Contacts" Then
                        myRDOFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
                    Else
                        YSUtil_MsgBox("Error occurred trying to fetch IDs of folder '" & myCFolder.Name & "'.  Reason: " & Err.Description, , m_section & ".CreateFolderListFullPaths")
                    End If
                End If
            Else
                myRDOFolder = GetRDOFolder(myCFolder.EntryId, myCFolder.StoreId)
            End If

            myRDOFolder2 = myRDOFolder

            ' The default Inbox's name and IDs are shown after the failing entry's IDs so the two
            ' can be compared.
            If myRDOFolder2 Is Nothing Then
                YSUtil_MsgBox("Error occurred: myRDOFolder2 is Nothing for folder '" & myCFolder.Name & "'")
                YSUtil_MsgBox("More Information: myFolder.EntryId='" & myCFolder.EntryId & "'")
                YSUtil_MsgBox("More Information: myFolder.StoreId='" & myCFolder.StoreId & "'")

                If m_rdoSession Is Nothing Then
                    YSUtil_MsgBox("Error occurred: m_RDOSession is Nothing!")
                Else
                    myRDOFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                    YSUtil_MsgBox("Error occurred: Details for folder '" & myRDOFolder.Name & "'")
                    YSUtil_MsgBox("More Information: myFolder.EntryId='" & myRDOFolder.EntryID & "'")
                    YSUtil_MsgBox("More Information: myFolder.StoreId='" & myRDOFolder.StoreID & "'")
                End If
            Else
                m_folderListFullPaths.Add(Item:=myRDOFolder2.FolderPath)
            End If

            myRDOFolder2 = Nothing
            myRDOFolder = Nothing
        Next I

        Return True

        Exit Function

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".CreateFolderListFullPaths")
        Exit Function
    End Function

    ''' <summary>
    ''' Loads a level on demand: only when a node's sole child is the placeholder is it removed and
    ''' replaced by the real subfolders from GetFolderNames, and already loaded nodes are left
    ''' alone. Holding Ctrl while expanding also expands everything beneath, which loads those
    ''' levels in turn through nested AfterExpand calls.
    ''' </summary>
    Private Sub TreeView1_AfterExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterExpand
        'The thought was ot delete the child, and then add all of the Folders,
        ' which is basically the same way the folder shows up in Outlook

        Dim expandedFolder As Redemption.RDOFolder
        Dim expandedNode As System.Windows.Forms.TreeNode
        Dim isChangingToExpandAll As Boolean
        Dim cLine As Integer

        expandedNode = eventArgs.Node

        On Error GoTo PROC_ERR

        cLine = 2
        isChangingToExpandAll = False

        If expandedNode.GetNodeCount(False) = 1 Then
            'There is one subfolder
            If expandedNode.FirstNode.Text = m_expandingSubfoldersText Then
                isChangingToExpandAll = True
            End If
        End If

        WriteToLog("Inspecting " & expandedNode.FullPath & " with " & expandedNode.GetNodeCount(False) & " child subfolder(s); ExpandWanted: " & isChangingToExpandAll, vbOKOnly, "ChooseOutlookFolders.Expand")

        If isChangingToExpandAll Then
            cLine = 4
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            TreeView1.BeginUpdate()

            ' Remove the placeholder child
            expandedNode.FirstNode.Remove()

            WriteToLog("Full folder text: \\" & expandedNode.FullPath, vbOKOnly, "ChooseOutlookFolders.Expand")
            cLine = 6
            ' Passing FullPath lets GetRDOFolder try the path first, then the entry ID in Name and
            ' the store ID in Tag.
            expandedFolder = Me.GetRDOFolder(expandedNode.Name, expandedNode.Tag, expandedNode.FullPath)

            If expandedFolder Is Nothing Then
                WriteToLog("Error occurred: Could not find folder", vbOKOnly, "ChooseOutlookFolders.Expand")
            Else
                WriteToLog("Expanding " & expandedFolder.Name, vbOKOnly, "ChooseOutlookFolders.Expand")
            End If

            GetFolderNames(expandedFolder, , expandedNode, False)
            expandedFolder = Nothing

            WriteToLog("Modifiers: " & System.Windows.Forms.Control.ModifierKeys.ToString() & "; (Control = " & Keys.Control & ")", vbOKOnly, "ChooseOutlookFolders.Expand")

            If Control.ModifierKeys = Keys.Control Then
                expandedNode.ExpandAll()
            End If

            ' The expanded node becomes the New Folder target even if it is not selected;
            ' cmdNewFolder_Click then refuses unless it is selected.
            m_node = Nothing
            m_node = expandedNode

            TreeView1.EndUpdate()

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End If

        Exit Sub

PROC_ERR:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        YSUtil_MsgBox("Error occurred at line " & cLine & ".  Reason: " & Err.Description, , "ChooseOutlookFolders.Expand")

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Validates only a change from unchecked to checked, so this handler never blocks unchecking.
    ''' A folder that cannot be opened is let through, and IsInvalidFolder may prompt the user
    ''' before the check is cancelled.
    ''' </summary>
    Private Sub TreeView1_BeforeCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeCheck
        Dim myNode As System.Windows.Forms.TreeNode

        myNode = e.Node

        If m_initializing = True Then
            Exit Sub
        End If

        'If it is already checked, don't worry about it becauise they are able to uncheck at ths pont no matter the folder.
        If myNode.Checked Then
            Exit Sub
        End If

        Dim myRDOFolder As RDOFolder

        'If it has already been checked, ok, but if it is new, enforce validity rules.
        myRDOFolder = Me.GetRDOFolder(myNode.Name, myNode.Tag, myNode.FullPath)

        If myRDOFolder is Nothing Then 
            Exit Sub
        End If
            
        
        'Invalid folder
        e.Cancel = Me.IsInvalidFolder(myRDOFolder)

    End Sub

    ''' <summary>
    ''' Applies the same validity rules to selection, but only in single-folder mode, where the
    ''' selected node is the choice; in checkbox mode any node can be selected.
    ''' </summary>
    Private Sub TreeView1_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeSelect

        Dim myNode As System.Windows.Forms.TreeNode

        myNode = e.Node

        If m_initializing = True Then
            Exit Sub
        End If

        'check to see if it is a single folder only
        If Not m_singleFolderOnly Then
            Exit Sub
        End If

        If Not myNode Is Nothing Then
            Dim myRDOFolder As RDOFolder

            'If it has already been checked, ok, but if it is new, enforce validity rules.
            myRDOFolder = Me.GetRDOFolder(myNode.Name, myNode.Tag, myNode.FullPath)

            If Not myRDOFolder Is Nothing Then
                WriteToLog("Considering node: " + CType(myRDOFolder, RDOFolder2).FolderPath, vbOKCancel, "frmChooseOutlookFolders5.BeforeSelect")
                'Invalid folder
                e.Cancel = Me.IsInvalidFolder(myRDOFolder)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when a folder must not be chosen, showing why. Root and search folders, store
    ''' top folders and the default Outbox are refused outright; the default Drafts, Conflicts, Sync
    ''' Issues and Journal folders prompt Yes/No and are refused only on No. Each later test runs
    ''' only if nothing earlier refused the folder, and the default folder IDs are fetched once and
    ''' cached in the form's default-folder fields.
    ''' </summary>
    Private Function IsInvalidFolder(ByVal myRDOFolder As RDOFolder) As Boolean
        On Error GoTo PROC_ERR
        IsInvalidFolder = False

        If (myRDOFolder.FolderKind = rdoFolderKind.fkRoot) Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", vbOKOnly, "Choose Folders")
            Return True
        End If

        If (myRDOFolder.FolderKind = rdoFolderKind.fkSearch) Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", vbOKOnly, "Choose Folders")
            Return True
        End If

        Dim olFolder2 As RDOFolder2
        Dim olFolderFullpath As String

        olFolder2 = myRDOFolder
        olFolderFullpath = olFolder2.FolderPath
        olFolderFullpath = olFolderFullpath.Replace("\\", "")

        WriteToLog("Checking folder validity for " & olFolderFullpath, vbOKOnly, _
            "frmChooseOutlookFolders5.OnSelectFolder")

        If olFolderFullpath.Contains("\") = False Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", vbOKOnly, "Choose Folders")
            Return True
        End If

        'Cache the IDs for later comparisons
        If m_defaultOutboxFolderName = "" Then
            Dim olFolder As RDOFolder2

            olFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderOutbox)
            m_defaultOutboxFolderName = olFolder.Name
            m_defaultOutboxEntryId = olFolder.EntryID
            m_defaultOutboxStoreId = olFolder.EntryID
        End If

        'Disable the outbox folder
        If (m_rdoSession.CompareEntryIDs(olFolder2.EntryID, m_defaultOutboxEntryId) = True) Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", vbOKOnly, "Choose Folders")
            IsInvalidFolder = True
        End If

        If IsInvalidFolder = False Then
            'Disable the drafts folder
            If m_defaultDraftsFolderName = "" Then
                Dim olFolder As RDOFolder2

                olFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts)
                m_defaultDraftsFolderName = olFolder.Name
                m_defaultDraftsEntryId = olFolder.EntryID
                m_defaultDraftsStoreId = olFolder.EntryID
            End If

            If (m_rdoSession.CompareEntryIDs(olFolder2.EntryID, m_defaultDraftsEntryId) = True) Then
                Dim result As MsgBoxResult
                result = MsgBox("Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?", MsgBoxStyle.YesNo, "Non Standard Folders")
                If result = MsgBoxResult.No Then
                    IsInvalidFolder = True
                End If
            End If
        End If

        If IsInvalidFolder = False Then
            'Disable the conflicts folder
            If m_defaultConflictsFolderName = "" Then
                Dim olFolder As RDOFolder2

                olFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderConflicts)
                m_defaultConflictsFolderName = olFolder.Name
                m_defaultConflictsEntryId = olFolder.EntryID
                m_defaultConflictsStoreId = olFolder.EntryID
            End If

            If (m_rdoSession.CompareEntryIDs(olFolder2.EntryID, m_defaultConflictsEntryId) = True) Then
                Dim result As MsgBoxResult
                result = MsgBox("Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?", MsgBoxStyle.YesNo, "Non Standard Folders")
                If result = MsgBoxResult.No Then
                    IsInvalidFolder = True
                End If
            End If
        End If

        If IsInvalidFolder = False Then
            'Disable the sync issues folder
            If m_defaultSyncIssuesFolderName = "" Then
                Dim olFolder As RDOFolder2

                olFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderSyncIssues)
                m_defaultSyncIssuesFolderName = olFolder.Name
                m_defaultSyncIssuesEntryId = olFolder.EntryID
                m_defaultSyncIssuesStoreId = olFolder.EntryID
            End If

            If (m_rdoSession.CompareEntryIDs(olFolder2.EntryID, m_defaultSyncIssuesEntryId) = True) Then
                Dim result As MsgBoxResult
                result = MsgBox("Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?", MsgBoxStyle.YesNo, "Non Standard Folders")
                If result = MsgBoxResult.No Then
                    IsInvalidFolder = True
                End If
            End If
        End If

        If IsInvalidFolder = False Then
            'Disable the journal folder
            If m_defaultJournalFolderName = "" Then
                Dim olFolder As RDOFolder2

                olFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderJournal)
                m_defaultJournalFolderName = olFolder.Name
                m_defaultJournalEntryId = olFolder.EntryID
                m_defaultJournalStoreId = olFolder.EntryID
            End If

            If (m_rdoSession.CompareEntryIDs(olFolder2.EntryID, m_defaultJournalEntryId) = True) Then
                Dim result As MsgBoxResult
                result = MsgBox("Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?", MsgBoxStyle.YesNo, "Non Standard Folders")
                If result = MsgBoxResult.No Then
                    Return True
                End If
            End If
        End If

        Exit Function

' An error returns the value reached so far, which is False unless a test had already refused the
' folder.
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ChooseOutlookFolders.IsInvalidFolder")
        Exit Function
    End Function

    ''' <summary>
    ''' Keeps m_folderList and m_subfoldersWantedList in step with check marks. checkDepth is
    ''' Static, so it counts nested calls: setting a child's Checked inside this handler re-enters
    ''' it at once. Only the outermost call, for the node the user clicked, edits a list, and with
    ''' Ctrl held the change cascades to children. Example: Ctrl+check A with children B and C;
    ''' depth 1 adds A to the subfolders-wanted list, and B and C run at depth 2, checked but not
    ''' listed.
    ''' </summary>
    Private Sub TreeView1_AfterCheck(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterCheck

        Dim nodeChecked As System.Windows.Forms.TreeNode

        nodeChecked = eventArgs.Node
        Dim I As Integer
        Dim retVal As DialogResult
        Dim myNode As System.Windows.Forms.TreeNode

        On Error GoTo PROC_ERR

        WriteToLog("Node Checked: " & nodeChecked.Checked, vbOKOnly, "ChooseOutlookFolders5.AfterCheck")

        ' The m_initializing return comes before the increment, so muted calls leave checkDepth
        ' unchanged.
        If m_initializing = True Then
            Exit Sub
        End If

        Static checkDepth As Integer
        checkDepth += 1

        If nodeChecked.Checked = True Then
            'means the node got checked
            If checkDepth = 1 Then
                ' Only the first node triggers the check change.
                ' All subsequent nodes get the new value automatically.
                WriteToLog("Modifiers: " & System.Windows.Forms.Control.ModifierKeys.ToString() & "; (Control = " & Keys.Control & ")", vbOKOnly, "ChooseOutlookFolders5.AfterCheck")

                If Control.ModifierKeys = Keys.Control Then
                    AddToSubfoldersWantedList(nodeChecked.Text, nodeChecked.Name, nodeChecked.Tag)
                Else
                    AddToFolderList(nodeChecked.Text, nodeChecked.Name, nodeChecked.Tag)
                End If

            End If

            ' Ctrl is read again for the cascade, and the loop covers only children that exist,
            ' which for an unexpanded node is just the placeholder.
            If Control.ModifierKeys = Keys.Control Then
                For I = 0 To nodeChecked.Nodes.Count - 1
                    myNode = nodeChecked.Nodes.Item(I)
                    myNode.Checked = True
                    myNode = Nothing
                Next I
            End If
        Else
            If checkDepth = 1 Then
                If Control.ModifierKeys = Keys.Control Then
                    RemoveFromSubfoldersWantedList(nodeChecked.Text, nodeChecked.Name, nodeChecked.Tag)
                Else
                    RemoveFromFolderList(nodeChecked.Text, nodeChecked.Name, nodeChecked.Tag)
                End If

            End If

            If Control.ModifierKeys = Keys.Control Then
                For I = 0 To nodeChecked.Nodes.Count - 1
                    myNode = nodeChecked.Nodes.Item(I)
                    myNode.Checked = False
                    myNode = Nothing
                Next I
            End If
        End If

        checkDepth -= 1

        Exit Sub

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , _
            "ChooseOutlookFolders5.NodeCheck")
        ' The error path also decrements, so a failure does not leave checkDepth above 1 and stop
        ' later clicks from being recorded.
        checkDepth -= 1

        Exit Sub
    End Sub

    ''' <summary>
    ''' An ID starting with "0" is returned as it is without opening the folder; any other is
    ''' replaced by the EntryID of the folder it opens, or returned unchanged when the folder cannot
    ''' be found.
    ''' </summary>
    Private Function GetLongTermEntryId( _
        ByVal folderEntryId As String, _
        ByVal folderStoreId As String _
    ) As String

        GetLongTermEntryId = folderEntryId

        If folderEntryId.StartsWith("0") Then
            Exit Function
        End If

        Dim myRDOFolder As RDOFolder = GetRDOFolder(folderEntryId, folderStoreId)
        Dim longTermEntryId As String

        If Not myRDOFolder Is Nothing Then
            longTermEntryId = myRDOFolder.EntryID
        Else
            longTermEntryId = folderEntryId
        End If

        GetLongTermEntryId = longTermEntryId

        myRDOFolder = Nothing

    End Function

    ''' <summary>
    ''' Adds a CFolder keyed "longTermEntryId:storeId" after checking both the given and the
    ''' long-term key, so one folder is not listed twice under its two IDs. Example: entry "A1" on
    ''' store "S" that opens as "0B2" is stored under "0B2:S", and a later call with "A1" finds
    ''' "0B2:S" and returns. The pre-check matters because Collection.Add throws on a duplicate key.
    ''' </summary>
    Private Sub AddToFolderList(ByVal folderName As String, _
        ByVal folderEntryId As String, ByVal folderStoreId As String)
        On Error GoTo PROC_ERR

        Dim myCFolder As CFolder
        Dim longTermEntryId As String

        If folderEntryId.StartsWith("0") Then
            longTermEntryId = folderEntryId
        Else
            longTermEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)
        End If

        If m_folderList.Contains(folderEntryId & ":" & folderStoreId) _
            Or m_folderList.Contains(longTermEntryId & ":" & folderStoreId) _
        Then
            'the folder is already in the folder list
            Exit Sub
        End If

        myCFolder = New CFolder
        myCFolder.Name = folderName
        myCFolder.EntryId = longTermEntryId
        myCFolder.StoreId = folderStoreId
        m_folderList.Add(Item:=myCFolder, key:=longTermEntryId & ":" & folderStoreId)

        Exit Sub

' Errors are reported and nothing is added.
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "SharedFolders.AddToFoldersList")
    End Sub

    ''' <summary>
    ''' Tries the key as given first, then the long-term key, and removes at most one entry; a
    ''' folder found under neither key is ignored without a message.
    ''' </summary>
    Private Sub RemoveFromFolderList(ByVal folderName As String, _
        ByVal folderEntryId As String, ByVal folderStoreId As String)
        Dim longTermEntryId As String

        ' Only keyed entries can be removed. Items added by NativePickFolder or PrepareFolderlist
        ' have no key.
        If (m_folderList.Contains(folderEntryId & ":" & folderStoreId)) Then
            m_folderList.Remove(folderEntryId & ":" & folderStoreId)
            Exit Sub
        End If

        longTermEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)

        ' this code makes sure to delete long-term id folders from the user list
        ' even if the user selected folder In the dialog with the short-term EID.
        If (m_folderList.Contains(longTermEntryId & ":" & folderStoreId)) Then
            m_folderList.Remove(longTermEntryId & ":" & folderStoreId)
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Same keying and duplicate test as AddToFolderList, applied to m_subfoldersWantedList, which
    ''' must exist; ShowIt creates it in multi-folder mode and cmdClear_Click recreates it.
    ''' </summary>
    Private Sub AddToSubfoldersWantedList(ByVal folderName As String, _
        ByVal folderEntryId As String, ByVal folderStoreId As String)
        On Error GoTo PROC_ERR

        Dim myCFolder As CFolder
        Dim longTermEntryId As String

        If folderEntryId.StartsWith("0") Then
            longTermEntryId = folderEntryId
        Else
            longTermEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)
        End If

        If m_subfoldersWantedList.Contains(folderEntryId & ":" & folderStoreId) _
            Or m_subfoldersWantedList.Contains(longTermEntryId & ":" & folderStoreId) _
        Then
            'the folder is already in the folder list
            Exit Sub
        End If

        myCFolder = New CFolder
        myCFolder.Name = folderName
        myCFolder.EntryId = longTermEntryId
        myCFolder.StoreId = folderStoreId
        m_subfoldersWantedList.Add(Item:=myCFolder, _
            key:=longTermEntryId & ":" & folderStoreId)

        Exit Sub

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "SharedFolders.AddToSubfoldersWantedList")
    End Sub

    ''' <summary>
    ''' Mirror of RemoveFromFolderList for the subfolders-wanted list; it has no error handler of
    ''' its own, so a failure is reported by AfterCheck's handler.
    ''' </summary>
    Private Sub RemoveFromSubfoldersWantedList(ByVal folderName As String, _
        ByVal folderEntryId As String, ByVal folderStoreId As String)
        Dim longTermEntryId As String

        If (m_subfoldersWantedList.Contains(folderEntryId & ":" & folderStoreId)) Then
            m_subfoldersWantedList.Remove(folderEntryId & ":" & folderStoreId)
            Exit Sub
        End If

        ' Otherwise try the long-term entry ID of the folder.
        longTermEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)

        If (m_subfoldersWantedList.Contains(longTermEntryId & ":" & folderStoreId)) Then
            m_subfoldersWantedList.Remove(longTermEntryId & ":" & folderStoreId)
        End If
    End Sub

    ''' <summary>
    ''' Recursively tests whether every loaded descendant of rootNode is checked, stopping at the
    ''' first unchecked one; a node without children counts as all checked. A placeholder child is a
    ''' node too, so an unexpanded node passes only if its placeholder is checked.
    ''' </summary>
    Private Function AllChildrenChecked(ByRef rootNode As System.Windows.Forms.TreeNode) As Boolean
        On Error GoTo PROC_ERR
        Dim allChecked As Boolean
        Dim myNode As System.Windows.Forms.TreeNode

        myNode = rootNode.FirstNode

        allChecked = True

        While Not myNode Is Nothing
            If myNode.Checked = False Then
                AllChildrenChecked = False
                myNode = Nothing
                Exit Function
            Else
                allChecked = AllChildrenChecked(myNode)

                If allChecked Then
                    myNode = myNode.NextNode
                Else
                    myNode = Nothing
                End If
            End If
        End While

        Return allChecked

PROC_ERR:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ChooseOutlookFolders.AllChildrenChecked")
    End Function

    ''' <summary>
    ''' Depth-first: adds rootFolder, then every descendant found in MAPI, whether or not it is in
    ''' the tree. Each is keyed "entryId:storeId" and added only if not already listed.
    ''' </summary>
    Private Sub EnumerateAllChildrenIntoList(ByRef rootFolder As RDOFolder)
        On Error GoTo PROC_ERR

        Dim myCFolder As CFolder
        Dim subfolder As RDOFolder
        Dim I As Integer
        Dim folderCount As Integer
        Dim hasChildren As Boolean

        'Add the root folder
        myCFolder = New CFolder
        myCFolder.Name = rootFolder.Name
        myCFolder.EntryId = rootFolder.EntryID
        myCFolder.StoreId = rootFolder.StoreID

        If Not m_folderList.Contains(myCFolder.EntryId & ":" & myCFolder.StoreId) Then m_folderList.Add(Item:=myCFolder, key:=myCFolder.EntryId & ":" & myCFolder.StoreId)
        myCFolder = Nothing

        ' Recursion follows Folders.Count in the store, not what is loaded in the tree. Example:
        ' for A holding B, which holds C, plus an empty D, A is added, the call for B adds B then
        ' C, and D is added directly.
        folderCount = rootFolder.Folders.Count
        For I = 1 To folderCount
            subfolder = rootFolder.Folders.Item(I)

            hasChildren = False
            If Not subfolder.Folders Is Nothing Then
                If subfolder.Folders.Count > 0 Then
                    hasChildren = True
                End If
            End If

            If hasChildren Then
                ' the recursive call adds the subfolder itself
                EnumerateAllChildrenIntoList(subfolder)
            Else
                myCFolder = New CFolder
                myCFolder.Name = subfolder.Name
                myCFolder.EntryId = subfolder.EntryID
                myCFolder.StoreId = subfolder.StoreID
                If Not m_folderList.Contains(myCFolder.EntryId & ":" & myCFolder.StoreId) Then m_folderList.Add(Item:=myCFolder, key:=myCFolder.EntryId & ":" & myCFolder.StoreId)
            End If

            myCFolder = Nothing
            subfolder = Nothing
        Next I


        Exit Sub

' An error stops this level without a message; since it is handled here, a caller higher in the
' recursion continues with its next subfolder.
PROC_ERR:

    End Sub

    ''' <summary>
    ''' Depth-first search for the node whose FullPath equals givenPath, given without the leading
    ''' "\\", starting with theNode itself. An unloaded node whose path appears inside givenPath is
    ''' expanded first, which runs AfterExpand at once and replaces its placeholder with real
    ''' children, so the search can go deeper. Contains is a substring test, so a node such as
    ''' "Mailbox\In" is also loaded while looking for "Mailbox\Inbox".
    ''' </summary>
    Private Function FindRecursive(ByVal givenPath As String, ByVal theNode As System.Windows.Forms.TreeNode) As System.Windows.Forms.TreeNode
        'Return nothing or theNode
        Dim currentNode As System.Windows.Forms.TreeNode

        FindRecursive = Nothing
        If theNode.FullPath = givenPath Then
            FindRecursive = theNode
            Exit Function
        End If

        If theNode.GetNodeCount(False) = 1 Then
            'There is one subfolder
            If theNode.FirstNode.Text = m_expandingSubfoldersText Then
                'If user is expanding subfolder
                If givenPath.Contains(theNode.FullPath) Then
                    theNode.Expand()
                End If
            End If
        End If

        ' A matching child is returned directly; otherwise its subtree is searched, and the first
        ' non-Nothing result ends the loop.
        For Each currentNode In theNode.Nodes
            If currentNode.FullPath = givenPath Then
                FindRecursive = currentNode
                Exit For
            End If

            FindRecursive = FindRecursive(givenPath, currentNode)

            If Not (FindRecursive Is Nothing) Then
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Accepts paths with or without the leading "\\" and searches each top-level store node in
    ''' turn. Example: "\\Mailbox\Inbox" becomes "Mailbox\Inbox" and is matched against
    ''' TreeNode.FullPath, which joins node texts with the tree's PathSeparator.
    ''' </summary>
    Private Function FindNodeAtPath(ByVal givenPath As String) As System.Windows.Forms.TreeNode
        On Error GoTo PROC_ERR

        Dim currentNode As System.Windows.Forms.TreeNode
        FindNodeAtPath = Nothing

        Dim adjustedPath As String

        If givenPath.StartsWith("\\") Then
            adjustedPath = givenPath.Substring(2)
        Else
            adjustedPath = givenPath
        End If

        For Each currentNode In TreeView1.Nodes
            FindNodeAtPath = FindRecursive(adjustedPath, currentNode)

            If Not (FindNodeAtPath Is Nothing) Then
                Exit Function
            End If
        Next

        Exit Function

PROC_ERR:

        YSUtil_MsgBox("Error occurred searching for '" & givenPath & "' .  Reason: " & Err.Description, MsgBoxResult.Ok, "FindNodeAtPath")
        Exit Function
    End Function

    ''' <summary>
    ''' Opens the tree along a FolderPath one level at a time; the first two characters are dropped,
    ''' so givenPath must start with "\\". Example: "\\Mailbox\Inbox\Sub" yields "Mailbox",
    ''' "Mailbox\Inbox" and "Mailbox\Inbox\Sub"; the first is found from the roots, each next one is
    ''' searched under the previous node with FindRecursive, and each found node is fully expanded
    ''' and scrolled into view. While no node has been found yet, the next path is searched from the
    ''' roots again.
    ''' </summary>
    Private Function ExpandToFolder(ByVal givenPath As String) As Boolean

        Dim myPath As System.String
        Dim myParts() As String
        Dim j As Integer
        Dim trimmedPath As System.String
        Dim nextpath As String
        Dim parentNode As System.Windows.Forms.TreeNode
        Dim currentFolderNode As System.Windows.Forms.TreeNode

        'Chop off the leading backslashes
        currentFolderNode = Nothing
        nextpath = ""
        trimmedPath = givenPath.Substring(2)

        myParts = Split(trimmedPath, "\")

        For j = myParts.GetLowerBound(0) To myParts.GetUpperBound(0)
            If nextpath = "" Then
                nextpath = myParts(j)
            Else
                nextpath = (nextpath + "\" + myParts(j))
            End If

            If currentFolderNode Is Nothing Then
                currentFolderNode = FindNodeAtPath(nextpath)
            Else
                parentNode = currentFolderNode
                currentFolderNode = Nothing

                currentFolderNode = FindRecursive(nextpath, parentNode)

                If Not (currentFolderNode Is Nothing) Then
                    currentFolderNode.ExpandAll()
                    currentFolderNode.EnsureVisible()
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Fills ImageList1 with the keyed icons that tree nodes name by string; the sizes are set
    ''' before any image is added. File names are built by plain concatenation, so the "Inbox" image
    ''' comes from "OL2003-Inbox.bmp" in the application's images\Toolbars folder. Image.FromFile
    ''' throws if a file is missing.
    ''' </summary>
    Private Sub LoadImageList()
        ImageList1.ImageSize = New Drawing.Size(18, ImageList1.ImageSize.Height)
        ImageList1.ImageSize = New Drawing.Size(ImageList1.ImageSize.Width, 18)

        Dim olRelease = "OL2003"
        Dim bitmapDir As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "Toolbars", olRelease)

        ImageList1.Images.Add("MailItems", Image.FromFile(bitmapDir & "-Inbox.bmp"))
        ImageList1.Images.Add("PostItems", Image.FromFile(bitmapDir & "-Subfolders.bmp"))
        ImageList1.Images.Add("CalendarItems", Image.FromFile(bitmapDir & "-Calendar.bmp"))
        ImageList1.Images.Add("ContactItems", Image.FromFile(bitmapDir & "-Contacts.bmp"))
        ImageList1.Images.Add("DeletedItems", Image.FromFile(bitmapDir & "-DeletedItems.bmp"))
        ImageList1.Images.Add("Inbox", Image.FromFile(bitmapDir & "-Inbox.bmp"))
        ImageList1.Images.Add("Drafts", Image.FromFile(bitmapDir & "-Drafts.bmp"))
        ImageList1.Images.Add("JournalItems", Image.FromFile(bitmapDir & "-Journal.bmp"))
        ImageList1.Images.Add("JunkEmail", Image.FromFile(bitmapDir & "-JunkEmail.bmp"))
        ImageList1.Images.Add("NoteItems", Image.FromFile(bitmapDir & "-Notes.bmp"))
        ImageList1.Images.Add("Outbox", Image.FromFile(bitmapDir & "-Outbox.bmp"))
        ImageList1.Images.Add("PersonalFolders", Image.FromFile(bitmapDir & "-PersonalFolders.bmp"))
        ImageList1.Images.Add("SentItems", Image.FromFile(bitmapDir & "-SentItems.bmp"))
        ImageList1.Images.Add("Subfolders", Image.FromFile(bitmapDir & "-SubFolders.bmp"))
        ImageList1.Images.Add("TaskItems", Image.FromFile(bitmapDir & "-Tasks.bmp"))
        ImageList1.Images.Add("TopLevelFolders", Image.FromFile(bitmapDir & "-TopLevelFolders.bmp"))

        m_imageListLoaded = True
    End Sub

    ''' <summary>
    ''' Picks an image key for a row of the folder table. Exact English folder names are tested
    ''' first, then prefixes of the DefaultItemType text, and anything else gets "Subfolders".
    ''' Example: a folder named "Inbox" gets "Inbox" whatever its type, while one named "Calendar"
    ''' with type "IPF.Appointment" gets "CalendarItems". The "IPF.Note" test does not catch
    ''' "IPF.StickyNote", which has its own branch.
    ''' </summary>
    Private Function GetContainerFolderImage(ByRef folderFullname As String, ByRef folderDefaultItemType As String) As String
        GetContainerFolderImage = "Subfolders"

        If folderFullname = "Deleted Items" Then
            GetContainerFolderImage = "DeletedItems"
            Exit Function
        End If

        If folderFullname = "Inbox" Then
            GetContainerFolderImage = "Inbox"
            Exit Function
        End If

        If folderFullname = "Drafts" Then
            GetContainerFolderImage = "Drafts"
            Exit Function
        End If

        If folderFullname = "Junk E-mail" Then
            GetContainerFolderImage = "JunkEmail"
            Exit Function
        End If

        If folderFullname = "Outbox" Then
            GetContainerFolderImage = "Outbox"
            Exit Function
        End If

        If folderFullname = "Sent Items" Then
            GetContainerFolderImage = "SentItems"
            Exit Function
        End If

        If (folderDefaultItemType.StartsWith("IPF.Appointment")) Then
            GetContainerFolderImage = "CalendarItems"
            Exit Function
        End If

        If (folderDefaultItemType.StartsWith("IPF.Contact")) Then
            GetContainerFolderImage = "ContactItems"
            Exit Function
        End If

        If (folderDefaultItemType.StartsWith("IPF.Note")) Then
            GetContainerFolderImage = "Subfolders"
            Exit Function
        End If

        If (folderDefaultItemType.StartsWith("IPF.Journal")) Then
            GetContainerFolderImage = "JournalItems"
            Exit Function
        End If

        If (folderDefaultItemType.StartsWith("IPF.StickyNote")) Then
            GetContainerFolderImage = "NoteItems"
            Exit Function
        End If

        If (folderDefaultItemType.StartsWith("IPF.Task")) Then
            GetContainerFolderImage = "TaskItems"
            Exit Function
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Same name tests as GetContainerFolderImage, but for an opened RDOFolder whose
    ''' DefaultItemType is numeric; it is used for folders made with New Folder, and numbers not
    ''' listed fall back to "Subfolders".
    ''' </summary>
    Private Function GetFolderImage(ByRef olFolder As Redemption.RDOFolder) As String
        GetFolderImage = "Subfolders"

        If olFolder.Name = "Deleted Items" Then
            GetFolderImage = "DeletedItems"
            Exit Function
        End If

        If olFolder.Name = "Inbox" Then
            GetFolderImage = "Inbox"
            Exit Function
        End If

        If olFolder.Name = "Drafts" Then
            GetFolderImage = "Drafts"
            Exit Function
        End If

        If olFolder.Name = "Junk E-mail" Then
            GetFolderImage = "JunkEmail"
            Exit Function
        End If

        If olFolder.Name = "Outbox" Then
            GetFolderImage = "Outbox"
            Exit Function
        End If


        If olFolder.Name = "Sent Items" Then
            GetFolderImage = "SentItems"
            Exit Function
        End If

        If (olFolder.DefaultItemType = 1) Then
            GetFolderImage = "CalendarItems"
            Exit Function
        End If

        If olFolder.DefaultItemType = 2 Then
            GetFolderImage = "ContactItems"
            Exit Function
        End If

        If olFolder.DefaultItemType = 7 Then
            GetFolderImage = "ContactItems"
            Exit Function
        End If

        If olFolder.DefaultItemType = 4 Then
            GetFolderImage = "JournalItems"
            Exit Function
        End If

        If olFolder.DefaultItemType = 0 Then
            GetFolderImage = "Subfolders"
            Exit Function
        End If

        If olFolder.DefaultItemType = 5 Then
            GetFolderImage = "NoteItems"
            Exit Function
        End If

        If olFolder.DefaultItemType = 6 Then
            GetFolderImage = "Subfolders"
            Exit Function
        End If

        If olFolder.DefaultItemType = 3 Then
            GetFolderImage = "TaskItems"
            Exit Function
        End If

        Exit Function

    End Function

   ''' <summary>
   ''' Opens a folder by trying, in order, the full path (with "\\" added if missing), the entry ID
   ''' alone, then entry and store IDs together. All errors are suppressed, so a failure in one step
   ''' moves on to the next, and the result is Nothing when none works.
   ''' </summary>
   Public Function GetRDOFolder(ByVal EntryId As String, ByVal StoreId As String, Optional ByVal fullPath As String = "") As Redemption.RDOFolder
       On Error Resume Next

       Dim myRDOFolder As Redemption.RDOFolder = Nothing

       ' First, try to get the folder by full path
       If fullPath <> "" Then
           If fullPath.StartsWith("\\") Then
               myRDOFolder = m_rdoSession.GetFolderFromPath(fullPath)
           Else
               myRDOFolder = m_rdoSession.GetFolderFromPath("\\" & fullPath)
           End If
       End If

       ' If not found, try to get the folder by EntryID
       If myRDOFolder Is Nothing Then
           myRDOFolder = m_rdoSession.GetFolderFromID(EntryId)

           If myRDOFolder Is Nothing Then
               ' If not found, try to get the folder by EntryID AND StoreID
               myRDOFolder = m_rdoSession.GetFolderFromID(EntryId, StoreId)
           End If

           Err.Clear()
       End If

       Return myRDOFolder
   End Function

    ''' <summary>
    ''' Writes through CLog under m_section with the calling method's name; btns is not used.
    ''' </summary>
    Private Sub WriteToLog(ByRef msg As String, ByRef btns As MsgBoxStyle, ByRef functionName As String)
        Dim myCLog As CLog

        myCLog = New CLog
        myCLog.SaveMessage(m_section, functionName, msg, False)
        myCLog = Nothing
    End Sub

    ''' <summary>
    ''' One-shot: stops itself, then clears m_initializing. ShowIt and NativePickFolder start it
    ''' with a 100 ms interval just before their modal call, so events raised while loading or
    ''' preselecting are ignored and those after the tick are handled.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        m_initializing = False

    End Sub

End Class
