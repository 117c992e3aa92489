' Lets the user pick one or several Outlook folders from a lazily loaded tree of the MAPI stores,
' with a checkable recently-used list; a setting can hand the pick to Redemption's folder dialog
' instead. Callers set Application, MainLabel, SingleFolderOnly and folderList, then call ShowIt,
' which rebuilds the controls, loads and pre-checks the tree and shows the form modally. Tree
' checks, selection and history ticks feed m_folderList, keyed "EntryId:StoreId", while
' m_initializing mutes those handlers during bulk changes until Timer1 clears it. On OK the list
' is settled, saved to history and passed out through FoldersChosen before the form hides.
Option Strict Off
Option Explicit On

Public Class frmChooseOutlookFoldersWithHistory
    ''' <summary>
    ''' Used only as the title of the message boxes shown when a folder picked from the search
    ''' results cannot be resolved.
    ''' </summary>
    Private Const m_friendlyName As String = "Elneto Software"
    ''' <summary>
    ''' Registry section for this form's own settings: the native-picker switch, the folder-cache
    ''' flush flag, the language strings and the native dialog's geometry. The recently-used paths
    ''' and the history lines are stored under Globals_Renamed.m_section instead.
    ''' </summary>
    Private Const m_engineSection As String = "ElnetoSoftware"
    ''' <summary>
    ''' Text of the placeholder child that marks a node whose subfolders have not been read yet.
    ''' ShowIt replaces it with a localized string before the tree is built. AfterExpand and
    ''' FindRecursive detect an unloaded node by a single child with exactly this text, so the value
    ''' must not change between adding placeholders and testing them.
    ''' </summary>
    Private m_expandingSubfoldersText As String = "Expanding Subfolders..."
    ''' <summary>
    ''' WithEvents so OnBeforeClose and OnSelectFolder below receive the dialog's events. It is
    ''' assigned only inside NativePickFolder and released there once the dialog returns.
    ''' </summary>
    Private WithEvents m_pickFoldersDialog As Redemption.RDOSelectFoldersDialog
    ''' <summary>
    ''' Its MAPIOBJECT is handed to every RDO session created here, so the Application setter must
    ''' run before ShowIt.
    ''' </summary>
    Private m_nameSpace As Microsoft.Office.Interop.Outlook.NameSpace
    ''' <summary>
    ''' Shared by every folder lookup in the form, including GetRDOFolder. ShowIt and
    ''' NativePickFolder each replace it with a new session, so a value set through the RDOSession
    ''' property does not survive a showing.
    ''' </summary>
    Private m_rdoSession As Redemption.RDOSession
    ''' <summary>
    ''' Last node selected or expanded. cmdNewFolder_Click creates the new folder under it, and
    ''' ShowIt sets it to the default Inbox node when no folders were supplied.
    ''' </summary>
    Private m_node As System.Windows.Forms.TreeNode
    Private m_parent As System.Windows.Forms.TreeNode
    ''' <summary>
    ''' Found while GetFolderNames adds nodes, by matching the default Inbox's entry ID and store
    ''' ID. ShowIt clears it on each showing and bolds, selects and checks it when the caller
    ''' supplied no folders.
    ''' </summary>
    Private m_defaultInboxNode As System.Windows.Forms.TreeNode
    ''' <summary>
    ''' The Inbox store ID is taken from the folder's Store.EntryID, the same kind of value that
    ''' GetFolderNames reads into the StoreId column and compares as plain text.
    ''' </summary>
    Private m_defaultInboxEntryId As String
    Private m_defaultInboxStoreId As String
    Private m_defaultInboxFullPath As String
    Private m_defaultInboxName As String
    Private m_defaultContactsName As String
    Private m_defaultContactsEntryId As String
    Private m_defaultContactsStoreId As String
    ''' <summary>
    ''' This and the Drafts, Conflicts, Sync Issues and Journal fields below are filled the first
    ''' time IsInvalidFolder needs them; an empty name means the default folder has not been fetched
    ''' yet.
    ''' </summary>
    Private m_defaultOutboxFolderName As String
    Private m_defaultOutboxEntryId As String
    Private m_defaultOutboxStoreId As String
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
    ''' Keys are "EntryId:StoreId" and each value holds Name, EntryId and StoreId. The folderList
    ''' setter keys a caller-supplied list that way, whatever its own keys.
    ''' </summary>
    Private m_folderList As System.Collections.Generic.Dictionary(Of String, CFolder)
    ''' <summary>
    ''' Built by CreateFolderListFullPaths just before the tree is loaded. Values are RDO FolderPath
    ''' strings that start with "\\", which is why IsNodeInFolderList adds that prefix to a node's
    ''' FullPath before comparing.
    ''' </summary>
    Private m_folderListFullPaths As System.Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Folders checked with Ctrl held. PrepareFolderlist adds each of them and all of its
    ''' descendants to m_folderList on OK, whether or not those descendants are checked in the tree.
    ''' </summary>
    Private m_subfoldersWantedList As System.Collections.Generic.Dictionary(Of String, CFolder)
    Private m_mainLabel As String
    ''' <summary>
    ''' ShowIt resets these outcome flags. PrepareFolderlist tests them in a fixed order: deleted,
    ''' recently-used pick, search-result pick, cancelled, and only then reads the tree.
    ''' </summary>
    Private m_cancelled As Boolean
    Private m_deleted As Boolean
    Private m_pickedMRU As Boolean
    Private m_pickedSelectedFolder As Boolean
    Private m_errorOccurred As Boolean
    Private m_olVersion As String
    Private m_imageListLoaded As Boolean
    ''' <summary>
    ''' Path in the "\\Store\Folder" form. It is written when a single folder is confirmed, and
    ''' ShowIt finds, checks and scrolls to it on the next showing.
    ''' </summary>
    Private m_lastFolderChosen As String
    Private m_keepGoing As Boolean
    Private m_recordset As ADODB.Recordset
    ''' <summary>
    ''' While True, BeforeCheck, BeforeSelect, AfterCheck and the native dialog's OnSelectFolder
    ''' return at once, so checks and selections made by code do not edit the lists or raise
    ''' prompts. It is set at the start of a showing and cleared by Timer1_Tick about 100 ms after
    ''' the timer starts, which is after the modal window is running.
    ''' </summary>
    Private m_initializing As Boolean
    ''' <summary>
    ''' Filled by YSUtil_LoadLanguageStrings on each showing and read by number through
    ''' YSUtil_GetHelpForControl for captions, labels and messages. It is also passed to the
    ''' new-folder dialog.
    ''' </summary>
    Private m_langStrings As System.Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' ShowIt sets this False, and GetFolderNames sets it True when it checks a node found in the
    ''' supplied list while loading the tree. If that happens, ShowIt skips its own pass that
    ''' expands to and checks each supplied folder.
    ''' </summary>
    Private m_ensureVisibleCalled As Boolean
    ''' <summary>
    ''' In single mode the tree has no checkboxes, the selected node is the pick and BeforeSelect
    ''' validates each selection; otherwise checkboxes and the Ctrl gestures in AfterCheck are used.
    ''' </summary>
    Private m_singleFolderOnly As Boolean

    ''' <summary>
    ''' Raised from OK, Delete, Escape and the native path with the current m_folderList. Escape
    ''' passes the list unchanged, and Cancel raises nothing.
    ''' </summary>
    Public Event FoldersChosen(ByRef foldersSelected As System.Collections.Generic.Dictionary(Of String, CFolder))

    ''' <summary>
    ''' Must be set before ShowIt, because lblMain is recreated on each showing and the text is
    ''' copied in then; the native dialog uses it as its label caption too.
    ''' </summary>
    Public WriteOnly Property MainLabel() As String
        Set(ByVal Value As String)
            m_mainLabel = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be assigned before ShowIt or Terminate; it records the version and the MAPI namespace
    ''' and keeps no reference to the application object itself.
    ''' </summary>
    Public WriteOnly Property Application() As Microsoft.Office.Interop.Outlook.Application
        Set(ByVal Value As Microsoft.Office.Interop.Outlook.Application)
            ' Only the first two characters of the version string are kept.
            m_olVersion = Value.Version
            m_olVersion = Strings.Left(m_olVersion, 2)
            m_nameSpace = Nothing
            ' This namespace's MAPIOBJECT is what attaches each RDO session to the logged-on
            ' Outlook profile.
            m_nameSpace = Value.GetNamespace("MAPI")
        End Set
    End Property

    ''' <summary>
    ''' Exposes the session created by the last showing.
    ''' </summary>
    Public Property RDOSession() As Redemption.RDOSession
        Get
            Return m_rdoSession
        End Get
        Set(ByVal Value As Redemption.RDOSession)
            m_rdoSession = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds a path in the "\\Store\Folder" form; a caller can preset it to have ShowIt check that
    ''' folder on opening.
    ''' </summary>
    Public Property LastFolderChosen() As String
        Get
            Return m_lastFolderChosen
        End Get
        Set(ByVal Value As String)
            m_lastFolderChosen = Value
        End Set
    End Property

    ''' <summary>
    ''' Reset to False at the start of every ShowIt.
    ''' </summary>
    Public ReadOnly Property ErrorOccurred() As Boolean
        Get
            Return m_errorOccurred
        End Get
    End Property

    ''' <summary>
    ''' The list is a copy of the caller's dictionary keyed "EntryId:StoreId", whatever the caller's
    ''' keys, so Cancel leaves that alone. Each entry is then passed to AddToFolderList, which finds
    ''' that key and adds nothing while the list is enumerated.
    ''' </summary>
    Public Property folderList() As System.Collections.Generic.Dictionary(Of String, CFolder)
        Get
            Return m_folderList
        End Get
        Set(ByVal Value As System.Collections.Generic.Dictionary(Of String, CFolder))
            m_folderList = Nothing
            m_folderList = New System.Collections.Generic.Dictionary(Of String, CFolder)
            ' ToDictionary builds a fresh dictionary from the caller's values and throws if two of
            ' them share the same EntryId and StoreId, so duplicate folders cannot be passed in.
            m_folderList = Value.Values.ToDictionary(Function(f) f.EntryId & ":" & f.StoreId)
            Dim item As System.Collections.Generic.KeyValuePair(Of String, CFolder)
            With m_folderList
                For Each item In m_folderList
                    AddToFolderList(item.Value.Name, item.Value.EntryId, item.Value.StoreId)
                Next
            End With
            ' Clears only the setter's own parameter; the caller's reference is unaffected.
            Value = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Read by ShowIt, NativePickFolder, BeforeSelect and PrepareFolderlist, so set it before
    ''' ShowIt.
    ''' </summary>
    Public Property SingleFolderOnly() As Boolean
        Get
            Return m_singleFolderOnly
        End Get
        Set(ByVal Value As Boolean)
            m_singleFolderOnly = Value
        End Set
    End Property

    ''' <summary>
    ''' Hiding a form shown with ShowDialog ends its modal loop, so ShowIt returns while the
    ''' instance and its fields stay alive for the next showing.
    ''' </summary>
    Public Sub HideIt()
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Releases the session, namespace and list references and then closes the form, so it should
    ''' be the last call on the instance.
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
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs Redemption's own folder-selection dialog in place of the tree. It creates a session,
    ''' pre-selects the folders in m_folderList, shows the dialog modally and, if the user confirms,
    ''' rebuilds m_folderList from the selection. It returns True only on confirmation; ShowIt
    ''' raises FoldersChosen afterwards either way.
    ''' </summary>
    Private Function NativePickFolder() As Boolean
        On Error GoTo ErrHandler
        NativePickFolder = False
        ' Keeps OnSelectFolder from validating the folders selected below; the timer started
        ' before Display clears the flag once the dialog is up.
        m_initializing = True
        ' A new session for this dialog, attached to the Outlook namespace's MAPI object so it
        ' sees the same stores and replaces m_rdoSession.
        m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        m_rdoSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT
        m_pickFoldersDialog = m_rdoSession.GetSelectFoldersDialog
        m_pickFoldersDialog.AllowSizing = True
        m_pickFoldersDialog.Caption = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 218)
        m_pickFoldersDialog.LabelCaption = m_mainLabel
        m_pickFoldersDialog.NewCaption = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 222)
        m_pickFoldersDialog.ShowNewButton = True
        m_pickFoldersDialog.ShowParentFolders = True
        m_pickFoldersDialog.ShowPublicFolders = True
        Dim myRDOFolder As Redemption.RDOFolder2
        Dim myFolder As CFolder
        Dim index As Integer
        Dim entryId As String
        Dim storeId As String
        myRDOFolder = Nothing
        ' In single mode only the first folder of the list is pre-selected.
        If m_singleFolderOnly Then
            m_pickFoldersDialog.AllowMultipleSelection = False
            If m_folderList Is Nothing = False Then
                If m_folderList.Count > 0 Then
                    myFolder = m_folderList.Values.First()
                    entryId = myFolder.EntryId
                    storeId = myFolder.StoreId
                    ' "Uninitialized" marks a folder known only by name. Only "Inbox" and
                    ' "Contacts" map to default folders; any other name shows a message and leaves
                    ' myRDOFolder as Nothing, so the pre-selection is skipped and logged below.
                    If entryId = "Uninitialized" Then
                        If myFolder.Name = "Inbox" Then
                            myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                        Else
                            If myFolder.Name = "Contacts" Then
                                myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts)
                            Else
                                Globals_Renamed.YSUtil_MsgBox("Error occurred trying to fetch IDs of folder '" & myFolder.Name & "'" & ".  Reason: " & Err.Description, , Globals_Renamed.m_section & "..NativePickFolder")
                            End If
                        End If
                    Else
                        ' A lookup failure here is swallowed and leaves myRDOFolder as Nothing; an
                        ' empty store ID uses the one-argument form of GetFolderFromID.
                        On Error Resume Next
                        If storeId = "" Then
                            myRDOFolder = m_rdoSession.GetFolderFromID(entryId)
                        Else
                            myRDOFolder = m_rdoSession.GetFolderFromID(entryId, storeId)
                        End If
                        Err.Clear()
                        On Error GoTo ErrHandler
                    End If
                    If myRDOFolder Is Nothing = False Then
                        m_pickFoldersDialog.SelectedFolder = myRDOFolder
                    Else
                        WriteToLog("Error occurred pre-selecting folder '" & myFolder.Name & "'...continuing", MsgBoxStyle.OkCancel, "NativePickFolder")
                    End If
                End If
            End If
        Else
            ' In multi mode every listed folder is pre-selected by entry ID alone.
            m_pickFoldersDialog.AllowMultipleSelection = True
            If m_folderList Is Nothing = False Then
                If m_folderList.Count > 0 Then
                    For Each myFolder In m_folderList.Values
                        entryId = myFolder.EntryId
                        ' For the two named placeholders, the real entry ID of the default folder
                        ' replaces "Uninitialized" before it is added to the selection.
                        If entryId = "Uninitialized" Then
                            If myFolder.Name = "Inbox" Then
                                myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                                entryId = myRDOFolder.EntryID
                            Else
                                If myFolder.Name = "Contacts" Then
                                    myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts)
                                    entryId = myRDOFolder.EntryID
                                Else
                                    Globals_Renamed.YSUtil_MsgBox("Error occurred trying to fetch IDs of folder '" & myFolder.Name & "'" & ".  Reason: " & Err.Description, , Globals_Renamed.m_section & "...NativePickFolder")
                                End If
                            End If
                            myRDOFolder = Nothing
                        End If
                        ' An empty entry ID cannot be pre-selected, so it is only logged.
                        If entryId = "" = False Then
                            m_pickFoldersDialog.SelectedEntryIds.Add(entryId)
                        Else
                            WriteToLog("Error occurred pre-selecting multi-folder '" & myFolder.Name & "'", MsgBoxStyle.OkCancel, "NativePickFolder")
                        End If
                        myFolder = Nothing
                    Next
                End If
            End If
        End If
        ' Started just before the modal Display call, so Timer1_Tick clears m_initializing while
        ' the dialog is running, after its pre-selection has been applied.
        Timer1.Interval = 100
        Timer1.Start()
        WriteToLog("Showing folders window", , "frmChooseOutlookFolders5.NativePickFolder")
        Dim result As Boolean = m_pickFoldersDialog.Display()
        WriteToLog("Back from showing folders window", , "frmChooseOutlookFolders5.NativePickFolder")
        ' On cancel m_folderList is left exactly as it was and the function returns False.
        If result Then
            If m_pickFoldersDialog.AllowMultipleSelection = False Then
                ' A confirmed pick replaces the whole list, each entry keyed by the resolved
                ' folder's EntryID and StoreID.
                m_folderList = Nothing
                m_folderList = New System.Collections.Generic.Dictionary(Of String, CFolder)
                myRDOFolder = m_pickFoldersDialog.SelectedFolder
                myFolder = New CFolder
                myFolder.Name = myRDOFolder.Name
                myFolder.EntryId = myRDOFolder.EntryID
                myFolder.StoreId = myRDOFolder.StoreID
                m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)
                myFolder = Nothing
                myRDOFolder = Nothing
            Else
                m_folderList = Nothing
                m_folderList = New System.Collections.Generic.Dictionary(Of String, CFolder)
                Dim howMany As Integer = m_pickFoldersDialog.SelectedEntryIds.Count
                ' SelectedEntryIds is read from index 1 to Count. IDs that no longer resolve to a
                ' folder are dropped from the result.
                For index = 1 To howMany
                    entryId = m_pickFoldersDialog.SelectedEntryIds.Item(index)
                    myRDOFolder = m_rdoSession.GetFolderFromID(entryId)
                    If myRDOFolder Is Nothing = False Then
                        myFolder = New CFolder
                        myFolder.Name = myRDOFolder.Name
                        myFolder.EntryId = myRDOFolder.EntryID
                        myFolder.StoreId = myRDOFolder.StoreID
                        m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)
                        myFolder = Nothing
                    End If
                    myRDOFolder = Nothing
                Next
            End If
            NativePickFolder = True
        End If
        WriteToLog("Setting folders window to nothing", , "frmChooseOutlookFolders5.NativePickFolder")
        ' Releasing the dialog also stops its event handlers from running.
        m_pickFoldersDialog = Nothing
        Exit Function
' Any failure shows a message, clears m_initializing and returns False, the value set at the
' start.
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, Globals_Renamed.m_section & ".NativePickFolder")
        m_initializing = False
        Exit Function
    End Function

    ''' <summary>
    ''' Saves the dialog's position and size under m_engineSection as it closes, and logs them.
    ''' </summary>
    Private Sub m_pickFoldersDialog_OnBeforeClose(ByRef Cancel As Boolean) Handles m_pickFoldersDialog.OnBeforeClose
        SaveSetting(Globals_Renamed.GetAppTitle(), m_engineSection, "ChooseOutlookFoldersTop", m_pickFoldersDialog.Top)
        SaveSetting(Globals_Renamed.GetAppTitle(), m_engineSection, "ChooseOutlookFoldersLeft", m_pickFoldersDialog.Left)
        SaveSetting(Globals_Renamed.GetAppTitle(), m_engineSection, "ChooseOutlookFoldersHeight", m_pickFoldersDialog.Height)
        SaveSetting(Globals_Renamed.GetAppTitle(), m_engineSection, "ChooseOutlookFoldersWidth", m_pickFoldersDialog.Width)
        WriteToLog("Set location and size (top): " & m_pickFoldersDialog.Top, , "frmChooseOutlookFolders5.OnBeforeClose")
        WriteToLog("Set location and size (left): " & m_pickFoldersDialog.Left, , "frmChooseOutlookFolders5.OnBeforeClose")
        WriteToLog("Set location and size (height): " & m_pickFoldersDialog.Height, , "frmChooseOutlookFolders5.OnBeforeClose")
        WriteToLog("Set location and size (width): " & m_pickFoldersDialog.Width, , "frmChooseOutlookFolders5.OnBeforeClose")
    End Sub

    ''' <summary>
    ''' Decides whether the native dialog's OK button is enabled for the folder just selected. Store
    ''' roots, search folders and folders whose path has a single part are refused with their own
    ''' messages before IsInvalidFolder runs its Outbox and warning checks. While m_initializing is
    ''' True nothing is checked and EnableOkButton keeps the value passed in.
    ''' </summary>
    Private Sub m_pickFoldersDialog_OnSelectFolder(ByVal Folder As Redemption.RDOFolder, ByRef EnableOkButton As Boolean) Handles m_pickFoldersDialog.OnSelectFolder
        On Error GoTo ErrHandler
        Dim myRDOFolder As Redemption.RDOFolder2
        If m_initializing = False Then
            If Folder.FolderKind = Redemption.rdoFolderKind.fkRoot Then
                MsgBox("Root mailbox folders cannot be selected.  Please choose another folder.", , "Choose Folders")
                EnableOkButton = False
            Else
                If Folder.FolderKind = Redemption.rdoFolderKind.fkSearch Then
                    MsgBox("Search folders cannot be selected.  Please choose another folder.", , "Choose Folders")
                    EnableOkButton = False
                Else
                    myRDOFolder = Folder
                    ' Removing "\\" leaves "Store\Inbox" for "\\Store\Inbox", which still contains
                    ' a separator and passes, while "\\Store" becomes "Store" and is refused as a
                    ' root.
                    Dim myFolderPath As String = myRDOFolder.FolderPath
                    myFolderPath = myFolderPath.Replace("\\", "")
                    WriteToLog("Checking folder validity for " & myFolderPath, , "frmChooseOutlookFolders5.OnSelectFolder")
                    If myFolderPath.Contains("\") = False Then
                        MsgBox("Root folders cannot be selected.  Please choose another folder.", , "Choose Folders")
                        EnableOkButton = False
                    Else
                        ' IsInvalidFolder may show a Yes/No warning for Drafts, Conflicts, Sync
                        ' Issues or Journal, and answering No keeps OK disabled.
                        If IsInvalidFolder(Folder) Then
                            MsgBox("This folder cannot be selected.  Please choose another folder.", , "Choose Folders")
                            EnableOkButton = False
                        Else
                            EnableOkButton = True
                        End If
                    End If
                End If
            End If
        End If
        Exit Sub
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , Globals_Renamed.m_section & ".m_pickFoldersDialog_OnSelectFolder")
    End Sub

    ''' <summary>
    ''' Converts twips to pixels with the form's horizontal DPI. On error it shows two messages and
    ''' returns 0.
    ''' </summary>
    Private Function TwipsToPixelsX(ByVal Twips As Integer) As Integer
        On Error GoTo ErrHandler
        Dim currentGraphics As System.Drawing.Graphics
        Dim Pixels As Integer = 0
        currentGraphics = CreateGraphics()
        ' 1440 twips make an inch, so 350 twips at 96 DPI give 350 * 96 / 1440 = 23.33, which CInt
        ' rounds to 23 pixels.
        Pixels = CInt(Twips * currentGraphics.DpiX / 1440)
        currentGraphics.Dispose()
        TwipsToPixelsX = Pixels
        Exit Function
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, Globals_Renamed.m_section & ".TwipsToPixelsX")
        Globals_Renamed.YSUtil_MsgBox("Twips: " & CStr(Twips), MsgBoxResult.Ok, Globals_Renamed.m_section & ".TwipsToPixelsX")
    End Function

    ''' <summary>
    ''' Handles OK on the search tab. With m_pickedMRU set it only checks that the first listed
    ''' folder still resolves. Otherwise it resolves the path selected in lstSearchResults, makes it
    ''' the only entry of m_folderList, sets m_pickedSelectedFolder so PrepareFolderlist keeps that
    ''' list, and records the path in the recently-used settings.
    ''' </summary>
    Private Sub SimulateSelectedFolderOKClick()
        On Error GoTo ErrHandler
        If m_deleted Then Exit Sub
        Dim selectedFolder As String
        Dim myRDOSession As Redemption.RDOSession
        Dim myRDOFolder As Redemption.RDOFolder2
        Dim index As Integer
        Dim myFolder As CFolder
        Dim foundCount As Integer
        Dim myFullFolderPath As String
        Dim YSAppTitle As String
        ' A folder that no longer resolves shows two messages and leaves m_folderList unchanged.
        If m_pickedMRU = True Then
            myFolder = m_folderList.Values.First()
            myRDOSession = CreateObject("SSOutlook.SSRDOSession")
            myRDOSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT
            myRDOFolder = GetRDOFolder(myFolder.EntryId, myFolder.StoreId)
            If myRDOFolder Is Nothing Then
                MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 216), , m_friendlyName)
                Globals_Renamed.YSUtil_MsgBox("Error occurred.  Could not retrieve folder from MRU List: '" & myFolder.Name & "'", MsgBoxResult.Ok, Globals_Renamed.m_section & ".cmdSelectedFolderOK")
                myRDOFolder = Nothing
                myRDOSession = Nothing
                myFolder = Nothing
                Exit Sub
            End If
            myRDOFolder = Nothing
            myRDOSession = Nothing
        Else
            If m_cancelled Then Exit Sub
            ' CStr of no selection gives an empty string, so without a selected result nothing
            ' changes and the tree state decides the outcome.
            selectedFolder = CStr(lstSearchResults.SelectedItem)
            If selectedFolder = "" = False Then
                myRDOSession = CreateObject("SSOutlook.SSRDOSession")
                myRDOSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT
                myRDOFolder = myRDOSession.GetFolderFromPath(selectedFolder)
                If myRDOFolder Is Nothing = False Then
                    m_folderList = Nothing
                    m_folderList = New System.Collections.Generic.Dictionary(Of String, CFolder)
                    myFolder = New CFolder
                    myFolder.Name = myRDOFolder.Name
                    myFullFolderPath = myRDOFolder.FolderPath
                    WriteToLog("myRDOFolder.FolderPath: " & myFullFolderPath, , "cmdSelectedFolder_Click")
                    ' The path is stored with a leading "\\" so it compares equal to the stored
                    ' recently-used entries and to what PrepareFolderlist stores.
                    If Strings.Left(myRDOFolder.FolderPath, 2) <> "\\" Then
                        myFullFolderPath = "\\" & myRDOFolder.FolderPath
                    End If
                    myFolder.EntryId = myRDOFolder.EntryID
                    myFolder.StoreId = myRDOFolder.StoreID
                    m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)
                    myFolder = Nothing
                    m_pickedMRU = False
                    m_keepGoing = False
                    m_pickedSelectedFolder = True
                Else
                    MsgBox("Folder not found or permission not granted.  Please select another folder or choose Cancel and manually file this email.", , m_friendlyName)
                    Globals_Renamed.YSUtil_MsgBox("Error occurred.  Could not retrieve folder from path '" & selectedFolder & "'", MsgBoxResult.Ok, Globals_Renamed.m_section & ".cmdSelectedFolderOK")
                    myRDOFolder = Nothing
                    myRDOSession = Nothing
                    Exit Sub
                End If
                myRDOFolder = Nothing
                myRDOSession = Nothing
                ' Only a resolved search result reaches the recently-used update; any failure
                ' above has already left the Sub.
                If m_pickedSelectedFolder Then
                    YSAppTitle = CYSUtil.YSUtil_GetAppTitle()
                    ' Slots "MRUFolder1" to "MRUFolder20" are searched in order and the search
                    ' stops at the first empty slot. A non-zero result from YSUtil_Compare counts
                    ' as a match.
                    For index = 1 To 20
                        Dim mruFolderPath As String = GetSetting(YSAppTitle, Globals_Renamed.m_section, "MRUFolder" & CStr(index), "")
                        If mruFolderPath = "" Then Exit For
                        WriteToLog("Comparing " & myFullFolderPath & " and " & mruFolderPath, , "ChooseOutlookFolder")
                        foundCount = CYSUtil.YSUtil_Compare(myFullFolderPath, mruFolderPath)
                        If foundCount Then
                            WriteToLog("Found it in the list", , "ChooseOutlookFolder")
                            Exit For
                        End If
                    Next
                    If foundCount = 0 Then
                        WriteToLog("Did not find it in the list...adding it", , "ChooseOutlookFolder")
                        ' Copies each slot one place down, from 20 to 1, so no slot is overwritten
                        ' before it is read; slot 21 receives the old slot 20 and empty slots are
                        ' copied as empty strings. With A in slot 1 and B in slot 2, A moves to 2,
                        ' B to 3, and slot 1 is then free for the new folder.
                        For index = 20 To 1 Step -1
                            Dim mruFolderPath As String = GetSetting(YSAppTitle, Globals_Renamed.m_section, "MRUFolder" & CStr(index), "")
                            Dim mruEntryId As String = GetSetting(YSAppTitle, Globals_Renamed.m_section, "MRUEntryId" & CStr(index), "")
                            Dim mruStoreId As String = GetSetting(YSAppTitle, Globals_Renamed.m_section, "MRUStoreId" & CStr(index), "")
                            SaveSetting(YSAppTitle, Globals_Renamed.m_section, "MRUFolder" & CStr(index + 1), mruFolderPath)
                            SaveSetting(YSAppTitle, Globals_Renamed.m_section, "MRUEntryId" & CStr(index + 1), mruEntryId)
                            SaveSetting(YSAppTitle, Globals_Renamed.m_section, "MRUStoreId" & CStr(index + 1), mruStoreId)
                        Next
                        ' The list was just rebuilt with this folder as its only entry, so First
                        ' returns it.
                        myFolder = m_folderList.Values.First()
                        SaveSetting(YSAppTitle, Globals_Renamed.m_section, "MRUFolder1", myFullFolderPath)
                        SaveSetting(YSAppTitle, Globals_Renamed.m_section, "MRUEntryId1", myFolder.EntryId)
                        SaveSetting(YSAppTitle, Globals_Renamed.m_section, "MRUStoreId1", myFolder.StoreId)
                        myFolder = Nothing
                    End If
                    ' Remembered so the next ShowIt opens at this folder.
                    m_lastFolderChosen = myFullFolderPath
                End If
            End If
        End If
        Exit Sub
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, Globals_Renamed.m_section & ".SimulateSelectedFolderOkClick")
        Exit Sub
    End Sub

    ''' <summary>
    ''' The steps run in order: the search tab pick, the outcome flags, the saved tab index,
    ''' PrepareFolderlist to settle m_folderList, then SaveHistoryList, so the history records the
    ''' settled list, including descendants added for Ctrl-checked folders, before FoldersChosen is
    ''' raised and the form hides.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        If vsIndexTab1.SelectedIndex = 1 Then
            SimulateSelectedFolderOKClick()
        End If
        m_cancelled = False
        m_keepGoing = False
        SaveSetting(CYSUtil.YSUtil_GetAppTitle, Globals_Renamed.m_section, "LastFolderTabShown", vsIndexTab1.SelectedIndex)
        ' Must follow the flag changes above, since PrepareFolderlist chooses its branch from
        ' them.
        PrepareFolderlist()

        'Add to the history list
        SaveHistoryList()

        RaiseEvent FoldersChosen(m_folderList)
        HideIt()
    End Sub

    ''' <summary>
    ''' Raises no event and leaves m_folderList as it is; hiding the form ends ShowIt's modal wait.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        m_cancelled = True
        m_keepGoing = False
        HideIt()
    End Sub

    ''' <summary>
    ''' Marks the outcome as deleted, so PrepareFolderlist replaces the list with the default
    ''' Deleted Items folder alone before FoldersChosen is raised.
    ''' </summary>
    Private Sub cmdDeleteTheEmail_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        m_deleted = True
        m_cancelled = False
        m_keepGoing = False
        PrepareFolderlist()
        RaiseEvent FoldersChosen(m_folderList)
        HideIt()
    End Sub

    ''' <summary>
    ''' Clears the check on a node and then, depth first, on each descendant. Children that were
    ''' collapsed before the call are collapsed again afterwards. An error stops the walk at that
    ''' level after a message.
    ''' </summary>
    Private Sub UncheckNodeAndChildren(ByVal theNode As System.Windows.Forms.TreeNode)
        On Error GoTo ErrHandler
        theNode.Checked = False
        Dim index As Integer
        WriteToLog("Clearing " & theNode.FullPath, , "UncheckNodeAndChildren")
        For index = 1 To theNode.Nodes.Count
            ' TreeNode.Nodes is zero-based, hence index - 1.
            Dim childNode As System.Windows.Forms.TreeNode = theNode.Nodes(index - 1)
            Dim collapseIt As Boolean = False
            If childNode.IsExpanded = False Then
                collapseIt = True
            End If
            UncheckNodeAndChildren(childNode)
            If collapseIt Then childNode.Collapse()
            childNode = Nothing
        Next
        Exit Sub
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , Globals_Renamed.m_section & ".UncheckNodeAndChildren")
        Exit Sub
    End Sub

    ''' <summary>
    ''' m_initializing keeps AfterCheck from editing lists while everything is unchecked, and the
    ''' lists are reset directly instead. Unticking the recently-used lines also unchecks their nodes
    ''' through ItemCheck.
    ''' </summary>
    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        On Error GoTo ErrHandler
        m_initializing = True
        m_folderList = Nothing
        m_folderList = New System.Collections.Generic.Dictionary(Of String, CFolder)
        m_subfoldersWantedList = New System.Collections.Generic.Dictionary(Of String, CFolder)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        TreeView1.BeginUpdate()
        Dim index As Integer
        ' Each top-level node that is collapsed is fully expanded first. ExpandAll raises
        ' AfterExpand for each node it opens, which replaces placeholders with the real
        ' subfolders, so the unloaded levels are fetched before being unchecked; the node is
        ' collapsed again afterwards.
        For index = 1 To TreeView1.Nodes.Count
            Dim childNode As System.Windows.Forms.TreeNode = TreeView1.Nodes(index - 1)
            Dim collapseIt As Boolean = False
            If childNode.IsExpanded = False Then
                childNode.ExpandAll()
                childNode.EnsureVisible()
                collapseIt = True
            End If
            UncheckNodeAndChildren(childNode)
            If collapseIt Then childNode.Collapse()
            childNode = Nothing
        Next
        TreeView1.EndUpdate()
        For index = 0 To CLBRecentlyUsed.Items.Count - 1
            CLBRecentlyUsed.SetItemChecked(index, False)
        Next
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        m_initializing = False
        Exit Sub
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , Globals_Renamed.m_section & ".ClearAll")
        TreeView1.EndUpdate()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        m_initializing = False
        Exit Sub
    End Sub

    ''' <summary>
    ''' Remembers the selected node as the parent for a new folder.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        m_node = Nothing
        m_node = e.Node
    End Sub

    ''' <summary>
    ''' Creates a subfolder under the selected node after asking for a name in frmNewOutlookFolder.
    ''' A node's Name holds its folder's entry ID and its Tag the store ID, which is how the parent
    ''' folder is found and how the new child node is labelled. currentLine only tells the error
    ''' message which step failed.
    ''' </summary>
    Private Sub cmdNewFolder_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNewFolder.Click
        On Error GoTo ErrHandler
        Dim currentLine As Integer = 2
        If m_node Is Nothing Then
            Dim helpMessage As String = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 228)
            Dim helpTitle As String = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 229)
            MsgBox(helpMessage, , helpTitle)
            Exit Sub
        End If
        ' m_node is also set when a node is expanded, so it may not be the selected node; the new
        ' folder must go under a selected node.
        If m_node.IsSelected = False Then
            Dim helpMessage As String = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 230)
            Dim helpTitle As String = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 229)
            MsgBox(helpMessage, , helpTitle)
            Exit Sub
        End If
        ' Expanding first replaces a placeholder with the real children. A child added while the
        ' placeholder was still there would give the node two children, and AfterExpand, which
        ' only loads a node with exactly one placeholder child, would then never load the rest.
        m_node.Expand()
        m_node.EnsureVisible()
        Dim myParent As New CFolder
        myParent.Name = m_node.Text
        myParent.EntryId = m_node.Name
        ' The store ID comes from the node's Tag, set when the node was added.
        myParent.StoreId = m_node.Tag
        currentLine = 4
        Dim myRDOFolder As Redemption.RDOFolder = GetRDOFolder(myParent.EntryId, myParent.StoreId)
        If myRDOFolder Is Nothing = False Then
            Dim myForm As New frmNewOutlookFolder
            ' The folder's DefaultItemType picks the language string used as the type name in the
            ' new-folder dialog; 0 and any value not listed share the same string.
            If myRDOFolder.DefaultItemType = 1 Then
                myForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 231)
            Else
                If myRDOFolder.DefaultItemType = 2 Then
                    myForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 232)
                Else
                    If myRDOFolder.DefaultItemType = 4 Then
                        myForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 233)
                    Else
                        If myRDOFolder.DefaultItemType = 0 Then
                            myForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 234)
                        Else
                            If myRDOFolder.DefaultItemType = 5 Then
                                myForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 235)
                            Else
                                If myRDOFolder.DefaultItemType = 6 Then
                                    myForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 236)
                                Else
                                    If myRDOFolder.DefaultItemType = 3 Then
                                        myForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 237)
                                    Else
                                        myForm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 234)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            myForm.LangStrings = m_langStrings
            myForm.FolderParentName = myRDOFolder.Name
            Dim myResult As System.Windows.Forms.DialogResult = myForm.ShowDialog()
            If myResult = Windows.Forms.DialogResult.OK Then
                Dim newFolderName As String = myForm.NewOutlookFolderName
                WriteToLog("New Folder Name to add: " & newFolderName, , "NewFolder")
                If newFolderName = "" = False Then
                    currentLine = 6
                    ' The folder is created in the store at this point, before the node is added,
                    ' so it stays even if a later step fails.
                    Dim newRDOFolder As Redemption.RDOFolder = myRDOFolder.Folders.Add(newFolderName)
                    Dim entryId As String = newRDOFolder.EntryID
                    currentLine = 8
                    Dim imageKey As String = GetFolderImage(newRDOFolder)
                    ' Nodes.Add(key, text, imageKey) makes the entry ID the node's Name, keeping
                    ' the convention that lookups rely on.
                    Dim myChildNode As System.Windows.Forms.TreeNode = m_node.Nodes.Add(entryId, newRDOFolder.Name, imageKey)
                    myChildNode.Tag = newRDOFolder.StoreID
                    currentLine = 10
                    ' The new node is selected and scrolled into view only when the tree tab is
                    ' showing.
                    If vsIndexTab1.SelectedIndex = 0 Then
                        TreeView1.SelectedNode = myChildNode
                        myChildNode.EnsureVisible()
                        TreeView1.Focus()
                        TreeView1.Refresh()
                    End If
                    myChildNode = Nothing
                    newRDOFolder = Nothing
                    currentLine = 12
                    WriteToLog("New folder created", , "NewFolder")
                End If
            End If
        End If
        myRDOFolder = Nothing
        myParent = Nothing
        Exit Sub
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred at line " & CStr(currentLine) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, Globals_Renamed.m_section & ".NewFolder")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Prepares and shows the picker modally and returns once the form is hidden. The result starts
    ''' as True and only the native path changes it. It resets the outcome flags, rebuilds the
    ''' controls, switches to NativePickFolder when the setting asks for it, loads the stores into
    ''' the tree, checks the supplied folders, the last folder chosen or the default Inbox, loads
    ''' the history list, then starts Timer1 and calls ShowDialog.
    ''' </summary>
    Public Function ShowIt() As Boolean
        On Error GoTo ErrHandler
        ShowIt = True
        Dim myRDOFolder As Redemption.RDOFolder
        Dim myRDOStore As Redemption.RDOStore
        Dim itemCount As Integer
        Dim index As Integer
        Dim storeName As String
        Dim flushFolderCache As Boolean
        Dim line As Integer = 2
        ' Kept True throughout the setup so checks made by code below do not run BeforeCheck or
        ' AfterCheck; Timer1 clears it after ShowDialog starts.
        m_initializing = True
        Dim myNode As System.Windows.Forms.TreeNode = Nothing
        Dim myFolder As CFolder
        m_pickedSelectedFolder = False
        m_cancelled = False
        m_deleted = False
        m_pickedMRU = False
        m_errorOccurred = False
        line = 4
        ' The controls are made anew on each showing, so a hidden form shown again first drops
        ' the old controls, the image list's loaded flag and the old tree's Inbox node.
        Me.Controls.Clear()
        m_imageListLoaded = False
        m_defaultInboxNode = Nothing
        InitializeComponent()
        ' lblMain was just recreated, so the label text is copied in again.
        lblMain.Text = m_mainLabel
        CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, m_engineSection)
        ' A non-zero setting hands the whole job to the native picker, as the error handler below
        ' arranges after a failure.
        If GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_engineSection, "UseNativeOutlookPickFolders", 0) <> 0 Then
            ' FoldersChosen is raised whatever the native dialog returned, so after a cancel the
            ' caller gets the list it passed in.
            ShowIt = NativePickFolder()
            RaiseEvent FoldersChosen(m_folderList)
            Exit Function
        End If
        m_expandingSubfoldersText = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 247)
        Me.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 218)
        ' The first tab page is always relabelled; the second only if the tab control still has at
        ' least two pages.
        Dim myTabPage As C1.Win.C1Command.C1DockingTabPage = vsIndexTab1.TabPages.Item(0)
        If myTabPage Is Nothing = False Then
            myTabPage.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 219)
        End If
        myTabPage = Nothing
        If vsIndexTab1.TabCount < 2 = False Then
            myTabPage = vsIndexTab1.TabPages.Item(1)
            If myTabPage Is Nothing = False Then
                myTabPage.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 220)
            End If
            myTabPage = Nothing
        End If
        cmdNewFolder.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 222)
        cmdClear.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 223)
        lblCheckInstructions1.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 225)
        lblCheckInstructions2.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 226)
        line = 6
        line = 8
        If m_singleFolderOnly Then
            lblMain.Text = m_mainLabel
            ' At 96 DPI an indent of 350 twips is 23 pixels. In single mode the tree has no
            ' checkboxes, so the selected node is the pick.
            TreeView1.Indent = TwipsToPixelsX(350)
            TreeView1.CheckBoxes = False
            TreeView1.Sorted = False
            TreeView1.ShowRootLines = True
            lblCheckInstructions1.Visible = True
            lblCheckInstructions2.Visible = False
            cmdClear.Visible = False
        Else
            lblMain.Text = m_mainLabel
            TreeView1.Indent = TwipsToPixelsX(350)
            TreeView1.CheckBoxes = True
            TreeView1.Sorted = False
            TreeView1.ShowRootLines = True
            ' A fresh Ctrl-checked list for each multi-folder showing; in single mode the list is
            ' left as it was, and PrepareFolderlist reads it only in multi mode.
            m_subfoldersWantedList = Nothing
            m_subfoldersWantedList = New System.Collections.Generic.Dictionary(Of String, CFolder)
            lblCheckInstructions1.Visible = True
            lblCheckInstructions2.Visible = True
            cmdClear.Visible = True
        End If
        line = 9
        WriteToLog("Loading MRU List from " & CYSUtil.YSUtil_GetAppTitle() & ", " & Globals_Renamed.m_section, , "frmChooseFolders4.ShowIt")
        line = 10
        ' A new session per showing, attached to the Outlook namespace so the tree shows the
        ' profile's stores.
        m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        m_rdoSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT
        line = 12
        ' The flag was reset above, so the images are always loaded at this point.
        If m_imageListLoaded = False Then LoadImageList()
        line = 16
        ' m_defaultInboxNode was cleared above, so the Inbox IDs and full path are read again on
        ' each showing; GetFolderNames uses them to find the Inbox node while loading.
        If m_defaultInboxNode Is Nothing Then
            myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
            m_defaultInboxName = myRDOFolder.Name
            m_defaultInboxFullPath = myRDOFolder.FolderPath
            m_defaultInboxEntryId = myRDOFolder.EntryID
            ' Store ID here is the store's entry ID, the form the StoreId column in GetFolderNames
            ' is compared with.
            m_defaultInboxStoreId = myRDOFolder.Store.EntryID
            myRDOFolder = Nothing
        End If
        m_ensureVisibleCalled = False
        line = 18
        ' The flush flag is reset as soon as it is read, so a request to flush applies to one
        ' showing only.
        flushFolderCache = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_engineSection, "FlushOutlookFolderCache", False)
        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_engineSection, "FlushOutlookFolderCache", False)
        If flushFolderCache Then
            TreeView1.Nodes.Clear()
        End If
        line = 20
        If TreeView1.ImageList Is Nothing = True Then
            TreeView1.ImageList = ImageList1
        End If
        line = 22
        TreeView1.BeginUpdate()
        line = 24
        ' Must run before the stores are loaded, so IsNodeInFolderList can check each supplied
        ' folder as its node is added.
        CreateFolderListFullPaths()
        ' Loads one top-level node per store; only the default store's first level of folders is
        ' read now, and the others get a placeholder.
        If TreeView1.Nodes.Count = 0 Then
            line = 26
            WriteToLog("Loading folder list...", , "ShowIt")
            With m_rdoSession.Stores
                itemCount = .Count
                For index = 1 To itemCount
                    line = 28
                    ' Stores are read from index 1 to Count; a missing store is skipped.
                    myRDOStore = .Item(CObj(index))
                    If myRDOStore Is Nothing = False Then
                        line = 30
                        LoadFolderNames(myRDOStore)
                    End If
                    myRDOStore = Nothing
                Next
                WriteToLog("...Done loading folder list", , "ShowIt")
            End With
        End If
        line = 32
        TreeView1.EndUpdate()
        line = 300
        ' If the earlier lookup was skipped or failed, the Inbox name and IDs are read again here.
        If m_defaultInboxName = "" Then
            myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
            m_defaultInboxName = myRDOFolder.Name
            m_defaultInboxEntryId = myRDOFolder.EntryID
            m_defaultInboxStoreId = myRDOFolder.Store.EntryID
            myRDOFolder = Nothing
        End If
        If m_defaultContactsName = "" Then
            Dim myRDOContactsFolder As Redemption.RDOFolder2
            myRDOContactsFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts)
            m_defaultContactsName = myRDOContactsFolder.Name
            m_defaultContactsEntryId = myRDOContactsFolder.EntryID
            m_defaultContactsStoreId = myRDOContactsFolder.Store.EntryID
            myRDOContactsFolder = Nothing
        End If
        line = 34
        ' Skipped when the tree load already checked a supplied folder. Otherwise each supplied
        ' folder is expanded to, checked, added to the history list and scrolled into view; a
        ' store root, or a folder whose path has one part such as "\\Store", is replaced by the
        ' default Inbox.
        If m_ensureVisibleCalled = False Then
            If m_folderList Is Nothing = False Then
                If m_folderList.Count > 0 Then
                    line = 36
                    Dim item As System.Collections.Generic.KeyValuePair(Of String, CFolder)
                    With m_folderList
                        For Each item In m_folderList
                            myRDOFolder = GetRDOFolder(item.Value.EntryId, item.Value.StoreId)
                            Dim myExpandToRDOFolder As Redemption.RDOFolder2
                            If myRDOFolder Is Nothing = False Then
                                WriteToLog("FolderKind: " & myRDOFolder.FolderKind.ToString(), , "frmChooseOutlookFolders5.ShowIt")
                                If myRDOFolder.FolderKind = Redemption.rdoFolderKind.fkRoot Then
                                    myExpandToRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                                Else
                                    myExpandToRDOFolder = myRDOFolder
                                    Dim myFolderPath As String = myExpandToRDOFolder.FolderPath
                                    WriteToLog("FolderPath: " & myFolderPath, , "frmChooseOutlookFolders5.ShowIt")
                                    ' "\\Store\Inbox" becomes "Store\Inbox" and keeps its
                                    ' separator, while "\\Store" becomes "Store" with none and is
                                    ' redirected to the Inbox.
                                    myFolderPath = myFolderPath.Replace("\\", "")
                                    If myFolderPath.Contains("\") = False Then
                                        myExpandToRDOFolder = Nothing
                                        myExpandToRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                                    End If
                                End If
                                If myExpandToRDOFolder Is Nothing = False Then
                                    line = 38
                                    ' ExpandToFolder opens each level on the way, loading
                                    ' placeholders, so FindNodeAtPath can then reach the node.
                                    ExpandToFolder(myExpandToRDOFolder.FolderPath)
                                    Dim myNodeCheck As System.Windows.Forms.TreeNode = FindNodeAtPath(myExpandToRDOFolder.FolderPath)
                                    If myNodeCheck Is Nothing = False Then
                                        WriteToLog("Expanding to node at " & myExpandToRDOFolder.FolderPath, , "frmChooseOutlookFolders5.ShowIt")
                                        myNodeCheck.Checked = True
                                        UpdateCheckBoxList(myExpandToRDOFolder.FolderPath)
                                        myNodeCheck.EnsureVisible()
                                    End If
                                    myNodeCheck = Nothing
                                    myExpandToRDOFolder = Nothing
                                End If
                                myRDOFolder = Nothing
                            End If
                        Next item
                    End With
                End If
            End If
        End If
        line = 40
        ' The last folder chosen is also checked and added to the history list, in addition to any
        ' supplied folders.
        If m_lastFolderChosen = "" = False Then
            WriteToLog("Last folder chosen: " & m_lastFolderChosen, MsgBoxStyle.OkCancel, "ShowIt")
            myNode = FindNodeAtPath(m_lastFolderChosen)
            If myNode Is Nothing = False Then
                myNode.EnsureVisible()
                myNode.Checked = True
                UpdateCheckBoxList(m_lastFolderChosen)
            Else
                WriteToLog("Warning: node not found", , "ShowIt")
            End If
            myNode = Nothing
        End If
        line = 42
        ' With no supplied folders, the default Inbox is scrolled into view, checked, bolded and
        ' selected. These checks happen while m_initializing is True, so AfterCheck does not add
        ' the folder to m_folderList; in single mode it is the selected node that
        ' PrepareFolderlist reads.
        If m_folderList Is Nothing OrElse m_folderList.Count = 0 Then
            If m_defaultInboxNode Is Nothing Then
                line = 44
                m_defaultInboxNode = FindNodeAtPath(m_defaultInboxFullPath)
            End If
            WriteToLog("Inbox full path: " & m_defaultInboxFullPath, , "ShowIt")
            If m_defaultInboxNode Is Nothing = False Then
                line = 46
                m_defaultInboxNode.EnsureVisible()
                ' In single mode the tree has no checkboxes, so setting Checked has no visible
                ' effect there.
                m_defaultInboxNode.Checked = True
                UpdateCheckBoxList(m_defaultInboxFullPath)
                line = 48
                m_defaultInboxNode.NodeFont = New Font(TreeView1.Font, FontStyle.Bold)
                TreeView1.SelectedNode = m_defaultInboxNode
                WriteToLog("Ensuring Inbox Visible", , "ShowIt")
            End If
            m_node = m_defaultInboxNode
        Else
            WriteToLog("m_folderList IsNot Nothing: Count=" & CStr(m_folderList.Count), , "ShowIt")
        End If
        ' Stored history lines are appended unticked after the ticked lines added above, skipping
        ' exact duplicates.
        LoadCheckBoxList()
        line = 50
        m_folderIndex = 0
        ' Sorting is turned on only after the initial nodes are added; nodes loaded later by
        ' AfterExpand are then placed in sorted order.
        TreeView1.Sorted = True
        m_keepGoing = True
        ' The one-shot timer ends the initialization window about 100 ms after the dialog starts.
        Timer1.Interval = 100
        Timer1.Start()
        ' Blocks until OK, Cancel, Delete or Escape hides the form.
        Dim Result As System.Windows.Forms.DialogResult = ShowDialog()
        Exit Function
' Any failure shows the failing step and saves the native-picker setting, so the next ShowIt uses
' NativePickFolder directly. The result stays True.
ErrHandler:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Globals_Renamed.YSUtil_MsgBox("Error occurred at line " & CStr(line) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "frmChooseOutlookFolders4.ChooseOutlookFolders")
        Globals_Renamed.YSUtil_MsgBox("More Information => Switching to using native Outlook folders", MsgBoxResult.Ok, "frmChooseOutlookFolders5.ChooseOutlookFolders")
        ' GetSetting later reads "1" back, which is not 0, so the native path is taken.
        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_engineSection, "UseNativeOutlookPickFolders", "1")
        m_initializing = False
        Exit Function
    End Function

    ''' <summary>
    ''' Adds one store to the tree through GetFolderNames, naming the node after the store. The
    ''' store's Default flag is passed as expandIt, so only the default store has its first level of
    ''' folders read now. It returns True unless an error occurs, which shows a message.
    ''' </summary>
    Private Function LoadFolderNames(ByVal myRDOStore As Redemption.RDOStore) As Boolean
        On Error GoTo ErrHandler
        LoadFolderNames = False
        Dim myRDOFolder As Redemption.RDOFolder
        Dim currentLine As Integer = 2
        currentLine = 4
        myRDOFolder = myRDOStore.IPMRootFolder
        If myRDOFolder Is Nothing = False Then
            currentLine = 6
            Dim isDefaultStore As Boolean = myRDOStore.Default
            'Check to see if we want to Check the Store level folders
            currentLine = 8
            ' Passing no parent node makes GetFolderNames create the store's own top-level node.
            GetFolderNames(myRDOFolder, myRDOStore.Name, , isDefaultStore)
            currentLine = 10
            myRDOFolder = Nothing
        End If
        myRDOStore = Nothing
        LoadFolderNames = True
        Exit Function
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred at line " & CStr(currentLine) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "frmChooseOutlookFolders4.LoadFolderNames")
    End Function

    ''' <summary>
    ''' Settles m_folderList before it is handed out. Deleted gives the default Deleted Items folder
    ''' alone; a recently-used or search-result pick keeps the list already built; cancelled gives
    ''' an empty list; single mode takes the selected tree node and records it as recently used;
    ''' multi mode refreshes each entry's ID and adds every descendant of the Ctrl-checked folders.
    ''' Errors show the failing step and return False.
    ''' </summary>
    Private Function PrepareFolderlist() As Boolean
        On Error GoTo ErrHandler
        Dim line As Integer = 30
        Dim selectedFolder As String
        Dim myRDOFolder As Redemption.RDOFolder
        Dim myFolder As CFolder
        Dim index As Integer
        Dim foundCount As Integer
        Dim mruFolderPath As String
        Dim mruEntryId As String
        Dim mruStoreId As String
        Dim myTempString4 As String
        Dim myFullFolderPath As String = ""
        Dim myTreeNode As System.Windows.Forms.TreeNode = Nothing
        Dim YSAppTitle As String
        ' Deleted takes precedence over every other outcome.
        If m_deleted = True Then
            line = 32
            m_folderList = Nothing
            m_folderList = New System.Collections.Generic.Dictionary(Of String, CFolder)
            myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems)
            myFolder = New CFolder
            myFolder.Name = myRDOFolder.Name
            myFolder.EntryId = myRDOFolder.EntryID
            myFolder.StoreId = myRDOFolder.StoreID
            m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)
            myFolder = Nothing
            myRDOFolder = Nothing
        Else
            ' These two outcomes were already settled by SimulateSelectedFolderOKClick.
            If m_pickedMRU = True Then
                'Already handled. Nothing more to do.
                line = 34
            Else
                If m_pickedSelectedFolder = True Then
                    line = 35
                Else
                    If m_cancelled = True Then
                        line = 36
                        m_folderList = Nothing
                        m_folderList = New System.Collections.Generic.Dictionary(Of String, CFolder)
                    Else
                        line = 38
                        If m_singleFolderOnly Then
                            m_folderList = Nothing
                            m_folderList = New System.Collections.Generic.Dictionary(Of String, CFolder)
                            line = 380
                            ' Without a selected node the next line fails, the error handler
                            ' reports it, and m_folderList stays the empty dictionary created
                            ' above.
                            myTreeNode = TreeView1.SelectedNode
                            myFolder = New CFolder
                            myFolder.Name = myTreeNode.Text
                            myFullFolderPath = myTreeNode.FullPath
                            ' TreeNode.FullPath has no leading "\\", so the prefix gives the same
                            ' "\\Store\Folder" form that SimulateSelectedFolderOKClick stores.
                            If Strings.Left(myFullFolderPath, 2) <> "\\" Then myFullFolderPath = "\\" & myFullFolderPath
                            myFolder.EntryId = myTreeNode.Name
                            myFolder.StoreId = myTreeNode.Tag
                            line = 382
                            ' The IDs stored come from the resolved folder, and the store ID
                            ' becomes the store's entry ID; if the folder cannot be resolved, the
                            ' next line fails and the error handler reports it.
                            myRDOFolder = GetRDOFolder(myFolder.EntryId, myFolder.StoreId)
                            myFolder.EntryId = myRDOFolder.EntryID
                            line = 384
                            myFolder.StoreId = myRDOFolder.Store.EntryID
                            line = 386
                            m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)
                            line = 388
                            foundCount = 0
                            YSAppTitle = CYSUtil.YSUtil_GetAppTitle()
                            ' The same recently-used lookup as for a search-result pick: slots 1
                            ' to 20, stopping at the first empty slot.
                            For index = 1 To 20
                                mruFolderPath = GetSetting(YSAppTitle, Globals_Renamed.m_section, "MRUFolder" & CStr(index), "")
                                If mruFolderPath = "" Then Exit For
                                WriteToLog("Comparing " & myFullFolderPath & " and " & mruFolderPath, , "ChooseOutlookFolder4")
                                foundCount = CYSUtil.YSUtil_Compare(myFullFolderPath, mruFolderPath)
                                If foundCount Then
                                    WriteToLog("Found it in the list", , "ChooseOutlookFolder")
                                    Exit For
                                End If
                            Next
                            line = 390
                            ' Not found, so every slot moves down by one, from 20 to 1, and the
                            ' folder goes into slot 1.
                            If foundCount = 0 Then
                                WriteToLog("Did not find it in the list...adding it under section " & Globals_Renamed.m_section, , "ChooseOutlookFolder4")
                                For index = 20 To 1 Step -1
                                    mruFolderPath = GetSetting(YSAppTitle, Globals_Renamed.m_section, "MRUFolder" & CStr(index), "")
                                    mruEntryId = GetSetting(YSAppTitle, Globals_Renamed.m_section, "MRUEntryId" & CStr(index), "")
                                    mruStoreId = GetSetting(YSAppTitle, Globals_Renamed.m_section, "MRUStoreId" & CStr(index), "")
                                    SaveSetting(YSAppTitle, Globals_Renamed.m_section, "MRUFolder" & CStr(index + 1), mruFolderPath)
                                    SaveSetting(YSAppTitle, Globals_Renamed.m_section, "MRUEntryId" & CStr(index + 1), mruEntryId)
                                    SaveSetting(YSAppTitle, Globals_Renamed.m_section, "MRUStoreId" & CStr(index + 1), mruStoreId)
                                Next
                                ' Looked up by the key just added, so this is the folder chosen
                                ' above.
                                myFolder = m_folderList.Item(myFolder.EntryId & ":" & myFolder.StoreId)
                                SaveSetting(YSAppTitle, Globals_Renamed.m_section, "MRUFolder1", myFullFolderPath)
                                SaveSetting(YSAppTitle, Globals_Renamed.m_section, "MRUEntryId1", myFolder.EntryId)
                                SaveSetting(YSAppTitle, Globals_Renamed.m_section, "MRUStoreId1", myFolder.StoreId)
                                myFolder = Nothing
                            End If
                            line = 392
                            m_lastFolderChosen = myFullFolderPath
                        Else
                            line = 40
                            ' Only the CFolder values are changed, not the dictionary, so the For
                            ' Each stays valid; the keys keep the text they were added with.
                            With m_folderList
                                Dim item As System.Collections.Generic.KeyValuePair(Of String, CFolder)
                                For Each item In m_folderList
                                    myRDOFolder = GetRDOFolder(item.Value.EntryId, item.Value.StoreId)
                                    If myRDOFolder Is Nothing = False Then
                                        ' The entry ID becomes the one the resolved folder
                                        ' reports; an entry that no longer resolves keeps its old
                                        ' ID.
                                        item.Value.EntryId = myRDOFolder.EntryID
                                    End If
                                    myRDOFolder = Nothing
                                Next
                            End With

                            line = 42
                            ' m_folderList is extended while the Ctrl-checked list is enumerated,
                            ' which is allowed because they are different dictionaries. Folders
                            ' already present are not added twice.
                            With m_subfoldersWantedList
                                Dim item As System.Collections.Generic.KeyValuePair(Of String, CFolder)
                                For Each item In m_subfoldersWantedList
                                    myRDOFolder = GetRDOFolder(item.Value.EntryId, item.Value.StoreId)
                                    If myRDOFolder Is Nothing = False Then
                                        EnumerateAllChildrenIntoList(myRDOFolder)
                                    End If
                                    myRDOFolder = Nothing
                                Next
                            End With
                        End If
                    End If
                End If
            End If
        End If
        PrepareFolderlist = True
        Exit Function
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred at line " & CStr(line) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, Globals_Renamed.m_section & ".PrepareFolderList")
        Exit Function
    End Function

    ''' <summary>
    ''' Adds folders to the tree in one of two modes. Without a parent node it adds a top-level node
    ''' for the store root and, unless expandIt is True, only a placeholder under it. With a parent
    ''' node, or with expandIt, it reads the first level of subfolders in a single MAPI table query
    ''' sorted by name and adds one node for each, with a placeholder under each that has
    ''' subfolders. Each node's Name is its entry ID and its Tag its store ID.
    ''' </summary>
    Private Sub GetFolderNames(ByRef myBaseRDOParentFolder As Redemption.RDOFolder, Optional ByRef storeName As String = "", Optional ByRef parent_Renamed As System.Windows.Forms.TreeNode = Nothing, Optional ByVal expandIt As Boolean = False)
        'This simply lists the first level of sub folders, only if a node has been clicked for expansion
        On Error GoTo ErrHandler
        Dim index As Integer
        Dim storeNode As System.Windows.Forms.TreeNode = Nothing
        Dim firstNode As System.Windows.Forms.TreeNode
        Dim placeholderNode As System.Windows.Forms.TreeNode
        Dim itemCount As Integer
        Dim tempFolders As Redemption.RDOFolders
        Dim myTable As Redemption.MAPITable
        Dim sqlTable As Object
        Dim myValue As String
        Dim myStoreName As String
        Dim myEntryId As String
        Dim myStoreId As String
        Dim lastEntryID As String = ""
        Dim lastFullName As String
        Dim myTempNode As System.Windows.Forms.TreeNode = Nothing
        Dim currentLine As Integer = 2
        Dim myRDOFolder As Redemption.RDOFolder2 = myBaseRDOParentFolder
        Dim myChildRDOFolder As Redemption.RDOFolder
        Dim hasSubFolders As String
        Dim myImageKey As String
        Dim defaultItemType As String
        If parent_Renamed Is Nothing Then
            currentLine = 4
            ' A root whose EntryID cannot be read leaves myValue empty, so the Sub logs a warning
            ' and adds nothing.
            On Error Resume Next
            myValue = myRDOFolder.EntryID
            If myValue = "" Then
                WriteToLog("Warning: Couldn't get the folder", , "GetFolderNames(RDO)")
                Exit Sub
            End If
            On Error GoTo ErrHandler
            currentLine = 5
            If storeName = "" = False Then
                myStoreName = storeName
            Else
                myStoreName = myRDOFolder.Name
            End If
            myImageKey = "PersonalFolders"
            ' The store node's key, and so its Name, is the root folder's entry ID, and its text
            ' is the store name.
            storeNode = TreeView1.Nodes.Add(myValue, myStoreName, myImageKey)
            storeNode.Tag = myRDOFolder.StoreID
            If expandIt = False Then
                ' The placeholder has an empty Name and m_expandingSubfoldersText as its text;
                ' AfterExpand replaces it with the real subfolders.
                placeholderNode = storeNode.Nodes.Add("", m_expandingSubfoldersText, "TopLevelFolders")
                Exit Sub
            End If
        Else
            firstNode = parent_Renamed.FirstNode
            firstNode = Nothing
        End If
        currentLine = 10
        ' Subfolders are read from the folder's MAPI table rather than by enumerating folder
        ' objects one at a time.
        tempFolders = myRDOFolder.Folders
        myTable = tempFolders.MAPITable
        currentLine = 12
        WriteToLog("Fetching folders from MAPI", , "GetFolderNames")
        sqlTable = Nothing
        ' A failed query is swallowed and leaves sqlTable as Nothing, so no children are added.
        ' When called from AfterExpand the placeholder has already been removed, so the node then
        ' shows no children.
        On Error Resume Next
        ' The quoted property tags are returned under the aliases StoreId, HasSubfolders and
        ' DefaultItemType, the names the loop reads below.
        sqlTable = myTable.ExecSQL("SELECT FullName, EntryID, ""http://schemas.microsoft.com/mapi/proptag/0x0FFB0102"" As StoreId, ""http://schemas.microsoft.com/mapi/proptag/0x360A000B"" As HasSubfolders, ""http://schemas.microsoft.com/mapi/proptag/0x3613001E"" As DefaultItemType FROM Folders ORDER BY FullName")
        Err.Clear()
        On Error GoTo ErrHandler
        If sqlTable Is Nothing = False Then
            currentLine = 14
            WriteToLog("Adding " & sqlTable.RecordCount & " folders to the treeview", , "GetFolderNames")
            lastFullName = ""
            itemCount = sqlTable.RecordCount
            For index = 1 To itemCount
                currentLine = 16
                ' Appending "" turns a Null field into an empty string.
                myValue = sqlTable.Fields("FullName").Value & ""
                myEntryId = sqlTable.Fields("EntryID").Value & ""
                myStoreId = sqlTable.Fields("StoreId").Value & ""
                defaultItemType = sqlTable.Fields("DefaultItemType").Value & ""
                myImageKey = GetContainerFolderImage(myValue, defaultItemType)
                hasSubFolders = sqlTable.Fields("HasSubfolders").Value & ""
                Dim bFolderHasSubfolders As Boolean = False
                ' HasSubfolders becomes the text "True" or "False" through the string join above,
                ' so only "True" adds a placeholder.
                If hasSubFolders = "True" Then bFolderHasSubfolders = True
                currentLine = 18
                ' Rows come sorted by FullName, so duplicate names are adjacent and only the first
                ' is added: rows "A", "A", "B" produce the nodes A and B.
                If myValue = lastFullName Then
                    lastFullName = myValue
                Else
                    myChildRDOFolder = Nothing
                    ' storeNode is set only when this call created the store node, which is the
                    ' expandIt case; otherwise children go under the parent passed in.
                    If storeNode Is Nothing = False Then
                        WriteToLog("Now Adding " & myValue & " to " & myRDOFolder.FolderPath, , "GetFolderNames")
                        If myEntryId = lastEntryID Then
                            WriteToLog("ENTRYIds ARE NOT UNIQUE", , "GetFolderNames")
                        End If
                        lastEntryID = myEntryId
                        myTempNode = storeNode.Nodes.Add(myEntryId, myValue, myImageKey)
                        currentLine = 22
                        myTempNode.Tag = myStoreId
                    Else
                        currentLine = 24
                        WriteToLog("Adding " & myValue & " to " & myRDOFolder.FolderPath, , "GetFolderNames")
                        If myEntryId = lastEntryID Then
                            WriteToLog("ENTRYIDS ARE NOT UNIQUE", , "GetFolderNames")
                        End If
                        lastEntryID = myEntryId
                        myTempNode = parent_Renamed.Nodes.Add(myEntryId, myValue, myImageKey)
                        myTempNode.Tag = myStoreId
                    End If
                    ' Checks a node whose path is in the supplied list. When this runs during a
                    ' later expand, m_initializing is False, so the check raises BeforeCheck and
                    ' AfterCheck as a click would.
                    myTempNode.Checked = IsNodeInFolderList(myTempNode.FullPath)
                    If myTempNode.Checked Then
                        m_ensureVisibleCalled = True
                        myTempNode.EnsureVisible()
                    End If
                    currentLine = 18
                    ' Only folders reported as having subfolders get a placeholder, so the others
                    ' cannot be expanded.
                    If bFolderHasSubfolders Then placeholderNode = myTempNode.Nodes.Add("", m_expandingSubfoldersText, "TopLevelFolders")
                    If m_defaultInboxNode Is Nothing Then
                        ' The Inbox node is found once per tree. Entry IDs are compared with
                        ' CompareEntryIDs, which matches different encodings of one folder, while
                        ' store IDs must be equal as text.
                        If m_rdoSession.CompareEntryIDs(myEntryId, m_defaultInboxEntryId) And myStoreId = m_defaultInboxStoreId Then
                            m_defaultInboxNode = myTempNode
                        End If
                    End If
                End If
                lastFullName = myValue
                currentLine = 20
                sqlTable.MoveNext()
                myTempNode = Nothing
                placeholderNode = Nothing
            Next
            WriteToLog("Finished adding " & sqlTable.RecordCount & " folders to the treeview", , "GetFolderNames")
            If myTempNode Is Nothing = False Then
                TreeView1.Nodes.RemoveAt(myTempNode.Index)
            End If
        End If
        myTempNode = Nothing
        myRDOFolder = Nothing
        sqlTable = Nothing
        storeNode = Nothing
        myTable = Nothing
        tempFolders = Nothing
        Exit Sub
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred at line " & CStr(currentLine) & ".  Reason: " & Err.Description, , "ChooseOutlookFolders.GetFolderNames(RDO)")
        Err.Clear()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Tells whether a tree node's folder is in the supplied list by comparing paths. FullPath
    ''' "Store\Inbox" becomes "\\Store\Inbox" and must equal a stored FolderPath exactly, case
    ''' included. Errors, such as the path table not existing yet, show a message and return False.
    ''' </summary>
    Private Function IsNodeInFolderList(ByVal nodeFullPath As String) As Boolean
        On Error GoTo ErrHandler
        IsNodeInFolderList = False
        Dim nodeFolderPath As String = "\\" & nodeFullPath
        Dim fullPath As String
        For Each fullPath In m_folderListFullPaths.Values
            If fullPath = nodeFolderPath Then
                Return True
            End If
        Next
        Exit Function
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, Globals_Renamed.m_section & ".IsNodeInList")
        Exit Function
    End Function

    ''' <summary>
    ''' Builds m_folderListFullPaths from m_folderList, resolving each folder and storing its
    ''' FolderPath under its own resolved "EntryID:StoreID". Named placeholders resolve to the
    ''' default Inbox or Contacts. A folder that cannot be resolved is left out after diagnostic
    ''' messages. Two entries that resolve to one folder make Add fail, and the error handler then
    ''' ends the walk.
    ''' </summary>
    Private Function CreateFolderListFullPaths() As Boolean
        On Error GoTo ErrHandler
        Dim myRDOFolder As Redemption.RDOFolder = Nothing
        Dim myRDOFolder2 As Redemption.RDOFolder2
        CreateFolderListFullPaths = False
        m_folderListFullPaths = New System.Collections.Generic.Dictionary(Of String, String)
        Dim item As System.Collections.Generic.KeyValuePair(Of String, CFolder)
        With m_folderList
            For Each item In m_folderList
                ' "Uninitialized" marks a folder known only by name; any name other than "Inbox"
                ' or "Contacts" shows a message and leaves the folder unresolved.
                If item.Value.EntryId = "Uninitialized" Then
                    If item.Value.Name = "Inbox" Then
                        myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                    Else
                        If item.Value.Name = "Contacts" Then
                            myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts)
                        Else
                            Globals_Renamed.YSUtil_MsgBox("Error occurred trying to fetch IDs of folder '" & item.Value.Name & "'" & ".  Reason: " & Err.Description, , Globals_Renamed.m_section & ".CreateFolderListFullPaths")
                        End If
                    End If
                Else
                    myRDOFolder = GetRDOFolder(item.Value.EntryId, item.Value.StoreId)
                End If
                ' Assigning to the RDOFolder2 variable gives access to FolderPath; when nothing
                ' was resolved it stays Nothing.
                myRDOFolder2 = myRDOFolder
                If myRDOFolder2 Is Nothing = True Then
                    Globals_Renamed.YSUtil_MsgBox("Error occurred: myRDOFolder2 is Nothing for folder '" & item.Value.Name & "'")
                    Globals_Renamed.YSUtil_MsgBox("More Information: myFolder.EntryId='" & item.Value.EntryId & "'")
                    Globals_Renamed.YSUtil_MsgBox("More Information: myFolder.StoreId='" & item.Value.StoreId & "'")
                    If m_rdoSession Is Nothing Then
                        Globals_Renamed.YSUtil_MsgBox("Error occurred: m_RDOSession is Nothing!")
                    Else
                        myRDOFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                        Globals_Renamed.YSUtil_MsgBox("Error occurred: Details for folder '" & myRDOFolder.Name & "'")
                        Globals_Renamed.YSUtil_MsgBox("More Information: myFolder.EntryId='" & myRDOFolder.EntryID & "'")
                        Globals_Renamed.YSUtil_MsgBox("More Information: myFolder.StoreId='" & myRDOFolder.StoreID & "'")
                    End If
                Else
                    ' Keyed by the resolved IDs, which can differ from the key the folder has in
                    ' m_folderList.
                    m_folderListFullPaths.Add(myRDOFolder2.EntryID & ":" & myRDOFolder2.StoreID, myRDOFolder2.FolderPath)
                End If
                myRDOFolder2 = Nothing
                myRDOFolder = Nothing
            Next item
        End With
        CreateFolderListFullPaths = True
        Exit Function
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, Globals_Renamed.m_section & ".CreateFolderListFullPaths")
        Exit Function
    End Function

    ''' <summary>
    ''' Loads a node's subfolders the first time it is opened. A node qualifies only when it has
    ''' exactly one child and that child is the placeholder; the placeholder is removed and
    ''' GetFolderNames adds the real children. Holding Ctrl alone then expands the whole branch,
    ''' each nested expansion loading its own level through this handler.
    ''' </summary>
    Private Sub TreeView1_AfterExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterExpand
        Dim currentNode As System.Windows.Forms.TreeNode = eventArgs.Node
        On Error GoTo ErrHandler
        Dim myRDOFolder As Redemption.RDOFolder
        Dim currentLine As Integer = 2
        Dim bExpandWanted As Boolean = False
        ' A node with any other children has already been loaded, so expanding it again does no
        ' MAPI work.
        If currentNode.GetNodeCount(False) = 1 Then
            If currentNode.FirstNode.Text = m_expandingSubfoldersText Then
                bExpandWanted = True
            End If
        End If
        WriteToLog("Inspecting " & currentNode.FullPath & " with " & currentNode.GetNodeCount(False) & " child subfolder(s); ExpandWanted: " & bExpandWanted, , "ChooseOutlookFolders.Expand")
        If bExpandWanted Then
            currentLine = 4
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            TreeView1.BeginUpdate()
            ' The placeholder is removed before the children are added, so the node never shows
            ' both.
            currentNode.FirstNode.Remove()
            WriteToLog("Full folder text: \\" & currentNode.FullPath, , "ChooseOutlookFolders.Expand")
            currentLine = 6
            ' GetRDOFolder tries the full path first, then the node's entry ID from its Name.
            myRDOFolder = GetRDOFolder(currentNode.Name, currentNode.Tag, currentNode.FullPath)
            If myRDOFolder Is Nothing Then
                WriteToLog("Error occurred: Could not find folder", , "ChooseOutlookFolders.Expand")
            Else
                WriteToLog("Expanding " & myRDOFolder.Name, , "ChooseOutlookFolders.Expand")
            End If
            GetFolderNames(myRDOFolder, "", currentNode)
            myRDOFolder = Nothing
            WriteToLog("Modifiers: " & Control.ModifierKeys.ToString() & "; (Control = " & 131072 & ")", , "ChooseOutlookFolders.Expand")
            ' Equality with Keys.Control means Ctrl alone; Ctrl with Shift does not count.
            If Control.ModifierKeys = Keys.Control Then
                currentNode.ExpandAll()
                currentNode.EnsureVisible()
            End If
            ' An expanded node also becomes the target for a new folder, though cmdNewFolder_Click
            ' still requires it to be selected.
            m_node = Nothing
            m_node = currentNode
            TreeView1.EndUpdate()
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End If
        Exit Sub
ErrHandler:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Globals_Renamed.YSUtil_MsgBox("Error occurred at line " & CStr(currentLine) & ".  Reason: " & Err.Description, , "ChooseOutlookFolders.Expand")
        Err.Clear()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Validates a folder only when it is being checked, cancelling the check if IsInvalidFolder
    ''' refuses it; unchecking is never blocked.
    ''' </summary>
    Private Sub TreeView1_BeforeCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeCheck
        Dim theNode As System.Windows.Forms.TreeNode = e.Node
        If m_initializing Then Exit Sub
        ' The node is about to be unchecked, which needs no validation.
        If theNode.Checked Then
            Exit Sub
        End If
        Dim myRDOFolder As Redemption.RDOFolder = GetRDOFolder(theNode.Name, theNode.Tag, theNode.FullPath)
        If myRDOFolder Is Nothing = False Then
            e.Cancel = IsInvalidFolder(myRDOFolder)
        End If
    End Sub

    ''' <summary>
    ''' In single mode selecting a node is the pick, so a folder IsInvalidFolder refuses cannot be
    ''' selected. In multi mode selection is free.
    ''' </summary>
    Private Sub TreeView1_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeSelect
        Dim theNode As System.Windows.Forms.TreeNode = e.Node
        If m_initializing Then Exit Sub
        If m_singleFolderOnly Then
            If theNode Is Nothing = False Then
                Dim myRDOFolder As Redemption.RDOFolder = GetRDOFolder(theNode.Name, theNode.Tag, theNode.FullPath)
                If myRDOFolder Is Nothing = False Then
                    Dim myRDOFolder2 As Redemption.RDOFolder2 = myRDOFolder
                    WriteToLog("Considering node: " & myRDOFolder2.FolderPath, MsgBoxStyle.OkCancel, "frmChooseOutlookFolders5.BeforeSelect")
                    e.Cancel = IsInvalidFolder(myRDOFolder)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tells whether a folder may be picked, showing the reason. Store roots, search folders,
    ''' folders whose path has one part and the default Outbox are refused with a message. The
    ''' default Drafts, Conflicts, Sync Issues and Journal folders only warn and are refused if the
    ''' user answers No. Each default folder is fetched once and cached. On error a message is shown
    ''' and the result is whatever had been decided so far.
    ''' </summary>
    Private Function IsInvalidFolder(ByVal myRDOFolder As Redemption.RDOFolder) As Boolean
        On Error GoTo ErrHandler
        IsInvalidFolder = False
        If myRDOFolder.FolderKind = Redemption.rdoFolderKind.fkRoot Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", , "Choose Folders")
            Return True
        End If
        If myRDOFolder.FolderKind = Redemption.rdoFolderKind.fkSearch Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", , "Choose Folders")
            Return True
        End If
        Dim myRDOFolder2 As Redemption.RDOFolder2 = myRDOFolder
        Dim myFolderPath As String = myRDOFolder2.FolderPath
        myFolderPath = myFolderPath.Replace("\\", "")
        WriteToLog("Checking folder validity for " & myFolderPath, , "frmChooseOutlookFolders5.OnSelectFolder")
        ' After "\\" is removed, a path without any separator, such as "\\Store" turned into
        ' "Store", is the top level of a store.
        If myFolderPath.Contains("\") = False Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", , "Choose Folders")
            Return True
        End If
        ' Default folders come from the session's default store, so only that store's Outbox is
        ' matched here.
        If m_defaultOutboxFolderName = "" Then
            Dim ourDefaultFolder As Redemption.RDOFolder2
            ourDefaultFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderOutbox)
            m_defaultOutboxFolderName = ourDefaultFolder.Name
            m_defaultOutboxEntryId = ourDefaultFolder.EntryID
            m_defaultOutboxStoreId = ourDefaultFolder.EntryID
        End If
        ' CompareEntryIDs matches different encodings of the same entry ID, which plain string
        ' comparison would miss.
        If m_rdoSession.CompareEntryIDs(myRDOFolder2.EntryID, m_defaultOutboxEntryId) Then
            'In addition to OL
            MsgBox("This folder cannot be selected.  Please choose another folder.", , "Choose Folders")
            IsInvalidFolder = True
        End If
        ' IsInvalidFolder here reads the function's own return value, not a recursive call, so the
        ' later checks are skipped once a folder is refused.
        If IsInvalidFolder = False Then
            If m_defaultDraftsFolderName = "" Then
                Dim ourDefaultFolder As Redemption.RDOFolder2
                ourDefaultFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDrafts)
                m_defaultDraftsFolderName = ourDefaultFolder.Name
                m_defaultDraftsEntryId = ourDefaultFolder.EntryID
                m_defaultDraftsStoreId = ourDefaultFolder.EntryID
            End If
            If m_rdoSession.CompareEntryIDs(myRDOFolder2.EntryID, m_defaultDraftsEntryId) Then
                'In addition to OL
                Dim answer As MsgBoxResult = MsgBox("Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?", MsgBoxStyle.YesNo, "Non Standard Folders")
                If answer = MsgBoxResult.No Then
                    IsInvalidFolder = True
                End If
            End If
        End If
        If IsInvalidFolder = False Then
            If m_defaultConflictsFolderName = "" Then
                Dim ourDefaultFolder As Redemption.RDOFolder2
                ourDefaultFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderConflicts)
                m_defaultConflictsFolderName = ourDefaultFolder.Name
                m_defaultConflictsEntryId = ourDefaultFolder.EntryID
                m_defaultConflictsStoreId = ourDefaultFolder.EntryID
            End If
            If m_rdoSession.CompareEntryIDs(myRDOFolder2.EntryID, m_defaultConflictsEntryId) Then
                'In addition to OL
                Dim answer As MsgBoxResult = MsgBox("Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?", MsgBoxStyle.YesNo, "Non Standard Folders")
                If answer = MsgBoxResult.No Then
                    IsInvalidFolder = True
                End If
            End If
        End If
        If IsInvalidFolder = False Then
            If m_defaultSyncIssuesFolderName = "" Then
                Dim ourDefaultFolder As Redemption.RDOFolder2
                ourDefaultFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSyncIssues)
                m_defaultSyncIssuesFolderName = ourDefaultFolder.Name
                m_defaultSyncIssuesEntryId = ourDefaultFolder.EntryID
                m_defaultSyncIssuesStoreId = ourDefaultFolder.EntryID
            End If
            If m_rdoSession.CompareEntryIDs(myRDOFolder2.EntryID, m_defaultSyncIssuesEntryId) Then
                'In addition to OL
                Dim answer As MsgBoxResult = MsgBox("Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?", MsgBoxStyle.YesNo, "Non Standard Folders")
                If answer = MsgBoxResult.No Then
                    IsInvalidFolder = True
                End If
            End If
        End If
        If IsInvalidFolder = False Then
            If m_defaultJournalFolderName = "" Then
                Dim ourDefaultFolder As Redemption.RDOFolder2
                ourDefaultFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderJournal)
                m_defaultJournalFolderName = ourDefaultFolder.Name
                m_defaultJournalEntryId = ourDefaultFolder.EntryID
                m_defaultJournalStoreId = ourDefaultFolder.EntryID
            End If
            If m_rdoSession.CompareEntryIDs(myRDOFolder2.EntryID, m_defaultJournalEntryId) Then
                'In addition to OL
                Dim answer As MsgBoxResult = MsgBox("Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?", MsgBoxStyle.YesNo, "Non Standard Folders")
                If answer = MsgBoxResult.No Then
                    Return True
                End If
            End If
        End If
        Exit Function
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ChooseOutlookFolders.IsInvalidFolder")
        Exit Function
    End Function

    ''' <summary>
    ''' Keeps the lists in step with the tree's checkboxes. Only the outer call, where nestCount is
    ''' 1, edits a list: with Ctrl held the folder goes to or leaves the Ctrl-checked list,
    ''' otherwise m_folderList. With Ctrl held, each loaded child is also ticked or cleared, and
    ''' those nested events repeat the cascade downward without editing any list.
    ''' </summary>
    Private Sub TreeView1_AfterCheck(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterCheck
        Dim theNode As System.Windows.Forms.TreeNode = eventArgs.Node
        On Error GoTo ErrHandler
        Dim index As Integer
        Dim myChildNode As System.Windows.Forms.TreeNode
        ' Static, so the count survives between calls and tells the outer event apart from the
        ' nested ones caused by ticking children. For a Ctrl-check of A with child B: A runs with
        ' 1 and is listed, then B runs with 2 and changes only its own children, and the count
        ' drops back to 0.
        Static nestCount As Integer

        If m_initializing Then Exit Sub
        nestCount += 1
        ' A Ctrl-checked folder is not added to m_folderList here; PrepareFolderlist adds it, with
        ' all its descendants, on OK.
        If theNode.Checked Then
            'Added 
            If nestCount = 1 Then
                WriteToLog("Modifiers: " & Control.ModifierKeys.ToString() & "; (Control = " & 131072 & ")", , "ChooseOutlookFolders.AfterCheck")
                If Control.ModifierKeys = Keys.Control Then
                    AddToSubfoldersWantedList(theNode.Text, theNode.Name, theNode.Tag)
                Else
                    AddToFolderList(theNode.Text, theNode.Name, theNode.Tag)
                End If
            End If
            ' Only children already loaded into the tree are ticked; unloaded levels are covered
            ' by the descendant walk on OK.
            If Control.ModifierKeys = Keys.Control Then
                For index = 0 To theNode.Nodes.Count - 1
                    myChildNode = theNode.Nodes.Item(index)
                    myChildNode.Checked = True
                    myChildNode = Nothing
                Next
            End If
        Else
            'Removed
            If nestCount = 1 Then
                ' The Ctrl state at uncheck decides which list the folder is removed from, so Ctrl
                ' must match how it was checked.
                If Control.ModifierKeys = Keys.Control Then
                    RemoveFromSubfoldersWantedList(theNode.Text, theNode.Name, theNode.Tag)
                Else
                    RemoveFromFolderList(theNode.Text, theNode.Name, theNode.Tag)
                End If
            End If
            If Control.ModifierKeys = Keys.Control Then
                For index = 0 To theNode.Nodes.Count - 1
                    myChildNode = theNode.Nodes.Item(index)
                    myChildNode.Checked = False
                    myChildNode = Nothing
                Next
            End If
        End If
        nestCount -= 1
        Exit Sub
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ChooseOutlookFolders.NodeCheck")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns an entry ID starting with "0" unchanged. For any other ID it resolves the folder and
    ''' returns the EntryID the folder reports, or the original ID if it cannot be resolved.
    ''' </summary>
    Private Function GetLongTermEntryId(ByVal folderEntryId As String, ByVal folderStoreId As String) As String
        GetLongTermEntryId = folderEntryId
        ' The ID is compared as text, so only its first character decides whether a lookup is
        ' made.
        If folderEntryId.StartsWith("0") = False Then
            Dim myRDOFolder As Redemption.RDOFolder = GetRDOFolder(folderEntryId, folderStoreId)
            If myRDOFolder Is Nothing = False Then
                GetLongTermEntryId = myRDOFolder.EntryID
            Else
                GetLongTermEntryId = folderEntryId
            End If
            myRDOFolder = Nothing
        End If
    End Function

    ''' <summary>
    ''' Adds a folder under its normalized entry ID and ticks any matching history line.
    ''' </summary>
    Private Sub AddToFolderList(ByVal folderName As String, ByVal folderEntryId As String, ByVal folderStoreId As String)
        'If the folder is already in the list, this function will fail and not try to add it.

        On Error GoTo ErrHandler
        Dim entryId As String
        If folderEntryId.StartsWith("0") Then
            entryId = folderEntryId
        Else
            entryId = GetLongTermEntryId(folderEntryId, folderStoreId)
        End If
        ' Both the given ID and its normalized form are tried, so a folder already stored under
        ' either key is not added again.
        If m_folderList.ContainsKey(folderEntryId & ":" & folderStoreId) = True Or m_folderList.ContainsKey(entryId & ":" & folderStoreId) = True Then
            Exit Sub
        End If
        Dim myFolder As New CFolder
        Dim myKeyValue As String
        myFolder.Name = folderName
        myFolder.EntryId = entryId
        myFolder.StoreId = folderStoreId
        m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)
        UpdateCheckInCheckBoxList(myFolder.EntryId, myFolder.StoreId, True)
        Exit Sub
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "SharedFolders.AddToFoldersList")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Removes a folder stored under the given key or, failing that, under its normalized entry ID,
    ''' and clears the tick on its history line.
    ''' </summary>
    Private Sub RemoveFromFolderList(ByVal folderName As String, ByVal folderEntryId As String, ByVal folderStoreId As String)
        If m_folderList.ContainsKey(folderEntryId & ":" & folderStoreId) = True Then
            m_folderList.Remove(folderEntryId & ":" & folderStoreId)
            UpdateCheckInCheckBoxList(folderEntryId, folderStoreId, False)
        Else
            ' Normalization is needed only when the given ID is not the one the folder was stored
            ' under.
            Dim entryId As String = GetLongTermEntryId(folderEntryId, folderStoreId)
            If m_folderList.ContainsKey(entryId & ":" & folderStoreId) = True Then
                m_folderList.Remove(entryId & ":" & folderStoreId)
                UpdateCheckInCheckBoxList(entryId, folderStoreId, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like AddToFolderList on the Ctrl-checked list, but leaves the history list alone.
    ''' </summary>
    Private Sub AddToSubfoldersWantedList(ByVal folderName As String, ByVal folderEntryId As String, ByVal folderStoreId As String)
        'If the folder is already in the list, this function will fail and not try to add it.

        On Error GoTo ErrHandler
        Dim entryId As String
        If folderEntryId.StartsWith("0") Then
            entryId = folderEntryId
        Else
            entryId = GetLongTermEntryId(folderEntryId, folderStoreId)
        End If
        If m_subfoldersWantedList.ContainsKey(folderEntryId & ":" & folderStoreId) = True Or _
            m_subfoldersWantedList.ContainsKey(entryId & ":" & folderStoreId) = True Then
            Exit Sub
        End If
        Dim myFolder As New CFolder
        Dim myKeyValue As String
        myFolder.Name = folderName
        myFolder.EntryId = entryId
        myFolder.StoreId = folderStoreId
        m_subfoldersWantedList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)
        Exit Sub
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "SharedFolders.AddToSubfoldersWantedList")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Works like RemoveFromFolderList on the Ctrl-checked list, without touching the history list.
    ''' </summary>
    Private Sub RemoveFromSubfoldersWantedList(ByVal folderName As String, ByVal folderEntryId As String, ByVal folderStoreId As String)
        If m_subfoldersWantedList.ContainsKey(folderEntryId & ":" & folderStoreId) = True Then
            m_subfoldersWantedList.Remove(folderEntryId & ":" & folderStoreId)
        Else
            Dim entryId As String = GetLongTermEntryId(folderEntryId, folderStoreId)
            If m_subfoldersWantedList.ContainsKey(entryId & ":" & folderStoreId) = True Then
                m_subfoldersWantedList.Remove(entryId & ":" & folderStoreId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when every descendant of rootNode is checked, walking depth first and
    ''' stopping at the first unchecked node. A node with no children returns True. For A with a
    ''' checked leaf B and an unchecked leaf C, B passes and C returns False.
    ''' </summary>
    Private Function AllChildrenChecked(ByRef rootNode As System.Windows.Forms.TreeNode) As Boolean
        On Error GoTo mShowError
        AllChildrenChecked = False
        Dim childNode As System.Windows.Forms.TreeNode = rootNode.FirstNode
        Dim allChecked As Boolean = True
        Do While Not (childNode Is Nothing)
            If childNode.Checked = False Then
                AllChildrenChecked = False
                childNode = Nothing
                Exit Function
            End If
            ' Recurses into each checked child before moving to its next sibling.
            allChecked = AllChildrenChecked(childNode)
            If allChecked = True Then
                childNode = childNode.NextNode
            Else
                childNode = Nothing
            End If
        Loop
        Return allChecked

mShowError:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ChooseOutlookFolders.AllChildrenChecked")
    End Function

    ''' <summary>
    ''' The root and each child are added only if absent. Any error makes ErrHandler leave this
    ''' level of the walk without a message.
    ''' </summary>
    Private Sub EnumerateAllChildrenIntoList(ByRef rootFolder As Redemption.RDOFolder)
        On Error GoTo ErrHandler
        Dim index As Integer
        Dim count As Integer
        Dim childFolder As Redemption.RDOFolder
        Dim myFolder As CFolder
        myFolder = New CFolder
        myFolder.Name = rootFolder.Name
        myFolder.EntryId = rootFolder.EntryID
        myFolder.StoreId = rootFolder.StoreID
        If m_folderList.ContainsKey(myFolder.EntryId & ":" & myFolder.StoreId) = False Then
            m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)
        End If
        myFolder = Nothing
        ' Child folders are read from index 1 to Count.
        count = rootFolder.Folders.Count
        For index = 1 To count
            childFolder = rootFolder.Folders.Item(index)
            myFolder = New CFolder
            myFolder.Name = childFolder.Name
            myFolder.EntryId = childFolder.EntryID
            myFolder.StoreId = childFolder.StoreID
            If m_folderList.ContainsKey(myFolder.EntryId & ":" & myFolder.StoreId) = False Then m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)
            If childFolder.Folders Is Nothing = False Then
                If childFolder.Folders.Count > 0 Then
                    ' Only folders that report subfolders are walked further.
                    EnumerateAllChildrenIntoList(childFolder)
                End If
            End If
            myFolder = Nothing
            childFolder = Nothing
        Next
' Normal completion falls through to this label as well, and both paths simply leave.
ErrHandler:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Finds the node whose FullPath equals givenPath within theNode's subtree, depth first,
    ''' returning the first match or Nothing. An unloaded node whose path text appears inside
    ''' givenPath is expanded on the way, which loads its children through AfterExpand. The test is
    ''' a substring test, so "S\In" is opened while searching "S\Inbox\Bills".
    ''' </summary>
    Private Function FindRecursive(ByVal givenPath As String, ByVal theNode As System.Windows.Forms.TreeNode) As System.Windows.Forms.TreeNode
        FindRecursive = Nothing
        If theNode.FullPath = givenPath Then
            Return theNode
        Else
            Dim foundNode As System.Windows.Forms.TreeNode = Nothing

            ' A node with one placeholder child has not been loaded, so its children are searched
            ' only after the expansion.
            If theNode.GetNodeCount(False) = 1 Then
                If theNode.FirstNode.Text = m_expandingSubfoldersText Then
                    If givenPath.Contains(theNode.FullPath) Then
                        theNode.Expand()
                        theNode.EnsureVisible()
                        ' DoEvents runs pending window messages, including timer ticks, during the
                        ' search.
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(10)
                    End If
                End If
            End If

            ' Each child is tested directly before its own subtree is searched.
            For Each node As System.Windows.Forms.TreeNode In theNode.Nodes
                If node.FullPath = givenPath Then
                    Return node
                End If
                foundNode = FindRecursive(givenPath, node)
                If foundNode Is Nothing = False Then
                    Return foundNode
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Finds the node for a folder path anywhere in the tree. A leading "\\" is dropped to match
    ''' TreeNode.FullPath, each top-level node is searched in order and the first match wins.
    ''' Nothing is returned when no node matches or an error occurs.
    ''' </summary>
    Private Function FindNodeAtPath(ByVal givenPath As String) As System.Windows.Forms.TreeNode
        On Error GoTo ErrHandler
        FindNodeAtPath = Nothing
        Dim foundNode As System.Windows.Forms.TreeNode
        Dim treeNodePath As String
        ' "\\Store\Inbox" becomes "Store\Inbox", while a path without the prefix is used as it is.
        If givenPath.StartsWith("\\") = True Then
            treeNodePath = givenPath.Substring(2)
        Else
            treeNodePath = givenPath
        End If
        For Each node As System.Windows.Forms.TreeNode In TreeView1.Nodes
            foundNode = FindRecursive(treeNodePath, node)
            If foundNode Is Nothing = False Then
                Return foundNode
            End If
        Next
        Exit Function
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred searching for '" & givenPath & "' " & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "FindNodeAtPath")
        Exit Function
    End Function

    ''' <summary>
    ''' Opens the tree level by level down to a "\\Store\Folder" path. "\\S\Inbox\Bills" is split
    ''' into S, Inbox and Bills, giving the paths "S", "S\Inbox" and "S\Inbox\Bills" in turn. Each
    ''' later level is searched under the node found for the previous one and fully expanded. If a
    ''' level is not found, the next level is searched from the tree's top again.
    ''' </summary>
    Private Function ExpandToFolder(ByVal givenPath As String) As Boolean
        Dim myLeftOverPath As String
        Dim myParts() As String
        Dim myTreeNode As System.Windows.Forms.TreeNode = Nothing
        Dim myCumulativeFullPath As String = ""
        Dim index_Renamed As Integer

        ' The first two characters are assumed to be "\\" and are dropped without a check; a
        ' shorter string throws and the error reaches the caller's handler.
        myLeftOverPath = givenPath.Substring(2)
        myParts = Split(myLeftOverPath, "\")
        For index_Renamed = myParts.GetLowerBound(0) To myParts.GetUpperBound(0)
            If myCumulativeFullPath = "" Then
                myCumulativeFullPath = myParts(index_Renamed)
            Else
                myCumulativeFullPath = myCumulativeFullPath & "\" & myParts(index_Renamed)
            End If
            ' The first level, or any level after a miss, is searched from the top of the tree.
            If myTreeNode Is Nothing Then
                myTreeNode = FindNodeAtPath(myCumulativeFullPath)
            Else
                Dim parentNode As System.Windows.Forms.TreeNode = myTreeNode
                myTreeNode = Nothing
                myTreeNode = FindRecursive(myCumulativeFullPath, parentNode)
                If myTreeNode Is Nothing = False Then
                    ' ExpandAll also opens every node below the one found, loading each of their
                    ' levels through AfterExpand.
                    myTreeNode.ExpandAll()
                    myTreeNode.EnsureVisible()
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Loads the folder icons at 18 by 18 pixels under the keys used by GetFolderNames,
    ''' GetContainerFolderImage and GetFolderImage. A missing file makes FromFile throw, and nothing
    ''' here handles it.
    ''' </summary>
    Private Sub LoadImageList()
        ImageList1.ImageSize = New System.Drawing.Size(18, ImageList1.ImageSize.Height)
        ImageList1.ImageSize = New System.Drawing.Size(ImageList1.ImageSize.Width, 18)
        ' The last part of this path is used as a file-name prefix, not as a folder: joined with
        ' "-Inbox.png", it names a file in the Toolbars folder.
        Dim pth As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "Toolbars", "OL2003")
        ImageList1.Images.Add("MailItems", System.Drawing.Image.FromFile(pth & "-Inbox.png"))
        ImageList1.Images.Add("PostItems", System.Drawing.Image.FromFile(pth & "-Subfolders.png"))
        ImageList1.Images.Add("CalendarItems", System.Drawing.Image.FromFile(pth & "-Calendar.png"))
        ImageList1.Images.Add("ContactItems", System.Drawing.Image.FromFile(pth & "-Contacts.png"))
        ImageList1.Images.Add("DeletedItems", System.Drawing.Image.FromFile(pth & "-DeletedItems.png"))
        ImageList1.Images.Add("Inbox", System.Drawing.Image.FromFile(pth & "-Inbox.png"))
        ImageList1.Images.Add("Drafts", System.Drawing.Image.FromFile(pth & "-Drafts.png"))
        ImageList1.Images.Add("JournalItems", System.Drawing.Image.FromFile(pth & "-Journal.png"))
        ImageList1.Images.Add("JunkEmail", System.Drawing.Image.FromFile(pth & "-JunkEmail.png"))
        ImageList1.Images.Add("NoteItems", System.Drawing.Image.FromFile(pth & "-Notes.png"))
        ImageList1.Images.Add("Outbox", System.Drawing.Image.FromFile(pth & "-Outbox.png"))
        ImageList1.Images.Add("PersonalFolders", System.Drawing.Image.FromFile(pth & "-PersonalFolders.png"))
        ImageList1.Images.Add("SentItems", System.Drawing.Image.FromFile(pth & "-SentItems.png"))
        ImageList1.Images.Add("Subfolders", System.Drawing.Image.FromFile(pth & "-SubFolders.png"))
        ImageList1.Images.Add("TaskItems", System.Drawing.Image.FromFile(pth & "-Tasks.png"))
        ImageList1.Images.Add("TopLevelFolders", System.Drawing.Image.FromFile(pth & "-TopLevelFolders.png"))
        m_imageListLoaded = True
    End Sub

    ''' <summary>
    ''' Chooses a tree icon key for a folder read from the MAPI table. Exact English names of
    ''' default folders are matched first, then the prefix of the folder's default item type text.
    ''' For example, "Calendar" of type "IPF.Appointment" gets "CalendarItems", while "Projects" of
    ''' type "IPF.Note" gets "Subfolders".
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
        Else
            ' Names are compared exactly and case-sensitively, so a folder with a localized name
            ' is given its icon by type instead.
            If folderDefaultItemType.StartsWith("IPF.Appointment") Then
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
                'Unknown, return mail
                Return "Subfolders"
            End If
        End If
    End Function

    ''' <summary>
    ''' Chooses the icon key for a folder object, used when cmdNewFolder_Click adds a node. It
    ''' matches the same names as GetContainerFolderImage, then the numeric DefaultItemType: 2 and 7
    ''' both give "ContactItems", while 0, 6 and any unlisted value give "Subfolders".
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
        Else
            ' The numbers here are compared with the folder object's numeric type, not with the
            ' type text the MAPI table returns.
            If olFolder.DefaultItemType = 1 Then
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
                'Unknown, return mail
                Return "Subfolders"
            End If
        End If
    End Function

    ''' <summary>
    ''' Double-clicking a search result confirms it as the OK button would.
    ''' </summary>
    Private Sub lstSearchResults_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstSearchResults.DoubleClick
        Call cmdOk_Click(lstSearchResults, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' A single quote is stored as the literal text Chr$(39) and "&amp;" as "&amp;amp;". Each is
    ''' turned back for display. Example: "Bob's" is filtered as "Bob" followed by "Chr$(39)s". The
    ''' LIKE pattern has wildcards on both sides, in quotes.
    ''' </summary>
    Private Sub txtSearchFor_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtSearchFor.TextChanged
        On Error GoTo ErrHandler
        ' Without a loaded folder list there is no recordset to search.
        If m_recordset Is Nothing Then Exit Sub
        With m_recordset
            If txtSearchFor.Text = "" = False Then
                Dim search As String = txtSearchFor.Text
                search = Replace(search, "'", "Chr$(" & 39 & ")")
                search = Replace(search, "&", "&amp;")
                .Filter = "FullName LIKE '*" & search & "*'"
            Else
                .Filter = ""
            End If
            lstSearchResults.Items.Clear()
            Dim index As Integer
            Dim folderName As String
            ' Setting Filter moves the recordset to its first matching record, so the loop reads
            ' RecordCount rows from there, advancing with MoveNext.
            For index = 1 To .RecordCount
                ' Results show the folder path even though the filter matches FullName.
                folderName = .Fields("FolderPath").Value
                folderName = Replace(folderName, "Chr$(" & 39 & ")", "'")
                folderName = Replace(folderName, "&amp;", "&")
                lstSearchResults.Items.Add(folderName)
                .MoveNext()
            Next
        End With
        Exit Sub
ErrHandler:
        Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, Globals_Renamed.m_section & ".txtSearchFor_Change")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Resolves a folder by trying its path first, then its entry ID alone, then the entry ID with
    ''' its store ID. A path without a leading "\\" gets one, so a TreeNode.FullPath can be passed
    ''' directly. All errors are swallowed and Nothing is returned when every attempt fails.
    ''' </summary>
    Public Function GetRDOFolder(ByVal EntryId As String, ByVal StoreId As String, Optional ByVal fullPath As String = "") As Redemption.RDOFolder
        On Error Resume Next
        Dim myRDOFolder As Redemption.RDOFolder = Nothing
        ' With no path given, the entry ID alone decides.
        If fullPath <> "" Then
            If fullPath.StartsWith("\\") Then
                myRDOFolder = m_rdoSession.GetFolderFromPath(fullPath)
            Else
                myRDOFolder = m_rdoSession.GetFolderFromPath("\\" & fullPath)
            End If
        End If
        ' The store-qualified lookup is tried only when the entry ID alone finds nothing.
        If myRDOFolder Is Nothing = True Then
            myRDOFolder = m_rdoSession.GetFolderFromID(EntryId)
            If myRDOFolder Is Nothing = True Then
                myRDOFolder = m_rdoSession.GetFolderFromID(EntryId, StoreId)
            End If
            Err.Clear()
        End If
        Return myRDOFolder
    End Function

    ''' <summary>
    ''' Adds a ticked history line for a folder path unless an identical line is already there. An
    ''' existing line keeps its current tick state.
    ''' </summary>
    Public Sub UpdateCheckBoxList(ByVal FolderName As String)
        Dim i As Integer
        Dim bFound As Boolean = False
        Dim historyEntry As String
        Dim miniClientName As String
        Const quo As String = """"

        Try
            Dim parts() As String = FolderName.Split("\")
            ' A line is the last path part, a space and the full path in double quotes:
            ' "\\S\Inbox\Bills" gives Bills followed by "\\S\Inbox\Bills" in quotes.
            miniClientName = parts(parts.Length - 1).Trim()
            historyEntry = miniClientName & " " & quo & FolderName & quo

            'Make sure this item isn't already in history
            For i = 0 To CLBRecentlyUsed.Items.Count - 1
                ' Lines are compared as exact text.
                If CLBRecentlyUsed.Items(i).ToString = historyEntry Then
                    bFound = True
                End If
            Next

            'Add it if not there
            If Not bFound Then CLBRecentlyUsed.Items.Add(historyEntry, True)
        Catch ex As Exception
            Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , Globals_Renamed.m_section & ".UpDateCheckBoxList")
        End Try

    End Sub
    ''' <summary>
    ''' The match is on the quoted path, so a parent path does not hit its descendants. For
    ''' example, "\\S\Inbox" ticks Inbox "\\S\Inbox" but not Bills "\\S\Inbox\Bills".
    ''' m_initializing is raised around each change so the ItemCheck-to-tree round trip does not
    ''' reach AfterCheck and edit the folder lists again.
    ''' </summary>
    Public Sub UpdateCheckInCheckBoxList(ByVal EntryId As String, ByVal StoreId As String, ByVal Checked As Boolean)
        Try
            ' A folder that cannot be resolved makes FolderPath fail on Nothing, and the Catch
            ' shows the message.
            Dim myRDOFolder As Redemption.RDOFolder = GetRDOFolder(EntryId, StoreId)
            Dim currentFolder As Redemption.RDOFolder2 = myRDOFolder
            Dim currentFolderPath As String = currentFolder.FolderPath
            Dim i As Integer

            For i = 0 To CLBRecentlyUsed.Items.Count - 1
                If CLBRecentlyUsed.Items(i).ToString.Contains("""" & currentFolderPath & """") Then
                    m_initializing = True
                    CLBRecentlyUsed.SetItemChecked(i, Checked)
                    m_initializing = False
                End If
            Next
        Catch ex As Exception
            Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , Globals_Renamed.m_section & ".UpDateCheckBoxList")
        End Try
    End Sub
    ''' <summary>
    ''' Appends the stored history lines from slots "FolderHistory0" to "FolderHistory19" in slot
    ''' order, unticked, skipping empty slots and lines already in the list.
    ''' </summary>
    Public Sub LoadCheckBoxList()
        Dim i As Integer
        Dim slot As Integer
        Dim found As Boolean = False
        Dim historyEntry As String

        Try
            Dim YSAppTitle As String = CYSUtil.YSUtil_GetAppTitle()
            For slot = 0 To 19
                found = False
                ' Only 20 slots are read, though SaveHistoryList may write more.
                historyEntry = GetSetting(YSAppTitle, Globals_Renamed.m_section, "FolderHistory" & slot, "")
                If historyEntry.Length <> 0 Then
                    For i = 0 To CLBRecentlyUsed.Items.Count - 1
                        If CLBRecentlyUsed.Items(i).ToString = historyEntry Then
                            found = True
                        End If
                    Next
                End If
                ' Lines added as ticked earlier in ShowIt keep their place at the top.
                If Not found Then
                    If historyEntry.Length <> 0 Then CLBRecentlyUsed.Items.Add(historyEntry, False)
                End If
            Next
        Catch ex As Exception
            Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , Globals_Renamed.m_section & ".UpDateCheckBoxList")
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the stored history. It clears slots 0 to 19, moves each folder in the settled
    ''' m_folderList to the top of the visible list, removing its old copies, and then writes every
    ''' line in list order from slot 0. For list [X, Y] with Y then Z chosen, Y moves up to give [Y,
    ''' X], then Z is inserted to give [Z, Y, X].
    ''' </summary>
    Public Sub SaveHistoryList()
        Dim i As Integer

        Try
            Dim YSAppTitle As String = CYSUtil.YSUtil_GetAppTitle()

            ' Each slot is cleared in its own Try, so one failure does not stop the others.
            For i = 0 To 19
                Try
                    SaveSetting(YSAppTitle, Globals_Renamed.m_section, "FolderHistory" & i, "")
                Catch ex1 As Exception
                End Try
            Next
            'add to or move to front of the list
            Dim item As System.Collections.Generic.KeyValuePair(Of String, CFolder)
            Dim myRDOFolder As Redemption.RDOFolder
            ' The folder enumerated last ends up at the top of the list.
            With m_folderList
                For Each item In m_folderList
                    myRDOFolder = GetRDOFolder(item.Value.EntryId, item.Value.StoreId)
                    If myRDOFolder Is Nothing = False Then
                        Dim quo As String = """"
                        Dim currentFolder As Redemption.RDOFolder2 = myRDOFolder
                        Dim currentFolderPath As String = currentFolder.FolderPath
                        Dim parts() As String = currentFolderPath.Split("\")
                        Dim miniClientName As String = parts(parts.Length - 1).Trim()
                        Dim clientName As String = miniClientName & " " & quo & currentFolderPath & quo

                        ' Walks backwards so RemoveAt does not shift lines not yet checked.
                        For i = CLBRecentlyUsed.Items.Count - 1 To 0 Step -1
                            Dim affected As String = CLBRecentlyUsed.Items(i).ToString
                            If CLBRecentlyUsed.Items(i).ToString = clientName Then
                                CLBRecentlyUsed.Items.RemoveAt(i)
                            End If
                        Next
                        ' Insert adds the line unticked, so the tick it had is not carried over.
                        CLBRecentlyUsed.Items.Insert(0, clientName)
                    End If
                    myRDOFolder = Nothing
                Next item
            End With

            Dim historyEntry As String
            ' Every line is written, so more than 20 slots can be saved, while LoadCheckBoxList
            ' reads only slots 0 to 19.
            For i = 0 To CLBRecentlyUsed.Items.Count - 1
                historyEntry = CLBRecentlyUsed.Items(i).ToString()
                SaveSetting(YSAppTitle, Globals_Renamed.m_section, "FolderHistory" & i, historyEntry)
            Next

        Catch ex As Exception
            Globals_Renamed.YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , Globals_Renamed.m_section & ".SaveHistoryList")
        End Try

    End Sub

    ''' <summary>
    ''' Each call creates a CLog and saves the message under Globals_Renamed.m_section with the
    ''' calling function's name.
    ''' </summary>
    Private Sub WriteToLog(ByRef msg As String, Optional ByRef btns As MsgBoxStyle = Nothing, Optional ByRef functionName As String = Nothing)
        Dim myLog As CLog = New CLog
        myLog.SaveMessage(Globals_Renamed.m_section, functionName, msg, False)
        myLog = Nothing
    End Sub
    ''' <summary>
    ''' One-shot: the timer stops itself and ends the window during which m_initializing suppresses
    ''' the check and select handlers.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        m_initializing = False
    End Sub

    ''' <summary>
    ''' Runs when the form is shown, after ShowIt has set the localized title and tab labels, so the
    ''' title is replaced here with fixed English text.
    ''' </summary>
    Private Sub frmChooseOutlookFolders4_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Choose Outlook Folder(s)"
        Call CYSUtil.YSUtil_SetTheme(Me)
        ' Removes the page at index 1, which is why ShowIt relabels the second page only when it
        ' exists.
        vsIndexTab1.TabPages.RemoveAt(1)
        vsIndexTab1.SelectedIndex = 0
        vsIndexTab1.SelectedTabBold = True
        cmdOK.Select()

    End Sub

    ''' <summary>
    ''' Mirrors a history tick onto the tree. The folder path is the text between the first pair of
    ''' double quotes in the line. The node is found, expanding unloaded levels on the way, then
    ''' scrolled into view, selected and given the new check state. That check raises BeforeCheck
    ''' and AfterCheck, so m_folderList follows unless m_initializing is True. Errors inside the Try
    ''' are ignored.
    ''' </summary>
    Private Sub CLBRecentlyUsed_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles CLBRecentlyUsed.ItemCheck
        Dim clientname As String = CLBRecentlyUsed.Items(e.Index).ToString
        Dim node As System.Windows.Forms.TreeNode
        Const quo As String = """"
        Dim parts() As String
        parts = clientname.Split(quo)
        ' Splitting on the double quote leaves the quoted path in element 1, because the path is
        ' the first quoted part of the line.
        Dim folderPath As String = parts(1)
        Try
            folderPath.Replace(quo, "")
            node = FindNodeAtPath(folderPath)

            ' ItemCheck fires before the item's state changes, so NewValue holds the state being
            ' applied.
            If e.NewValue = CheckState.Checked Then
                If Not node Is Nothing Then
                    node.EnsureVisible()
                    node.Checked = True
                    TreeView1.SelectedNode = node
                End If
            Else
                If Not node Is Nothing Then
                    node.EnsureVisible()
                    node.Checked = False
                    TreeView1.SelectedNode = node
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Escape marks the outcome as cancelled but, unlike the Cancel button, still raises
    ''' FoldersChosen with the list as it stands before hiding the form.
    ''' </summary>
    Private Sub frmChooseOutlookFoldersWithHistory_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            m_cancelled = True
            m_keepGoing = False
            RaiseEvent FoldersChosen(m_folderList)
            HideIt()
        End If
    End Sub
End Class
