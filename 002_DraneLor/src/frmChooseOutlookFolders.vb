' Lets the user choose one or several Outlook folders from every MAPI store, either in a lazily
' loaded TreeView or, when the UseNativeOutlookPickFolders setting is nonzero, in Redemption's own
' select-folders dialog. ShowIt drives it once Application and folderList are set. It attaches a
' Redemption session to Outlook's MAPI namespace, adds a root node per store, pre-checks or opens
' the listed folders and shows the form modally. Check and select handlers keep m_folderList and
' m_subfoldersWantedList current once a one-shot timer has cleared m_initializing. OK and Cancel
' finish the list in PrepareFolderlist, raise FoldersChosen and hide the form, which keeps its
' tree for the next call.
#Region "Imports"
Imports ADODB
Imports Microsoft.Office.Interop
Imports DraneLor.Globals_Renamed
Imports DraneLor.CYSUtil
Imports Redemption
#End Region
#Region "frmChooseOutlookFolders"
Public Class frmChooseOutlookFolders

    Private Const m_friendlyName As String = "Elneto Software"
    ''' <summary>
    ''' Registry section, under the application title, that holds the saved window geometry, the
    ''' UseNativeOutlookPickFolders and FlushOutlookFolderCache flags and the language strings
    ''' loaded by ShowIt. The MRU list lives under m_Section instead.
    ''' </summary>
    Private Const m_engineSection As String = "ElnetoSoftware"

    ''' <summary>
    ''' Text of the placeholder child given to every node whose subfolders have not been fetched
    ''' yet. AfterExpand and FindRecursive treat a node as unloaded when its single child has
    ''' exactly this text, so ShowIt swaps in the localized text before any node is added.
    ''' </summary>
    Private m_expandingSubfoldersText As String = "Expanding Subfolders..."

    ''' <summary>
    ''' Declared WithEvents so OnBeforeClose and OnSelectFolder reach the handlers below; it holds a
    ''' dialog only while NativePickFolder runs.
    ''' </summary>
    Private WithEvents m_pickFoldersDialog As RDOSelectFoldersDialog
    Private m_nameSpace As Outlook.NameSpace
    Private m_rdoSession As RDOSession

    ''' <summary>
    ''' cmdNewFolder_Click uses this as the parent of a new folder; AfterSelect, AfterExpand and
    ''' ShowIt all overwrite it.
    ''' </summary>
    Private m_node As System.Windows.Forms.TreeNode 'This is the node currently selected or the parent of the current folder
    Private m_parent As System.Windows.Forms.TreeNode 'This is the parent of the node currently chosen
    ''' <summary>
    ''' Node queued for selection. GetFolderNames sets it to the last pre-checked node and ShowIt to
    ''' the Inbox node; Timer1_Tick selects it and clears it once the form is showing.
    ''' </summary>
    Private m_SelectedNode As System.Windows.Forms.TreeNode
    ''' <summary>
    ''' Kept with the tree across ShowIt calls. GetFolderNames records it by entry-id comparison
    ''' while loading, ShowIt falls back to a path search, and it is dropped when the cache flush
    ''' clears the tree.
    ''' </summary>
    Private m_defaultInboxNode As System.Windows.Forms.TreeNode
    ''' <summary>
    ''' The default Inbox and Contacts names and ids are read once per form instance in ShowIt; an
    ''' empty name means not fetched yet.
    ''' </summary>
    Private m_defaultInboxEntryId As String
    Private m_defaultInboxStoreId As String
    Private m_defaultInboxFullPath As String
    Private m_defaultInboxName As String
    Private m_defaultContactsName As String
    Private m_defaultContactsEntryId As String
    Private m_defaultContactsStoreId As String
    ''' <summary>
    ''' The Outbox, Drafts, Conflicts, Sync Issues and Journal names and ids in this block are
    ''' looked up lazily by IsInvalidFolder, an empty name meaning not looked up yet; afterwards
    ''' only the EntryId fields are compared.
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
    ''' The chosen folders, keyed "EntryId:StoreId" with the CFolder as value. It is the working set
    ''' for the check handlers and the result passed out through FoldersChosen and the folderList
    ''' property.
    ''' </summary>
    Private m_folderList As Dictionary(Of String, CFolder)
    ''' <summary>
    ''' Rebuilt by CreateFolderListFullPaths on each ShowIt. The values are Outlook FolderPath
    ''' strings with their leading "\\", which IsNodeInFolderList compares against "\\" plus a
    ''' node's FullPath.
    ''' </summary>
    Private m_folderListFullPaths As Dictionary(Of String, String) 'Key is EntryId:StoreId, Value is folder full path
    ''' <summary>
    ''' Folders checked with Ctrl held, keyed like m_folderList. On OK, PrepareFolderlist adds each
    ''' of them and its whole subtree to m_folderList. ShowIt in multi-folder mode and cmdClear
    ''' start it empty.
    ''' </summary>
    Private m_subfoldersWantedList As Dictionary(Of String, CFolder)
    Private m_singleFolderOnly As Boolean
    Private m_mainLabel As String
    ''' <summary>
    ''' These four flags pick the branch of PrepareFolderlist, which tests them in the order
    ''' deleted, MRU, selected folder, cancelled; ShowIt resets all four to False.
    ''' </summary>
    Private m_cancelled As Boolean
    Private m_deleted As Boolean
    Private m_pickedMRU As Boolean
    Private m_pickedSelectedFolder As Boolean
    Private m_errorOccurred As Boolean
    ''' <summary>
    ''' Holds the first two characters of Outlook's Application.Version string.
    ''' </summary>
    Private m_olVersion As String
    Private m_imageListLoaded As Boolean
    ''' <summary>
    ''' Full Outlook path with a leading "\\", saved by PrepareFolderlist after a single-folder OK;
    ''' the next ShowIt finds that node and scrolls it into view.
    ''' </summary>
    Private m_lastFolderChosen As String
    ''' <summary>
    ''' Set True just before the form is shown, and False by OK and by Cancel.
    ''' </summary>
    Private m_keepGoing As Boolean
    Private m_recordset As Recordset
    ''' <summary>
    ''' While True, BeforeCheck, BeforeSelect, AfterCheck and OnSelectFolder return at once, so
    ''' checks and selections made by code during loading neither change the lists nor prompt the
    ''' user. ShowIt, NativePickFolder and cmdClear set it; Timer1_Tick, the end of cmdClear and the
    ''' error handlers clear it.
    ''' </summary>
    Private m_initializing As Boolean
    Private m_langStrings As Dictionary(Of String, String)
    ''' <summary>
    ''' Set by GetFolderNames when it pre-checks a node during loading. ShowIt then skips walking
    ''' m_folderList with ExpandToFolder, because a chosen node is already visible.
    ''' </summary>
    Private m_ensureVisibleCalled As Boolean

    ''' <summary>
    ''' Raised with the final list by OK, by Cancel (with an empty list) and after the native
    ''' picker.
    ''' </summary>
    Public Event FoldersChosen(ByRef foldersSelected As Dictionary(Of String, CFolder))

    ''' <summary>
    ''' Instruction text used for lblMain and for the native dialog's label; it has to be set before
    ''' ShowIt to take effect.
    ''' </summary>
    Public WriteOnly Property MainLabel() As String
        Set(ByVal Value As String)
            m_mainLabel = Value
        End Set
    End Property

    Public WriteOnly Property Application() As Outlook.Application
        Set(ByVal Value As Outlook.Application)
            ' The version string is trimmed to its first two characters, its major number whenever
            ' that has two digits.
            m_olVersion = Value.Version
            m_olVersion = Strings.Left(m_olVersion, 2)
            m_nameSpace = Nothing
            ' This namespace's MAPIOBJECT later seeds each Redemption session, so this setter must
            ' run before ShowIt or NativePickFolder.
            m_nameSpace = Value.GetNamespace("MAPI")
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

    Public ReadOnly Property ErrorOccurred() As Boolean
        Get
            Return m_errorOccurred
        End Get
    End Property

    'Accepts a dictionary of folder names and folder entryIds serialized as strings, eg "ComputerName Inbox:00000000649DA9AFEE9C634EACD76A00482E56D107020000,ComputerName Drafts:0000000034120403694B4DBB67E85BD70CE909970702000048232"
    Public Property folderList() As Dictionary(Of String, CFolder)
        Get
            Return m_folderList
        End Get
        Set(ByVal Value As Dictionary(Of String, CFolder))
            Dim myKey As String
            Dim myFolder As CFolder

            m_folderList = Nothing
            m_folderList = New Dictionary(Of String, CFolder)

            ' m_folderList is a copy, so check and uncheck changes in the tree leave the caller's
            ' dictionary alone.
            'Replace the EntryId property of each item in the list with the long term entry id from Outlook
            For Each kvp As KeyValuePair(Of String, CFolder) In Value
                myKey = kvp.Key
                myFolder = kvp.Value
                ' AddToFolderList rewrites the id into its long-term form when it can, keys the
                ' copy "EntryId:StoreId" and skips a folder already present under either id, so
                ' duplicate inputs collapse to one entry. An id that GetRDOFolder cannot resolve
                ' is stored as given. Entries named Inbox or Contacts that carry the
                ' "Uninitialized" marker are resolved by name later, in CreateFolderListFullPaths
                ' and NativePickFolder.
                AddToFolderList(myFolder.Name, myFolder.EntryId, myFolder.StoreId)
            Next
            ' Clearing the parameter affects only this setter.
            Value = Nothing
        End Set
    End Property

    'True means the list will contain a single folder only'
    Public Property SingleFolderOnly() As Boolean
        Get
            Return m_singleFolderOnly
        End Get
        Set(ByVal Value As Boolean)
            m_singleFolderOnly = Value
        End Set
    End Property

    ''' <summary>
    ''' Hiding rather than closing keeps the form, its loaded tree and its cached nodes alive, so
    ''' the next ShowIt rebuilds the tree only when it is empty or the flush flag was set.
    ''' </summary>
    Public Sub HideIt()
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Drops the COM and tree references held by the form. m_nameSpace is among them, so
    ''' Application has to be set again before another ShowIt.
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
    ''' Shows Redemption's own folder picker in place of the tree. It pre-selects from m_folderList
    ''' and lets OnSelectFolder veto folders. When the user confirms, it replaces m_folderList with
    ''' the picked folders keyed "EntryId:StoreId". Returns True only when the dialog was confirmed
    ''' and the result was built.
    ''' </summary>
    Private Function NativePickFolder() As Boolean

        On Error GoTo ErrorHandler
        Dim myRdoFolder As Redemption.RDOFolder2
        Dim myFolder As CFolder
        Dim retrievedValue As Integer
        Dim dialogResult As Boolean
        Dim myCount As Integer
        Dim myID As String
        Dim myStoreID As String

        NativePickFolder = False
        m_initializing = True

        ' A new Redemption session is created by ProgID and pointed at Outlook's MAPI session, so
        ' it works on the profile Outlook already has open instead of logging on again.
        m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        m_rdoSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT

        m_pickFoldersDialog = m_rdoSession.GetSelectFoldersDialog

        m_pickFoldersDialog.AllowSizing = True
        ' Captions come from the localized strings by number, the same numbers ShowIt uses for the
        ' tree form's title and its New button.
        m_pickFoldersDialog.Caption = YSUtil_GetHelpForControl(m_langStrings, 218) 'BUG #4875
        m_pickFoldersDialog.LabelCaption = m_mainLabel
        m_pickFoldersDialog.NewCaption = YSUtil_GetHelpForControl(m_langStrings, 222)
        m_pickFoldersDialog.ShowNewButton = True
        m_pickFoldersDialog.ShowParentFolders = True
        m_pickFoldersDialog.ShowPublicFolders = True

        'Remember where the window was last time
        retrievedValue = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersTop", 0)
        WriteToLog("Setting location and size of folders window (top): " & retrievedValue, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.NativePickFolder")
        ' The geometry keys are shared with the tree form. A stored 0 is read as never saved, so
        ' the dialog keeps its own default for that value.
        If retrievedValue <> 0 Then m_pickFoldersDialog.Top = retrievedValue

        retrievedValue = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersLeft", 0)
        WriteToLog("Setting location and size of folders window (left): " & retrievedValue, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.NativePickFolder")
        If retrievedValue <> 0 Then m_pickFoldersDialog.Left = retrievedValue

        retrievedValue = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersHeight", 0)
        WriteToLog("Setting location and size of folders window (height): " & retrievedValue, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.NativePickFolder")
        If retrievedValue <> 0 Then m_pickFoldersDialog.Height = retrievedValue

        retrievedValue = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersWidth", 0)
        WriteToLog("Setting location and size of folders window (width): " & retrievedValue, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.NativePickFolder")
        If retrievedValue <> 0 Then m_pickFoldersDialog.Width = retrievedValue

        myRdoFolder = Nothing

        ' Single mode pre-selects the first entry of m_folderList only. An entry carrying the
        ' "Uninitialized" marker is resolved by name to the default Inbox or Contacts; any other
        ' name gets an error message and nothing is pre-selected.
        If m_singleFolderOnly Then
            m_pickFoldersDialog.AllowMultipleSelection = False
            If m_folderList IsNot Nothing Then
                If m_folderList.Count > 0 Then
                    For Each kvp As KeyValuePair(Of String, CFolder) In m_folderList
                        myID = kvp.Value.EntryId
                        myStoreID = kvp.Value.StoreId
                        If myID = "Uninitialized" Then
                            If kvp.Value.Name = "Inbox" Then
                                myRdoFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                            Else
                                If kvp.Value.Name = "Contacts" Then
                                    myRdoFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
                                Else
                                    YSUtil_MsgBox("Error occurred trying to fetch IDs of folder '" & kvp.Value.Name & "'.  Reason: " _
                                                  & Err.Description, vbOKOnly, m_Section & "..NativePickFolder")
                                End If
                            End If
                        Else
                            ' Lookup errors are swallowed, so a stale or foreign id just leaves
                            ' the dialog without a pre-selection, which is logged below. The store
                            ' id is passed only when one is known.
                            On Error Resume Next
                            If myStoreID = "" Then
                                myRdoFolder = m_rdoSession.GetFolderFromID(myID)
                            Else
                                myRdoFolder = m_rdoSession.GetFolderFromID(myID, myStoreID)
                            End If
                            Err.Clear()
                            On Error GoTo ErrorHandler
                        End If

                        If myRdoFolder IsNot Nothing Then
                            m_pickFoldersDialog.SelectedFolder = myRdoFolder
                        Else
                            WriteToLog("Error occurred pre-selecting folder '" & kvp.Value.Name & "'...continuing", MsgBoxStyle.OkCancel, "NativePickFolder")
                        End If
                        ' Leaves after the first entry, since a single-selection dialog shows only
                        ' one folder.
                        Exit For
                    Next
                End If
            End If
        Else
            ' Multi mode feeds every entry's id into SelectedEntryIds. "Uninitialized" entries
            ' named Inbox or Contacts are first resolved to their default folder's id, and the
            ' other "Uninitialized" entries are logged and skipped. Known ids are added without
            ' being checked against the session.
            m_pickFoldersDialog.AllowMultipleSelection = True
            If m_folderList IsNot Nothing Then
                If m_folderList.Count > 0 Then
                    For Each kvp As KeyValuePair(Of String, CFolder) In m_folderList
                        myID = kvp.Value.EntryId
                        If myID = "Uninitialized" Then
                            If kvp.Value.Name = "Inbox" Then
                                myRdoFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                                myID = myRdoFolder.EntryID
                            Else
                                If kvp.Value.Name = "Contacts" Then
                                    myRdoFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
                                    myID = myRdoFolder.EntryID
                                Else
                                    YSUtil_MsgBox("Error occurred trying to fetch IDs of folder '" & kvp.Value.Name & "'.  Reason: " _
                                        & Err.Description, vbOKOnly, m_Section & "...NativePickFolder")
                                    myID = ""
                                End If
                            End If
                            myRdoFolder = Nothing
                        End If
                        If myID <> "" Then
                            m_pickFoldersDialog.SelectedEntryIds.Add(myID)
                        Else
                            WriteToLog("Error occurred pre-selecting multi-folder '" & kvp.Value.Name & "'", MsgBoxStyle.OkCancel, "NativePickFolder")
                        End If
                    Next
                End If
            End If
        End If

        ' m_initializing stays True until Timer1 first ticks inside the modal loop of Display.
        ' OnSelectFolder therefore ignores selection events raised while the dialog opens with its
        ' pre-selection.
        Timer1.Interval = 100
        Timer1.Start()

        WriteToLog("Showing folders window", MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.NativePickFolder")

        ' Blocks until the dialog closes; True means the user confirmed a selection.
        dialogResult = m_pickFoldersDialog.Display()

        WriteToLog("Back from showing folders window", MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.NativePickFolder")

        If dialogResult Then
            ' A single-selection result is read from SelectedFolder and becomes the only entry of
            ' a fresh m_folderList.
            If Not m_pickFoldersDialog.AllowMultipleSelection Then
                'Set the return argument
                m_folderList = Nothing
                m_folderList = New Dictionary(Of String, CFolder)
                myRdoFolder = m_pickFoldersDialog.SelectedFolder
                myFolder = New CFolder
                myFolder.Name = myRdoFolder.Name
                myFolder.EntryId = myRdoFolder.EntryID
                myFolder.StoreId = myRdoFolder.StoreID
                m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)
                myFolder = Nothing
                myRdoFolder = Nothing
            Else
                'Set the return argument
                m_folderList = Nothing
                m_folderList = New Dictionary(Of String, CFolder)

                'Go through the selected entryIds one by one and get the appropriate folder.
                For myCount = 1 To m_pickFoldersDialog.SelectedEntryIds.Count
                    ' SelectedEntryIds is 1-based. Each id is resolved by entry id alone, and a
                    ' lookup that returns Nothing is skipped. A lookup that raises sends control
                    ' to the handler, with m_folderList holding only the folders read so far.
                    myID = m_pickFoldersDialog.SelectedEntryIds.Item(myCount)
                    myRdoFolder = m_rdoSession.GetFolderFromID(myID)
                    If myRdoFolder IsNot Nothing Then
                        myFolder = New CFolder
                        myFolder.Name = myRdoFolder.Name
                        myFolder.EntryId = myRdoFolder.EntryID
                        myFolder.StoreId = myRdoFolder.StoreID
                        m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)
                        myFolder = Nothing
                    End If
                    myRdoFolder = Nothing
                Next
            End If
            NativePickFolder = True
        End If

        'Object reference set to nothing
        WriteToLog("Setting folders window to nothing", MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.NativePickFolder")
        ' Releasing the WithEvents field also detaches the two dialog event handlers.
        m_pickFoldersDialog = Nothing

        Exit Function
' The result stays False here; ShowIt still raises FoldersChosen with whatever m_folderList holds
' at this point.
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
                      m_Section & ".NativePickFolder")
        m_initializing = False
        Exit Function
    End Function

    ''' <summary>
    ''' Runs whenever the native dialog closes, on OK or Cancel. It saves the dialog's geometry
    ''' under the keys both pickers read, so either picker reopens where the last one closed.
    ''' </summary>
    Private Sub m_pickFoldersDialog_OnBeforeClose(ByRef Cancel As Boolean) Handles m_pickFoldersDialog.OnBeforeClose
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersTop", m_pickFoldersDialog.Top)
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersLeft", m_pickFoldersDialog.Left)
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersHeight", m_pickFoldersDialog.Height)
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersWidth", m_pickFoldersDialog.Width)
        WriteToLog("Set location and size (top): " & m_pickFoldersDialog.Top, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.OnBeforeClose")
        WriteToLog("Set location and size (left): " & m_pickFoldersDialog.Left, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.OnBeforeClose")
        WriteToLog("Set location and size (height): " & m_pickFoldersDialog.Height, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.OnBeforeClose")
        WriteToLog("Set location and size (width): " & m_pickFoldersDialog.Width, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.OnBeforeClose")
    End Sub

    ''' <summary>
    ''' Validates each folder the user highlights in the native dialog. It disables the OK button
    ''' for store roots, search folders, store-level folders and anything IsInvalidFolder rejects.
    ''' </summary>
    Private Sub m_pickFoldersDialog_OnSelectFolder(ByVal Folder As Redemption.RDOFolder, ByRef EnableOkButton As Boolean) Handles m_pickFoldersDialog.OnSelectFolder
        On Error GoTo ErrorHandler

        Dim myRdoFolder As Redemption.RDOFolder2
        Dim myFolderPath As String

        ' During initialization EnableOkButton is left as the dialog set it.
        If Not m_initializing Then
            If Folder.FolderKind = rdoFolderKind.fkRoot Then
                MsgBox("Root mailbox folders cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
                EnableOkButton = False
            ElseIf Folder.FolderKind = rdoFolderKind.fkSearch Then
                MsgBox("Search folders cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
                EnableOkButton = False
            Else
                myRdoFolder = Folder
                myFolderPath = myRdoFolder.FolderPath
                ' FolderPath looks like "\\Mailbox\Inbox". Removing "\\" gives "Mailbox\Inbox",
                ' which still contains "\", whereas a store's top folder "\\Mailbox" becomes
                ' "Mailbox" with no "\" left and is refused.
                myFolderPath = myFolderPath.Replace("\\", "")
                WriteToLog("Checking folder validity for " & myFolderPath, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.OnSelectFolder")

                If Not myFolderPath.Contains("\") Then
                    MsgBox("Root folders cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
                    EnableOkButton = False
                Else
                    ' IsInvalidFolder shows its own message and asks Yes/No for Drafts, Journal,
                    ' Conflicts or Sync Issues; a No answer counts as invalid here.
                    If IsInvalidFolder(Folder) Then
                        MsgBox("This folder cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
                        EnableOkButton = False
                    Else
                        EnableOkButton = True
                    End If
                End If
            End If
        End If

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , m_Section & ".m_pickFoldersDialog_OnSelectFolder")

    End Sub

    ''' <summary>
    ''' Converts twips to pixels at the form's horizontal DPI: pixels = twips * DpiX / 1440, rounded
    ''' by CInt. At 96 DPI, 350 twips gives 350 * 96 / 1440 = 23.33, so 23; at 120 DPI it gives
    ''' 29.17, so 29. On an error the messages are shown and 0 is returned.
    ''' </summary>
    Private Function TwipsToPixelsX(ByVal Twips As Integer) As Integer

        On Error GoTo ErrorHandler

        Dim myGraphics As Graphics 'Type for GDI+ graphics
        Dim myFormWindow As IntPtr 'Handle to own window
        Dim myPixelsPerInchX As Single 'Pixels per inch X
        Dim myPixels As Integer

        myGraphics = Me.CreateGraphics 'Create graphics GDI+ layer
        myPixels = CInt(Twips * myGraphics.DpiX / 1440) ' 1440 twips per inch
        myGraphics.Dispose() 'Dispose Graphics as recommended

        TwipsToPixelsX = myPixels

        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , m_Section & ".TwipsToPixelsX")
        YSUtil_MsgBox("Twips: " & Twips, , m_Section & ".TwipsToPixelsX")
        Exit Function
    End Function

    ''' <summary>
    ''' PrepareFolderlist runs before the event so the handler receives the finished list. The
    ''' geometry is saved next, and hiding the form lets ShowDialog in ShowIt return.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdOK.Click

        m_cancelled = False
        m_keepGoing = False

        PrepareFolderlist()

        RaiseEvent FoldersChosen(m_folderList)

        'Save the screen size and location
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersTop", Me.Top)
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersLeft", Me.Left)
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersHeight", Me.Height)
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersWidth", Me.Width)

        HideIt()

    End Sub

    ''' <summary>
    ''' With m_cancelled set, PrepareFolderlist replaces m_folderList with an empty dictionary, so
    ''' FoldersChosen reports no folders. Unlike OK, Cancel does not save the window geometry.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdCancel.Click

        m_cancelled = True
        m_keepGoing = False

        PrepareFolderlist()

        RaiseEvent FoldersChosen(m_folderList)

        HideIt()

    End Sub

    ''' <summary>
    ''' Clears the check mark on the node and, depth first, on every loaded descendant, placeholder
    ''' children included. A child that was collapsed before its recursion is collapsed again after
    ''' it. Each change raises BeforeCheck and AfterCheck, so the caller must have m_initializing
    ''' set.
    ''' </summary>
    Private Sub UncheckNodeAndChildren(ByVal theNode As System.Windows.Forms.TreeNode)

        On Error GoTo ErrorHandler

        Dim myCount As Integer
        Dim myNode As System.Windows.Forms.TreeNode
        Dim collapseFound As Boolean

        theNode.Checked = False

        WriteToLog("Clearing " & theNode.FullPath, MsgBoxStyle.OkOnly, "UncheckNodeAndChildren")

        For myCount = 0 To theNode.Nodes.Count - 1
            myNode = theNode.Nodes.Item(myCount)
            collapseFound = False
            If Not myNode.IsExpanded Then
                collapseFound = True
            End If
            UncheckNodeAndChildren(myNode)
            If collapseFound Then
                myNode.Collapse()
            End If
            myNode = Nothing
        Next

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , m_Section & ".UncheckNodeAndChildren")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Unchecks every node and empties both lists directly.
    ''' </summary>
    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click

        On Error GoTo ErrorHandler

        Dim myCount As Integer
        Dim myNode As System.Windows.Forms.TreeNode
        Dim collapseFound As Boolean

        ' The lists are emptied directly because AfterCheck is suppressed while unchecking.
        m_initializing = True
        m_folderList = Nothing
        m_folderList = New Dictionary(Of String, CFolder)
        m_subfoldersWantedList = New Dictionary(Of String, CFolder)

        Cursor.Current = Cursors.WaitCursor

        TreeView1.BeginUpdate()

        ' Nodes is 0-based, hence myCount - 1.
        For myCount = 1 To TreeView1.Nodes.Count
            myNode = TreeView1.Nodes(myCount - 1)
            collapseFound = False
            If Not myNode.IsExpanded Then
                ' A collapsed root is expanded in full before unchecking and collapsed again
                ' afterwards. Expanding raises AfterExpand, which m_initializing does not gate, so
                ' every placeholder under that root is loaded from MAPI on the way; hence the wait
                ' cursor.
                myNode.ExpandAll()
                collapseFound = True
            End If
            UncheckNodeAndChildren(myNode)
            If collapseFound Then
                myNode.Collapse()
            End If
            myNode = Nothing
        Next

        TreeView1.EndUpdate()
        Cursor.Current = Cursors.Default

        m_initializing = False
        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , m_Section & ".ClearAll")
        ' The handler still ends the update and restores the cursor and the flag, so an error does
        ' not leave the tree frozen or its events suppressed.
        TreeView1.EndUpdate()
        Cursor.Current = Cursors.Default
        m_initializing = False
        Exit Sub
    End Sub

    ''' <summary>
    ''' Remembers the clicked node as the parent for New Folder.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect

        m_node = Nothing
        m_node = e.Node

    End Sub

    ''' <summary>
    ''' Asks for a name in frmNewOutlookFolder and creates that subfolder under the selected node
    ''' through Redemption. It then adds a matching tree node and selects it. myLineNumber only
    ''' labels the error message.
    ''' </summary>
    Private Sub cmdNewFolder_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNewFolder.Click

        On Error GoTo ErrorHandler

        Dim parentFolder As CFolder
        Dim newFolderEntryId As String
        Dim myOutlookFolder As RDOFolder
        Dim myNewOutlookFolder As RDOFolder
        Dim myNewFolder As frmNewOutlookFolder
        Dim myResult As DialogResult
        Dim newFolderName As String
        Dim newNode As System.Windows.Forms.TreeNode
        Dim folderImage As String
        Dim myLineNumber As Integer = 2

        If m_node Is Nothing Then
            MsgBox(YSUtil_GetHelpForControl(m_langStrings, 228), MsgBoxStyle.OkOnly, YSUtil_GetHelpForControl(m_langStrings, 229))
            Exit Sub
        End If

        ' m_node can also be the last node expanded or the default Inbox, so it counts only while
        ' it is still the selected node.
        If Not m_node.IsSelected Then
            MsgBox(YSUtil_GetHelpForControl(m_langStrings, 230), MsgBoxStyle.OkOnly, YSUtil_GetHelpForControl(m_langStrings, 229))
            Exit Sub
        End If

        ' Expanding first lets AfterExpand replace a placeholder with the real subfolders. Without
        ' it the new node would sit beside the placeholder, the node would no longer have a single
        ' child, and AfterExpand would never load the remaining subfolders.
        m_node.Expand()

        parentFolder = New CFolder
        ' Tree nodes carry the folder entry id in Name and the store id in Tag; every node lookup
        ' in this form relies on that convention.
        parentFolder.Name = m_node.Text
        parentFolder.EntryId = m_node.Name
        parentFolder.StoreId = m_node.Tag

        myLineNumber = 4
        myOutlookFolder = GetRDOFolder(parentFolder.EntryId, parentFolder.StoreId, "")
        If Not myOutlookFolder Is Nothing Then
            myNewFolder = New frmNewOutlookFolder
            ' The type label shown in the new-folder dialog follows the parent's default item
            ' type; an unrecognised type gets the same text as mail folders.
            If myOutlookFolder.DefaultItemType = Redemption.rdoDefaultItemTypes.olAppointmentItem Then
                myNewFolder.FolderTypeName = YSUtil_GetHelpForControl(m_langStrings, 231)
            ElseIf myOutlookFolder.DefaultItemType = Redemption.rdoDefaultItemTypes.olContactItem Then
                myNewFolder.FolderTypeName = YSUtil_GetHelpForControl(m_langStrings, 232)
            ElseIf myOutlookFolder.DefaultItemType = Redemption.rdoDefaultItemTypes.olJournalItem Then
                myNewFolder.FolderTypeName = YSUtil_GetHelpForControl(m_langStrings, 233)
            ElseIf myOutlookFolder.DefaultItemType = Redemption.rdoDefaultItemTypes.olMailItem Then
                myNewFolder.FolderTypeName = YSUtil_GetHelpForControl(m_langStrings, 234)
            ElseIf myOutlookFolder.DefaultItemType = Redemption.rdoDefaultItemTypes.olNoteItem Then
                myNewFolder.FolderTypeName = YSUtil_GetHelpForControl(m_langStrings, 235)
            ElseIf myOutlookFolder.DefaultItemType = Redemption.rdoDefaultItemTypes.olPostItem Then
                myNewFolder.FolderTypeName = YSUtil_GetHelpForControl(m_langStrings, 236)
            ElseIf myOutlookFolder.DefaultItemType = Redemption.rdoDefaultItemTypes.olTaskItem Then
                myNewFolder.FolderTypeName = YSUtil_GetHelpForControl(m_langStrings, 237)
            Else
                myNewFolder.FolderTypeName = YSUtil_GetHelpForControl(m_langStrings, 234)
            End If
            myNewFolder.LangStrings = m_langStrings
            myNewFolder.FolderParentName = myOutlookFolder.Name
            myResult = myNewFolder.ShowDialog()
            If myResult = System.Windows.Forms.DialogResult.OK Then
                newFolderName = myNewFolder.NewOutlookFolderName
                WriteToLog("New Folder Name to add: " & newFolderName, MsgBoxStyle.OkOnly, "NewFolder")
                If newFolderName <> "" Then
                    myLineNumber = 6
                    ' The folder is created in the parent's Folders collection; any failure here
                    ' reaches the handler with breadcrumb 6.
                    myNewOutlookFolder = myOutlookFolder.Folders.Add(newFolderName)

                    newFolderEntryId = myNewOutlookFolder.EntryID

                    myLineNumber = 8
                    folderImage = GetFolderImage(myNewOutlookFolder)
                    ' The node's key is the new entry id and its image is chosen by
                    ' GetFolderImage; the Tag set next holds the store id.
                    newNode = m_node.Nodes.Add(newFolderEntryId, myNewOutlookFolder.Name, folderImage)
                    newNode.Tag = myNewOutlookFolder.StoreID

                    myLineNumber = 10
                    ' Selecting runs BeforeSelect, which validates the folder in single mode, and
                    ' AfterSelect, which makes it m_node.
                    TreeView1.SelectedNode = newNode

                    newNode.EnsureVisible()

                    TreeView1.Focus()
                    TreeView1.Refresh()

                    newNode = Nothing
                    myNewOutlookFolder = Nothing

                    myLineNumber = 12
                    WriteToLog("New folder created", MsgBoxStyle.OkOnly, "NewFolder")
                End If
            End If
        End If

        myOutlookFolder = Nothing
        parentFolder = Nothing

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & myLineNumber & ".  Reason: " & Err.Description, , m_Section & ".NewFolder")

    End Sub

    ''' <summary>
    ''' Prepares the form, builds or reuses the folder tree and shows it modally, or hands over to
    ''' NativePickFolder when that setting is on. Returns True for OK on the tree form or for a
    ''' confirmed native dialog.
    ''' </summary>
    Function ShowIt() As Boolean
        ' If the Email Copilot data file is not found, then an  error will occur and control will be transferred to the Error handler. 

        On Error GoTo ErrorHandler

        Dim folderCount As Integer
        Dim myOutlookFolder As Redemption.RDOFolder
        Dim myNode As System.Windows.Forms.TreeNode
        Dim myCount As Integer
        Dim expanded As Boolean
        Dim myNum As Integer
        Dim myLineNumber As Integer
        Dim folderEntryId As String
        Dim folderStoreId As String
        Dim myRdoFolder As RDOFolder2
        Dim myInitialFolder As RDOFolder2
        Dim rdoStores As RDOStores
        Dim rdoStore As RDOStore
        Dim clearCache As Boolean
        Dim myScreenLine As Integer

        ' myLineNumber is a breadcrumb for the handler message.
        myLineNumber = 2
        ' The event handlers stay quiet until Timer1 ticks after the form appears.
        m_initializing = True
        myNode = Nothing
        m_pickedSelectedFolder = False
        m_cancelled = False
        m_deleted = False
        m_pickedMRU = False
        m_errorOccurred = False
        ' The tree path returns False when the dialog is cancelled or an error ends it. Results
        ' also travel through FoldersChosen.
        ShowIt = True

        myLineNumber = 4
        ' Fills m_langStrings, used for every caption below and passed on to frmNewOutlookFolder.
        YSUtil_LoadLanguageStrings(m_langStrings, m_engineSection)

        myLineNumber = 6
        ' A nonzero setting uses Redemption's dialog. FoldersChosen is raised here because that
        ' path never reaches this form's OK or Cancel handlers.
        myNum = GetSetting(YSUtil_GetAppTitle(), m_engineSection, "UseNativeOutlookPickFolders", 0)
        If myNum Then
            ShowIt = NativePickFolder()
            RaiseEvent FoldersChosen(m_folderList)
            Exit Function
        End If

        myLineNumber = 8

        ' Single mode shows no checkboxes and takes the selected node as the choice, so Clear is
        ' hidden. Multi mode uses checkboxes and starts a fresh Ctrl-check list.
        If m_singleFolderOnly Then
            lblMain.Text = m_mainLabel
            ' 350 twips is about 23 pixels at 96 DPI, as worked in TwipsToPixelsX.
            TreeView1.Indent = TwipsToPixelsX(350)
            TreeView1.CheckBoxes = False
            ' Sorting stays off while nodes are added and is switched on just before the form is
            ' shown.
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
            m_subfoldersWantedList = Nothing
            m_subfoldersWantedList = New Dictionary(Of String, CFolder)
            lblCheckInstructions1.Visible = True
            lblCheckInstructions2.Visible = True
            cmdClear.Visible = True
        End If

        ' Restores the form geometry from the keys shared with the native dialog; a stored 0 means
        ' unset and keeps the designer value.
        myScreenLine = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersTop", 0)
        If myScreenLine <> 0 Then Me.Top = myScreenLine

        myScreenLine = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersLeft", 0)
        If myScreenLine <> 0 Then Me.Left = myScreenLine

        myScreenLine = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersHeight", 0)
        If myScreenLine <> 0 Then Me.Height = myScreenLine

        myScreenLine = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersWidth", 0)
        If myScreenLine <> 0 Then Me.Width = myScreenLine

        myLineNumber = 10
        ' Each call creates a new Redemption session attached to Outlook's MAPI session;
        ' GetRDOFolder and the node handlers all use it.
        m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        m_rdoSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT

        myLineNumber = 12
        ' Images are loaded once per form instance; an image file that cannot be read raises into
        ' this function's handler.
        If Not m_imageListLoaded Then LoadImageList()

        myLineNumber = 14
        ' The localized placeholder text is set before any node is created, because later
        ' comparisons against it must match the text the nodes were given.
        m_expandingSubfoldersText = YSUtil_GetHelpForControl(m_langStrings, 247)
        Me.Text = YSUtil_GetHelpForControl(m_langStrings, 218)
        Me.cmdNewFolder.Text = YSUtil_GetHelpForControl(m_langStrings, 222)
        cmdClear.Text = YSUtil_GetHelpForControl(m_langStrings, 223)
        lblCheckInstructions1.Text = YSUtil_GetHelpForControl(m_langStrings, 225)
        lblCheckInstructions2.Text = YSUtil_GetHelpForControl(m_langStrings, 226)

        'Set up the default stuff for inbox, etc
        myLineNumber = 16
        ' Fetched once per form instance. ShowIt searches for the Inbox path when no folder is
        ' preselected, and GetFolderNames matches the Inbox entry id while loading.
        If m_defaultInboxName = "" Then
            myRdoFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
            m_defaultInboxName = myRdoFolder.Name
            m_defaultInboxFullPath = myRdoFolder.FolderPath
            m_defaultInboxEntryId = myRdoFolder.EntryID
            m_defaultInboxStoreId = myRdoFolder.Store.EntryID
            myRdoFolder = Nothing
        End If
        If m_defaultContactsName = "" Then
            myInitialFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
            m_defaultContactsName = myInitialFolder.Name
            m_defaultContactsEntryId = myInitialFolder.EntryID
            m_defaultContactsStoreId = myInitialFolder.Store.EntryID
            myInitialFolder = Nothing
        End If

        m_ensureVisibleCalled = False

        'If the flag to clear the Outlook folder cache is true, then clear it
        myLineNumber = 18
        ' The flush flag is read and reset at once, so one request clears the tree on the next
        ' ShowIt only. Clearing forces the full reload below and drops the cached Inbox node.
        clearCache = GetSetting(YSUtil_GetAppTitle(), m_engineSection, "FlushOutlookFolderCache", CStr(False))
        SaveSetting(YSUtil_GetAppTitle(), m_engineSection, "FlushOutlookFolderCache", CStr(False)) 'Don't clear it on return here
        If clearCache Then
            TreeView1.Nodes.Clear()
            m_defaultInboxNode = Nothing
        End If

        myLineNumber = 20
        ' The same ImageList1 serves every image key returned by GetContainerFolderImage and
        ' GetFolderImage.
        If TreeView1.ImageList Is Nothing Then TreeView1.ImageList = ImageList1 'Use the same image list for all treeviews

        myLineNumber = 22
        TreeView1.BeginUpdate()
        'Retrieve an array of folders from Email Copilot
        myLineNumber = 24
        ' Built before any node is loaded, so GetFolderNames can pre-check the listed folders as
        ' it adds their nodes.
        CreateFolderListFullPaths()
        ' The tree survives between calls on the hidden form and is loaded only when empty. Stores
        ' is 1-based, and a store that comes back as Nothing is skipped.
        If TreeView1.Nodes.Count = 0 Then
            myLineNumber = 26
            WriteToLog("Loading folder list...", MsgBoxStyle.OkOnly, "ShowIt")
            rdoStores = m_rdoSession.Stores
            folderCount = rdoStores.Count
            For myNum = 1 To folderCount
                myLineNumber = 28
                rdoStore = rdoStores.Item(myNum)
                If rdoStore IsNot Nothing Then
                    myLineNumber = 30
                    ' LoadFolderNames adds one root node per store. Only the default store gets
                    ' its first level of folders now; the other stores get a placeholder that
                    ' loads when expanded.
                    LoadFolderNames(rdoStore)
                End If
                rdoStore = Nothing
            Next
            WriteToLog("...Done loading folder list", MsgBoxStyle.OkOnly, "ShowIt")
            rdoStores = Nothing
        End If

        myLineNumber = 32
        TreeView1.EndUpdate()

        'Set the subfolder to the inbox
        myLineNumber = 34
        ' When loading did not already pre-check and show a node, each listed folder is opened in
        ' the tree. A store root, or a folder with no level below its store, is swapped for the
        ' default Inbox.
        If Not m_ensureVisibleCalled Then
            If m_folderList IsNot Nothing Then
                If m_folderList.Count > 0 Then
                    myLineNumber = 36
                    For Each kvp As KeyValuePair(Of String, CFolder) In m_folderList
                        folderEntryId = kvp.Value.EntryId
                        folderStoreId = kvp.Value.StoreId
                        myOutlookFolder = GetRDOFolder(folderEntryId, folderStoreId, "")
                        If myOutlookFolder IsNot Nothing Then
                            WriteToLog("FolderKind: " & myOutlookFolder.FolderKind.ToString, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.ShowIt")
                            If myOutlookFolder.FolderKind = rdoFolderKind.fkRoot Then
                                'Replace root folder with the Inbox
                                myInitialFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                            Else
                                myInitialFolder = myOutlookFolder
                                Dim myPath As String = myInitialFolder.FolderPath
                                WriteToLog("FolderPath: " & myPath, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.ShowIt")
                                'Avoid possible root folder
                                myPath = myPath.Replace("\\", "")
                                ' Same test as in OnSelectFolder: "\\Mailbox" loses its "\\" and
                                ' has no "\" left, so it is treated as a store-level path.
                                If Not myPath.Contains("\") Then
                                    myInitialFolder = Nothing
                                    myInitialFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                                End If
                            End If
                            If myInitialFolder IsNot Nothing Then
                                myLineNumber = 38
                                ' ExpandToFolder walks the path one level at a time, loading and
                                ' expanding nodes on the way.
                                ExpandToFolder(myInitialFolder.FolderPath)
                                WriteToLog("Expanding to node at " & myInitialFolder.FolderPath, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.ShowIt")
                            End If
                            myInitialFolder = Nothing
                        End If
                        myOutlookFolder = Nothing
                    Next
                End If
            End If
        End If

        'see if last chosen folder has been set; if so, set it to selected
        myLineNumber = 40
        ' The last single-folder choice is scrolled into view; while searching, FindNodeAtPath
        ' expands unloaded nodes that lie on its path.
        If m_lastFolderChosen <> "" Then
            WriteToLog("Last folder chosen: " & m_lastFolderChosen, MsgBoxStyle.OkCancel, "ShowIt")
            myNode = FindNodeAtPath(m_lastFolderChosen)
            If myNode IsNot Nothing Then
                myNode.EnsureVisible()
            Else
                WriteToLog("Warning: node not found", MsgBoxStyle.OkOnly, "ShowIt")
            End If
            myNode = Nothing
        End If

        'if no subfolders already chosen, default to Inbox
        myLineNumber = 42
        ' With nothing preselected the Inbox becomes the default, when its node is found. It is
        ' bolded, queued as the node Timer1 selects, and made m_node so New Folder has a parent.
        ' The bold font stays on the cached node for later calls.
        If m_folderList Is Nothing OrElse m_folderList.Count = 0 Then
            If m_defaultInboxNode Is Nothing Then
                myLineNumber = 44
                m_defaultInboxNode = FindNodeAtPath(m_defaultInboxFullPath)
            End If
            WriteToLog("Inbox full path: " & m_defaultInboxFullPath, MsgBoxStyle.OkOnly, "ShowIt")
            If m_defaultInboxNode IsNot Nothing Then
                myLineNumber = 46
                m_defaultInboxNode.EnsureVisible()
                myLineNumber = 48
                m_defaultInboxNode.NodeFont = New System.Drawing.Font(TreeView1.Font, FontStyle.Bold)
                m_SelectedNode = m_defaultInboxNode
                WriteToLog("Ensuring Inbox Visible", MsgBoxStyle.OkOnly, "ShowIt")
            End If
            m_node = m_defaultInboxNode
        Else
            WriteToLog("m_folderList IsNot Nothing: Count=" & CStr(m_folderList.Count), MsgBoxStyle.OkOnly, "ShowIt")
        End If

        myLineNumber = 50
        m_folderIndex = 0
        ' Turning sorting on re-sorts the loaded nodes by text before the form appears.
        TreeView1.Sorted = True

        m_keepGoing = True
        ' Timer1 ticks once after 100 ms, inside ShowDialog's message loop. It clears
        ' m_initializing and only then selects m_SelectedNode, so in single mode BeforeSelect
        ' validates that selection.
        Timer1.Interval = 100
        Timer1.Start()

        ' Returns when OK or Cancel hides the form; only OK counts as a choice.
        ShowIt = (ShowDialog() = System.Windows.Forms.DialogResult.OK)

        Exit Function
' Any error here saves UseNativeOutlookPickFolders as 1, so later calls use the native picker.
' This call returns False and raises no FoldersChosen.
ErrorHandler:
        ' m_initializing is cleared here because Timer1 may not have started to do it; the cursor
        ' is reset in case a load left the wait cursor showing.
        ShowIt = False
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        YSUtil_MsgBox("Error occurred at line " & myLineNumber & ".  Reason: " & Err.Description, , "frmChooseOutlookFolders.ChooseOutlookFolders")
        YSUtil_MsgBox("More Information => Switching to using native Outlook folders", , "frmChooseOutlookFolders.ChooseOutlookFolders")
        SaveSetting(YSUtil_GetAppTitle(), m_engineSection, "UseNativeOutlookPickFolders", CStr(1))
        m_initializing = False
        Exit Function
    End Function

    ''' <summary>
    ''' Adds the store's node through GetFolderNames, rooted at its IPM root folder. The store's
    ''' Default flag becomes expandIt, so the default store loads its first folder level at once.
    ''' Returns False only when an error reaches the handler.
    ''' </summary>
    Private Function LoadFolderNames(ByVal myRDOStore As RDOStore) As Boolean

        On Error GoTo ErrorHandler

        Dim myDefaultFolder As Boolean
        Dim myRDOFolder As RDOFolder
        Dim myLineNumber As Integer

        myLineNumber = 2
        LoadFolderNames = False

        LoadFolderNames = True
        myLineNumber = 4
        ' A store without an IPM root folder adds no node.
        myRDOFolder = myRDOStore.IPMRootFolder
        If myRDOFolder IsNot Nothing Then
            myLineNumber = 6
            myDefaultFolder = myRDOStore.Default
            myLineNumber = 8
            GetFolderNames(myRDOFolder, myRDOStore.Name, Nothing, myDefaultFolder)
            myLineNumber = 10
            myRDOFolder = Nothing
        End If

        myRDOStore = Nothing

        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & myLineNumber & ".  Reason: " & Err.Description, , _
                      "frmChooseOutlookFolders.LoadFolderNames")
        LoadFolderNames = False
    End Function

    ''' <summary>
    ''' Finishes m_folderList for FoldersChosen. The deleted flag replaces it with the Deleted Items
    ''' folder, the cancelled flag with an empty list, and the MRU and selected-folder flags leave
    ''' it unchanged. Single mode rebuilds it from the selected node and updates the MRU list. Multi
    ''' mode refreshes the entry ids and adds the subtrees of the Ctrl-checked folders. Returns True
    ''' unless an error reaches the handler.
    ''' </summary>
    Private Function PrepareFolderlist() As Boolean

        Dim myRDOFolder As Redemption.RDOFolder
        Dim myRDOFolder2 As Redemption.RDOFolder2
        Dim myFolder As CFolder
        Dim myNode As System.Windows.Forms.TreeNode
        Dim myLineNumber As Integer
        Dim chosenFolderPath As String = ""

        On Error GoTo ErrorHandler

        Dim mruCount As Integer
        Dim mruFolderName As String
        Dim mruFolderPath As String
        Dim mruFolderEntryId As String
        Dim mruFolderStoreId As String
        Dim retValue As Integer
        Dim myAppName As String
        Dim c As Integer 'counter

        myNode = Nothing
        myLineNumber = 30

        'Deleted Items folder
        If m_deleted Then
            myLineNumber = 32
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
            myLineNumber = 34
        ElseIf m_pickedSelectedFolder Then
            myLineNumber = 35
        ElseIf m_cancelled Then
            myLineNumber = 36
            m_folderList = Nothing
            m_folderList = New Dictionary(Of String, CFolder)
        Else
            myLineNumber = 38
            If m_singleFolderOnly Then
                'Set the return argument
                m_folderList = Nothing
                m_folderList = New Dictionary(Of String, CFolder)
                myLineNumber = 380
                ' With no node selected the next line raises, so control goes to the handler,
                ' which returns False with m_folderList left empty.
                myNode = TreeView1.SelectedNode
                myFolder = New CFolder
                myFolder.Name = myNode.Text
                ' TreeView FullPath joins node texts with "\" and has no leading "\\". Adding the
                ' prefix gives Outlook's FolderPath form, e.g. "Mailbox\Inbox" becomes
                ' "\\Mailbox\Inbox", the form kept in the MRU list and in m_lastFolderChosen.
                chosenFolderPath = myNode.FullPath
                If Strings.Left(chosenFolderPath, 2) <> "\\" Then
                    chosenFolderPath = "\\" & chosenFolderPath
                End If
                myFolder.EntryId = myNode.Name
                myFolder.StoreId = myNode.Tag
                myLineNumber = 382
                ' The ids are re-read from Redemption, so the folder's EntryID and its store's own
                ' EntryID are stored and keyed, not the strings kept on the node.
                myRDOFolder = GetRDOFolder(myFolder.EntryId, myFolder.StoreId, "")
                myFolder.EntryId = myRDOFolder.EntryID
                myLineNumber = 384
                myFolder.StoreId = myRDOFolder.Store.EntryID
                myLineNumber = 386
                m_folderList.Add(myFolder.EntryId & ":" & myFolder.StoreId, myFolder)

                'Update the MRU list
                myLineNumber = 388
                retValue = 0
                myAppName = YSUtil_GetAppTitle()
                ' The MRU slots MRUFolder1 to MRUFolder15 live under m_Section. The scan stops at
                ' the first empty slot or at the first path YSUtil_Compare matches, a nonzero
                ' result counting as a match. retValue is left 0 when the path is new.
                For mruCount = 1 To 15
                    mruFolderName = GetSetting(myAppName, m_Section, "MRUFolder" & CStr(mruCount), "")

                    'No more MRU items...get out
                    If mruFolderName = "" Then Exit For

                    'Loop until MRU list is empty or a match occurs
                    WriteToLog("Comparing " & chosenFolderPath & " and " & mruFolderName, MsgBoxStyle.OkOnly, "ChooseOutlookFolder")
                    retValue = YSUtil_Compare(chosenFolderPath, mruFolderName)
                    If retValue Then
                        WriteToLog("Found it in the list", MsgBoxStyle.OkOnly, "ChooseOutlookFolder")
                        Exit For
                    End If
                Next

                'The selected folder is not in the MRU list...need to shift it down and
                'put the new one in the top spot
                myLineNumber = 390
                If retValue = 0 Then
                    WriteToLog("Did not find it in the list...adding it", MsgBoxStyle.OkOnly, "ChooseOutlookFolder")
                    ' Shifts slots 14..1 to 15..2, walking downward so each slot is copied before
                    ' it is overwritten; slot 15's old entry is lost. With A, B, C in slots 1-3,
                    ' after the shift slots 2-4 hold A, B, C and slot 1 receives the new folder.
                    ' Empty slots are copied as empty.
                    For mruCount = 14 To 1 Step -1
                        mruFolderPath = GetSetting(myAppName, m_Section, "MRUFolder" & CStr(mruCount), "")
                        mruFolderEntryId = GetSetting(myAppName, m_Section, "MRUEntryId" & CStr(mruCount), "")
                        mruFolderStoreId = GetSetting(myAppName, m_Section, "MRUStoreId" & CStr(mruCount), "")

                        SaveSetting(myAppName, m_Section, "MRUFolder" & CStr(mruCount + 1), mruFolderPath)
                        SaveSetting(myAppName, m_Section, "MRUEntryId" & CStr(mruCount + 1), mruFolderEntryId)
                        SaveSetting(myAppName, m_Section, "MRUStoreId" & CStr(mruCount + 1), mruFolderStoreId)
                    Next

                    'Save the first folder chosen
                    For Each kvp As KeyValuePair(Of String, CFolder) In m_folderList
                        ' m_folderList holds just the new folder here, so its first entry supplies
                        ' the ids for slot 1.
                        myFolder = kvp.Value
                        Exit For
                    Next
                    SaveSetting(myAppName, m_Section, "MRUFolder1", chosenFolderPath)
                    SaveSetting(myAppName, m_Section, "MRUEntryId1", myFolder.EntryId)
                    SaveSetting(myAppName, m_Section, "MRUStoreId1", myFolder.StoreId)
                    myFolder = Nothing
                End If

                myLineNumber = 392
                ' The next ShowIt scrolls this path into view.
                m_lastFolderChosen = chosenFolderPath
            Else
                myLineNumber = 40
                ' Only each CFolder's EntryId is rewritten to the id Redemption reports, so
                ' iterating the dictionary is unaffected and the keys keep their old form. Folders
                ' that no longer resolve keep their stored id.
                For Each kvp As KeyValuePair(Of String, CFolder) In m_folderList
                    myRDOFolder = GetRDOFolder(kvp.Value.EntryId, kvp.Value.StoreId, "")
                    If Not myRDOFolder Is Nothing Then
                        kvp.Value.EntryId = myRDOFolder.EntryID
                    End If
                    myRDOFolder = Nothing
                Next
                myLineNumber = 42
                ' Each Ctrl-checked folder adds itself and all its descendants to m_folderList.
                ' Keys already present are skipped, so overlapping subtrees add each folder once.
                For Each kvp As KeyValuePair(Of String, CFolder) In m_subfoldersWantedList
                    myRDOFolder = GetRDOFolder(kvp.Value.EntryId, kvp.Value.StoreId, "")
                    If Not myRDOFolder Is Nothing Then
                        EnumerateAllChildrenIntoList(myRDOFolder)
                    End If
                    myRDOFolder = Nothing
                Next
            End If
        End If

        PrepareFolderlist = True
        Exit Function
' OK and Cancel ignore the False result and still raise FoldersChosen with m_folderList as it
' stands.
ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & myLineNumber & ".  Reason: " & Err.Description, , _
                      m_Section & ".PrepareFolderList")
    End Function

    ''' <summary>
    ''' Loads folder nodes. With no parent it adds a root node for the folder, named after the store
    ''' when a name is given, and, unless expandIt, just a placeholder child. Otherwise, and for an
    ''' expanded root, it reads the children in one MAPI table query sorted by FullName and adds one
    ''' node per child under the root or the parent. Each child gets a placeholder when it has
    ''' subfolders. Listed folders are pre-checked and the default Inbox node is noted.
    ''' </summary>
    Private Sub GetFolderNames(ByRef myBaseRDOParentFolder As Redemption.RDOFolder, _
                               Optional ByRef storeName As String = "", Optional ByRef parent_Renamed As System.Windows.Forms.TreeNode = Nothing, Optional ByVal expandIt As Boolean = False)

        On Error GoTo ErrorHandler

        Dim j As Integer
        Dim myNode As System.Windows.Forms.TreeNode = Nothing
        Dim myChildNode As System.Windows.Forms.TreeNode
        Dim myFolder As Redemption.RDOFolder
        Dim hasSubfolders As Boolean
        Dim hasSubfoldersValue As String
        Dim folderName As String
        Dim folderEntryId As String
        Dim folderStoreId As String
        Dim folderDefaultItemType As String
        Dim folderImage As String
        Dim previousName As String
        Dim parentEntryId As String = ""

        Dim folderNode As System.Windows.Forms.TreeNode = Nothing
        Dim expandingNode As System.Windows.Forms.TreeNode = Nothing
        Dim myNextNode As System.Windows.Forms.TreeNode
        Dim myLineNumber As Integer = 2
        Dim myRdoFolder2 As RDOFolder2 = myBaseRDOParentFolder
        Dim myRdoFolders As Redemption.RDOFolders
        Dim myMapiTable As Redemption.MAPITable
        Dim myRecords As Object
        Dim myLogMessage As String

        If parent_Renamed Is Nothing Then
            myLineNumber = 4

            'Set the PST store as a parent node in the "expand till you find it" case, if it is provided
            On Error Resume Next
            ' If reading EntryID raises, the error is resumed past and the id stays empty, so the
            ' store is logged and skipped instead of failing the whole load.
            parentEntryId = myRdoFolder2.EntryID
            If parentEntryId = "" Then
                WriteToLog("Warning: Couldn't get the folder", MsgBoxStyle.OkOnly, "GetFolderNames(RDO)")
                Exit Sub
            End If
            On Error GoTo ErrorHandler

            myLineNumber = 5

            If storeName <> "" Then
                folderName = storeName
            Else
                folderName = myRdoFolder2.Name
            End If
            folderImage = "PersonalFolders"
            myNode = TreeView1.Nodes.Add(parentEntryId, folderName, folderImage)
            myNode.Tag = myRdoFolder2.StoreID

            ' An unexpanded root gets the placeholder, so its expand arrow shows and AfterExpand
            ' loads it on demand.
            If Not expandIt Then
                myChildNode = myNode.Nodes.Add("", m_expandingSubfoldersText, "TopLevelFolders")
                Exit Sub
            End If
        Else
            myNextNode = parent_Renamed.FirstNode
            myNextNode = Nothing
        End If

        myLineNumber = 10
        ' Reading through the MAPITable fetches every child in one query instead of opening each
        ' RDOFolder.
        myRdoFolders = myRdoFolder2.Folders
        myMapiTable = myRdoFolders.MAPITable

        myLineNumber = 12
        myLogMessage = "Fetching folders from MAPI"
        WriteToLog(myLogMessage, MsgBoxStyle.OkOnly, "GetFolderNames")

        myRecords = Nothing

        On Error Resume Next

        ' Asks for each child's name and entry id plus three MAPI properties read by tag and
        ' aliased StoreId, HasSubfolders and DefaultItemType. Sorting by FullName puts same-named
        ' rows next to each other for the duplicate test below.
        myRecords = myMapiTable.ExecSQL("SELECT FullName, EntryID, ""http://schemas.microsoft.com/mapi/proptag/0x0FFB0102"" As StoreId, " & _
                                        """http://schemas.microsoft.com/mapi/proptag/0x360A000B"" As HasSubfolders, " & _
                                        """http://schemas.microsoft.com/mapi/proptag/0x3613001E"" As DefaultItemType FROM Folders ORDER BY FullName")

        ' A failed query leaves myRecords Nothing and adds no children; the error itself is
        ' cleared.
        Err.Clear()

        On Error GoTo ErrorHandler
        If Not myRecords Is Nothing Then
            myLineNumber = 14
            WriteToLog("Adding " & myRecords.RecordCount & " folders to the treeview", MsgBoxStyle.OkOnly, "GetFolderNames")
            previousName = ""
            ' Rows are read from 1 to RecordCount, and MoveNext advances the cursor at the end of
            ' each pass.
            For j = 1 To myRecords.RecordCount
                myLineNumber = 16
                ' Appending "" turns a missing or null field value into an empty string.
                folderName = myRecords.Fields("FullName").Value & ""
                folderEntryId = myRecords.Fields("EntryID").Value & ""
                folderStoreId = myRecords.Fields("StoreId").Value & ""
                folderDefaultItemType = myRecords.Fields("DefaultItemType").Value & ""
                folderImage = GetContainerFolderImage(folderName, folderDefaultItemType)
                hasSubfoldersValue = myRecords.Fields("HasSubfolders").Value & ""
                hasSubfolders = False
                ' The property is compared through its string form, so only a value that renders
                ' as "True" marks a folder as having subfolders.
                If hasSubfoldersValue = "True" Then
                    hasSubfolders = True
                End If
                myLineNumber = 18
                ' A row with the same name as the previous row gets no node, so of several sibling
                ' folders sharing a name only the first is shown.
                If folderName = previousName Then
                    previousName = folderName
                Else
                    folderNode = Nothing
                    If (Not myNode Is Nothing) Then
                        If folderEntryId = parentEntryId Then
                            myLogMessage = "ENTRYIds ARE NOT UNIQUE"
                            WriteToLog(myLogMessage, MsgBoxStyle.OkOnly, "GetFolderNames")
                        End If
                        ' parentEntryId now holds the previous row's id; it is used only to log
                        ' consecutive duplicate ids.
                        parentEntryId = folderEntryId
                        folderNode = myNode.Nodes.Add(folderEntryId, folderName, folderImage)
                        myLineNumber = 22
                        folderNode.Tag = folderStoreId
                    Else
                        myLineNumber = 24
                        If folderEntryId = parentEntryId Then
                            myLogMessage = "ENTRYIDS ARE NOT UNIQUE"
                            WriteToLog(myLogMessage, MsgBoxStyle.OkOnly, "GetFolderNames")
                        End If
                        parentEntryId = folderEntryId
                        folderNode = parent_Renamed.Nodes.Add(folderEntryId, folderName, folderImage)
                        folderNode.Tag = folderStoreId
                    End If
                    ' A listed folder is checked, scrolled into view and queued for selection.
                    ' m_ensureVisibleCalled tells ShowIt that the tree already shows a choice.
                    If IsNodeInFolderList(folderNode.FullPath) Then
                        folderNode.Checked = True
                    End If
                    If folderNode.Checked Then
                        m_ensureVisibleCalled = True
                        folderNode.EnsureVisible()
                        m_SelectedNode = folderNode
                    End If

                    myLineNumber = 18
                    ' The placeholder child makes the node expandable; AfterExpand later replaces
                    ' it with the real subfolders.
                    If hasSubfolders Then
                        myChildNode = folderNode.Nodes.Add("", m_expandingSubfoldersText, "TopLevelFolders")
                    End If

                    'Check for default folders
                    If m_defaultInboxNode Is Nothing Then
                        ' CompareEntryIDs lets two different id strings for the same folder match,
                        ' while the store id must match as text. Only the first match is kept.
                        If m_rdoSession.CompareEntryIDs(folderEntryId, m_defaultInboxEntryId) And folderStoreId = m_defaultInboxStoreId Then
                            m_defaultInboxNode = folderNode
                        End If
                    End If
                End If
                previousName = folderName
                myLineNumber = 20
                myRecords.MoveNext()
                folderNode = Nothing
                myChildNode = Nothing
            Next

            WriteToLog("Finished adding " & myRecords.RecordCount & " folders to the treeview", MsgBoxStyle.OkOnly, "GetFolderNames")
            If Not expandingNode Is Nothing Then TreeView1.Nodes.RemoveAt(expandingNode.Index)
        End If
        expandingNode = Nothing
        myRdoFolder2 = Nothing
        myRecords = Nothing
        myNode = Nothing
        myMapiTable = Nothing
        myRdoFolders = Nothing

        Exit Sub
' Nodes added before the error stay in the tree.
ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & myLineNumber & ".  Reason: " & Err.Description, , _
                      "ChooseOutlookFolders.GetFolderNames(RDO)")
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Looks a node up among the listed folders' full paths. A node FullPath "Mailbox\Inbox"
    ''' becomes "\\Mailbox\Inbox" and matches a stored FolderPath of exactly that text. The
    ''' comparison is case-sensitive and linear.
    ''' </summary>
    Private Function IsNodeInFolderList(ByVal nodeFullPath As String) As Boolean
        On Error GoTo ErrorHandler

        Dim fullPath As String

        IsNodeInFolderList = False
        fullPath = "\\" & nodeFullPath
        For Each kvp As KeyValuePair(Of String, String) In m_folderListFullPaths
            If kvp.Value = fullPath Then
                IsNodeInFolderList = True
                Exit For
            End If
        Next

        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , m_Section & ".IsNodeInList")
        Exit Function
    End Function

    ''' <summary>
    ''' Resolves every entry of m_folderList to an Outlook folder and stores its FolderPath under
    ''' "EntryID:StoreID" in a new m_folderListFullPaths. "Uninitialized" entries are resolved by
    ''' name to the default Inbox or Contacts. A folder that cannot be found shows diagnostic
    ''' messages, with the default Inbox's ids for comparison, and is left out. A duplicate key or a
    ''' missing m_folderList ends the loop in the handler with False.
    ''' </summary>
    Private Function CreateFolderListFullPaths() As Boolean
        Dim myOutlookFolder As Redemption.RDOFolder = Nothing
        Dim myRdoFolder2 As Redemption.RDOFolder2
        Dim myFolder As CFolder

        On Error GoTo ErrorHandler

        CreateFolderListFullPaths = False
        m_folderListFullPaths = New Dictionary(Of String, String)
        For Each kvp As KeyValuePair(Of String, CFolder) In m_folderList
            myFolder = kvp.Value
            If myFolder.EntryId = "Uninitialized" Then
                If myFolder.Name = "Inbox" Then
                    myOutlookFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                Else
                    If myFolder.Name = "Contacts" Then
                        myOutlookFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
                    Else
                        YSUtil_MsgBox("Error occurred trying to fetch IDs of folder '" & myFolder.Name & "'.  Reason: " _
                                      & Err.Description, , m_Section & ".CreateFolderListFullPaths")
                    End If
                End If
            Else
                myOutlookFolder = GetRDOFolder(myFolder.EntryId, myFolder.StoreId, "")
            End If
            ' The RDOFolder2 view gives access to FolderPath. After a failed lookup both variables
            ' stay Nothing; they are reset at the end of each pass.
            myRdoFolder2 = myOutlookFolder
            If myRdoFolder2 Is Nothing Then
                YSUtil_MsgBox("Error occurred: myRDOFolder2 is Nothing for folder '" & myFolder.Name & "'")
                YSUtil_MsgBox("More Information: myFolder.EntryId='" & myFolder.EntryId & "'")
                YSUtil_MsgBox("More Information: myFolder.StoreId='" & myFolder.StoreId & "'")
                If m_rdoSession Is Nothing Then
                    YSUtil_MsgBox("Error occurred: m_RDOSession is Nothing!")
                Else
                    myOutlookFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                    YSUtil_MsgBox("Error occurred: Details for folder '" & myOutlookFolder.Name & "'")
                    YSUtil_MsgBox("More Information: myFolder.EntryId='" & myOutlookFolder.EntryID & "'")
                    YSUtil_MsgBox("More Information: myFolder.StoreId='" & myOutlookFolder.StoreID & "'")
                End If
            Else
                ' Only the path values are read later, by IsNodeInFolderList, so it does not
                ' matter that these keys use Redemption's ids.
                m_folderListFullPaths.Add(myRdoFolder2.EntryID & ":" & myRdoFolder2.StoreID, myRdoFolder2.FolderPath)
            End If
            myRdoFolder2 = Nothing
            myOutlookFolder = Nothing
        Next

        CreateFolderListFullPaths = True
        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , m_Section & ".CreateFolderListFullPaths")
        Exit Function
    End Function

    ''' <summary>
    ''' Loads a node's subfolders the first time it is expanded. A node counts as unloaded when its
    ''' only child is the placeholder; that child is removed and GetFolderNames adds the real
    ''' folders. Holding Ctrl expands the whole subtree, each level loading through this same
    ''' handler.
    ''' </summary>
    Private Sub TreeView1_AfterExpand(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterExpand

        Dim myRDOFolder As Redemption.RDOFolder
        Dim myNode As System.Windows.Forms.TreeNode
        Dim expandWanted As Boolean
        Dim myLineNumber As Integer

        myNode = eventArgs.Node

        On Error GoTo ErrorHandler

        myLineNumber = 2
        expandWanted = False
        If myNode.GetNodeCount(False) = 1 Then
            If myNode.FirstNode.Text = m_expandingSubfoldersText Then
                expandWanted = True
            End If
        End If

        WriteToLog("Inspecting " & myNode.FullPath & " with " & CStr(myNode.GetNodeCount(False)) & _
               " child subfolder(s); ExpandWanted: " & expandWanted, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.Expand")

        If expandWanted Then
            myLineNumber = 4
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            TreeView1.BeginUpdate()

            myNode.FirstNode.Remove()

            '       DF#24213 - a recursive search for a netwrok PST node wasn't working properly,
            '       which prevented the search for the selected folder from working properly.
            '       This line is for debug purposes only and can be removed or commented out if desired.
            WriteToLog("Full folder text: \\" & myNode.FullPath, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.Expand")
            myLineNumber = 6
            ' GetRDOFolder tries the node's path first, adding "\\" in front of FullPath, then the
            ' entry id, then the entry id with the store id.
            myRDOFolder = GetRDOFolder(myNode.Name, CStr(myNode.Tag), myNode.FullPath)
            If myRDOFolder Is Nothing Then
                WriteToLog("Error occurred: Could not find folder", MsgBoxStyle.OkOnly, "ChooseOutlookFolders.Expand")
            Else
                WriteToLog("Expanding " & myRDOFolder.Name, MsgBoxStyle.OkOnly, "ChooseOutlookFolders.Expand")
            End If

            ' If no folder was found, GetFolderNames reports an error and adds nothing, leaving
            ' the node with no children since its placeholder is already gone.
            GetFolderNames(myRDOFolder, "", myNode, False)
            myRDOFolder = Nothing

            WriteToLog("Modifiers: " & Control.ModifierKeys.ToString() & "; (Control = " & CStr(Keys.Control) & ")", MsgBoxStyle.OkOnly, "ChooseOutlookFolders.Expand")

            If Control.ModifierKeys = Keys.Control Then
                myNode.ExpandAll()
            End If

            ' The expanded node becomes m_node, which is why New Folder also checks IsSelected.
            m_node = Nothing
            m_node = myNode

            TreeView1.EndUpdate()
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End If

        Exit Sub
ErrorHandler:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        YSUtil_MsgBox("Error occurred at line " & myLineNumber & ".  Reason: " & Err.Description, , _
                      "ChooseOutlookFolders.Expand")
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Vetoes checking a folder that IsInvalidFolder rejects. Unchecking is never blocked, and a
    ''' node whose folder cannot be resolved can be checked freely.
    ''' </summary>
    Private Sub TreeView1_BeforeCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeCheck

        Dim myNode As System.Windows.Forms.TreeNode
        Dim myBaseRDOFolder As RDOFolder

        myNode = e.Node

        If m_initializing Then Exit Sub

        If myNode.Checked Then
            Exit Sub
        Else
            myBaseRDOFolder = GetRDOFolder(myNode.Name, CStr(myNode.Tag), myNode.FullPath)
            If Not myBaseRDOFolder Is Nothing Then
                e.Cancel = IsInvalidFolder(myBaseRDOFolder)
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' In single-folder mode, cancels the selection of a folder that IsInvalidFolder rejects, so
    ''' the previous selection stays; multi mode validates in BeforeCheck instead.
    ''' </summary>
    Private Sub TreeView1_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeSelect

        Dim myNode As System.Windows.Forms.TreeNode
        Dim myBaseRDOFolder As RDOFolder
        Dim myRdoFolder2 As RDOFolder2

        myNode = e.Node

        If m_initializing Then Exit Sub

        If Not m_singleFolderOnly Then Exit Sub

        If myNode Is Nothing Then Exit Sub

        myBaseRDOFolder = GetRDOFolder(myNode.Name, CStr(myNode.Tag), myNode.FullPath)
        If Not myBaseRDOFolder Is Nothing Then
            myRdoFolder2 = myBaseRDOFolder
            e.Cancel = IsInvalidFolder(myBaseRDOFolder)
        End If
    End Sub

    ''' <summary>
    ''' Decides whether a folder may be chosen. Store roots, search folders, store-level folders and
    ''' the default Outbox are refused with a message. The default Drafts, Journal, Conflicts and
    ''' Sync Issues folders are allowed only after a Yes. These defaults come from the session's
    ''' default store and are looked up once. An error is shown and leaves the result as set so far.
    ''' </summary>
    Private Function IsInvalidFolder(ByVal myRDOFolder As RDOFolder) As Boolean

        On Error GoTo ErrorHandler

        Dim myRdoFolder2 As RDOFolder2
        Dim myDefaultFolder As RDOFolder2
        Dim myFolderPath As String
        Dim answer As MsgBoxResult

        IsInvalidFolder = False
        If myRDOFolder.FolderKind = rdoFolderKind.fkRoot Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
            IsInvalidFolder = True
            Exit Function
        End If
        If myRDOFolder.FolderKind = rdoFolderKind.fkSearch Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
            IsInvalidFolder = True
            Exit Function
        End If

        myRdoFolder2 = myRDOFolder
        myFolderPath = myRdoFolder2.FolderPath
        ' Same store-level test as in OnSelectFolder: "\\Mailbox" becomes "Mailbox", with no "\"
        ' left.
        myFolderPath = myFolderPath.Replace("\\", "")
        WriteToLog("Checking folder validity for " & myFolderPath, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders.OnSelectFolder")

        If Not myFolderPath.Contains("\") Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
            IsInvalidFolder = True
            Exit Function
        End If

        'Can't pick the Outbox
        If m_defaultOutboxFolderName = "" Then
            myDefaultFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderOutbox)
            m_defaultOutboxFolderName = myDefaultFolder.Name
            m_defaultOutboxEntryId = myDefaultFolder.EntryID
            m_defaultOutboxStoreId = myDefaultFolder.EntryID
        End If
        ' Only EntryIDs are compared, through CompareEntryIDs, so different id strings for the
        ' same folder still match.
        If m_rdoSession.CompareEntryIDs(myRdoFolder2.EntryID, m_defaultOutboxEntryId) Then
            MsgBox("This folder cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
            IsInvalidFolder = True
        End If

        'Warn if Drafts folder chosen
        If Not IsInvalidFolder Then
            If m_defaultDraftsFolderName = "" Then
                myDefaultFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts)
                m_defaultDraftsFolderName = myDefaultFolder.Name
                m_defaultDraftsEntryId = myDefaultFolder.EntryID
                m_defaultDraftsStoreId = myDefaultFolder.EntryID
            End If
            ' Each warning runs only while the folder is still valid, so the user is asked at most
            ' one question.
            If m_rdoSession.CompareEntryIDs(myRdoFolder2.EntryID, m_defaultDraftsEntryId) Then
                answer = MsgBox("Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?", MsgBoxStyle.YesNo, "Non Standard Folders")
                If answer = MsgBoxResult.No Then
                    IsInvalidFolder = True
                End If
            End If
        End If

        'Warn if Journal folder chosen
        If Not IsInvalidFolder Then
            If m_defaultJournalFolderName = "" Then
                myDefaultFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderJournal)
                m_defaultJournalFolderName = myDefaultFolder.Name
                m_defaultJournalEntryId = myDefaultFolder.EntryID
                m_defaultJournalStoreId = myDefaultFolder.EntryID
            End If
            If m_rdoSession.CompareEntryIDs(myRdoFolder2.EntryID, m_defaultJournalEntryId) Then
                answer = MsgBox("Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?", MsgBoxStyle.YesNo, "Non Standard Folders")
                If answer = MsgBoxResult.No Then
                    IsInvalidFolder = True
                End If
            End If
        End If

        'Warn if Conflicts folder chosen
        If Not IsInvalidFolder Then
            If m_defaultConflictsFolderName = "" Then
                myDefaultFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderConflicts)
                m_defaultConflictsFolderName = myDefaultFolder.Name
                m_defaultConflictsEntryId = myDefaultFolder.EntryID
                m_defaultConflictsStoreId = myDefaultFolder.EntryID
            End If
            If m_rdoSession.CompareEntryIDs(myRdoFolder2.EntryID, m_defaultConflictsEntryId) Then
                answer = MsgBox("Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?", MsgBoxStyle.YesNo, "Non Standard Folders")
                If answer = MsgBoxResult.No Then
                    IsInvalidFolder = True
                End If
            End If
        End If

        'Warn if SyncIssues folder chosen
        If Not IsInvalidFolder Then
            If m_defaultSyncIssuesFolderName = "" Then
                myDefaultFolder = m_rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderSyncIssues)
                m_defaultSyncIssuesFolderName = myDefaultFolder.Name
                m_defaultSyncIssuesEntryId = myDefaultFolder.EntryID
                m_defaultSyncIssuesStoreId = myDefaultFolder.EntryID
            End If
            If m_rdoSession.CompareEntryIDs(myRdoFolder2.EntryID, m_defaultSyncIssuesEntryId) Then
                answer = MsgBox("Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?", MsgBoxStyle.YesNo, "Non Standard Folders")
                If answer = MsgBoxResult.No Then
                    Return True
                End If
            End If
        End If

        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ChooseOutlookFolders.IsInvalidFolder")
        Err.Clear()
    End Function

    ''' <summary>
    ''' Keeps the lists in step with check marks. Only the node the user clicked, at nesting depth
    ''' 1, goes into a list: the wanted list when Ctrl is held, otherwise m_folderList. With Ctrl,
    ''' the change also cascades to loaded children, whose own AfterCheck calls run deeper and only
    ''' cascade further. Ctrl-checking Projects with children A and B lists Projects alone and
    ''' checks A and B; on OK, Projects, A, B and all deeper folders are added.
    ''' </summary>
    Private Sub TreeView1_AfterCheck(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterCheck

        Dim myNode As System.Windows.Forms.TreeNode
        Dim myCount As Integer
        Dim childNode As System.Windows.Forms.TreeNode
        ' Counts the nested AfterCheck calls raised by the cascade below; every exit path
        ' decrements it, the handler included.
        Static nestingDepth As Integer

        myNode = eventArgs.Node

        On Error GoTo ErrorHandler

        WriteToLog("Node Checked: " & myNode.Checked, MsgBoxStyle.OkOnly, "ChooseOutlookFolders5.AfterCheck")

        ' The log line comes before this test, so checks made by code during loading are logged
        ' too.
        If m_initializing Then Exit Sub

        nestingDepth = 1 + nestingDepth

        If myNode.Checked Then
            If nestingDepth = 1 Then
                WriteToLog("Modifiers: " & Control.ModifierKeys.ToString() & "; (Control = " & CStr(Keys.Control) & ")", MsgBoxStyle.OkOnly, "ChooseOutlookFolders5.AfterCheck")
                If Control.ModifierKeys = Keys.Control Then
                    AddToSubfoldersWantedList(myNode.Text, myNode.Name, CStr(myNode.Tag))
                Else
                    AddToFolderList(myNode.Text, myNode.Name, CStr(myNode.Tag))
                End If
            End If
            If Control.ModifierKeys = Keys.Control Then
                For myCount = 0 To myNode.Nodes.Count - 1
                    childNode = myNode.Nodes(myCount)
                    childNode.Checked = True
                    childNode = Nothing
                Next
            End If
        Else
            ' Removal uses the same Ctrl test as adding, so a folder leaves the list it was put in
            ' only when the modifier matches.
            If nestingDepth = 1 Then
                If Control.ModifierKeys = Keys.Control Then
                    RemoveFromSubfoldersWantedList(myNode.Text, myNode.Name, CStr(myNode.Tag))
                Else
                    RemoveFromFolderList(myNode.Text, myNode.Name, CStr(myNode.Tag))
                End If
            End If
            If Control.ModifierKeys = Keys.Control Then
                For myCount = 0 To myNode.Nodes.Count - 1
                    childNode = myNode.Nodes(myCount)
                    childNode.Checked = False
                    childNode = Nothing
                Next
            End If
        End If

        nestingDepth = -1 + nestingDepth

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ChooseOutlookFolders5.NodeCheck")
        nestingDepth = -1 + nestingDepth
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns an entry id in the form Outlook reports for the folder. Ids starting with "0" come
    ''' back unchanged; others are resolved through GetRDOFolder and replaced by the folder's
    ''' EntryID, or kept when no folder is found.
    ''' </summary>
    Private Function GetLongTermEntryId(ByVal folderEntryId As String, ByVal folderStoreId As String) As String

        Dim myRDOFolder As RDOFolder
        Dim myLongTermEntryId As String

        GetLongTermEntryId = folderEntryId

        'Except for local mail folders and the shared calendar folder, the EntryId should start with a 0...check it
        If folderEntryId.StartsWith("0") = False Then
            myRDOFolder = GetRDOFolder(folderEntryId, folderStoreId, "")
            If Not myRDOFolder Is Nothing Then
                myLongTermEntryId = myRDOFolder.EntryID
            Else
                myLongTermEntryId = folderEntryId
            End If

            GetLongTermEntryId = myLongTermEntryId

            myRDOFolder = Nothing
        End If

        Exit Function

    End Function

    ' Adds items to the destination folder list 
    Private Sub AddToFolderList(ByVal folderName As String, ByVal folderEntryId As String, _
                                ByVal folderStoreId As String)

        On Error GoTo ErrorHandler

        Dim myFolder As CFolder
        Dim longTermEntryId As String

        ' The duplicate test covers both the given key and the long-term key, and the entry is
        ' stored under the long-term one, so the same folder reached through either id is listed
        ' once.
        If folderEntryId.StartsWith("0") Then
            longTermEntryId = folderEntryId
        Else
            longTermEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)
        End If

        If m_folderList.ContainsKey(folderEntryId & ":" & folderStoreId) Or _
           m_folderList.ContainsKey(longTermEntryId & ":" & folderStoreId) Then
            Exit Sub
        End If

        myFolder = New CFolder
        myFolder.Name = folderName
        myFolder.EntryId = longTermEntryId
        myFolder.StoreId = folderStoreId
        m_folderList.Add(longTermEntryId & ":" & folderStoreId, myFolder)

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "SharedFolders.AddToFoldersList")
    End Sub

    ''' <summary>
    ''' Removes by the given key first and resolves the long-term id only when that key is absent; a
    ''' folder listed in neither form is left alone.
    ''' </summary>
    Private Sub RemoveFromFolderList(ByVal folderName As String, ByVal folderEntryId As String, _
                                     ByVal folderStoreId As String)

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

    ' Adds items to the wanted list 
    Private Sub AddToSubfoldersWantedList(ByVal folderName As String, ByVal folderEntryId As String, _
                                          ByVal folderStoreId As String)

        ' Same keying and duplicate rule as AddToFolderList, applied to the Ctrl-check list.
        On Error GoTo ErrorHandler

        Dim myFolder As CFolder
        Dim longTermEntryId As String

        If folderEntryId.StartsWith("0") Then
            longTermEntryId = folderEntryId
        Else
            longTermEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)
        End If

        If m_subfoldersWantedList.ContainsKey(folderEntryId & ":" & folderStoreId) Or _
           m_subfoldersWantedList.ContainsKey(longTermEntryId & ":" & folderStoreId) Then Exit Sub

        myFolder = New CFolder
        myFolder.Name = folderName
        myFolder.EntryId = longTermEntryId
        myFolder.StoreId = folderStoreId
        m_subfoldersWantedList.Add(longTermEntryId & ":" & folderStoreId, myFolder)

        Exit Sub
ErrorHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "SharedFolders.AddToSubfoldersWantedList")
    End Sub

    ''' <summary>
    ''' Mirror of RemoveFromFolderList for the Ctrl-check list.
    ''' </summary>
    Private Sub RemoveFromSubfoldersWantedList(ByVal folderName As String, ByVal folderEntryId As String, _
                                               ByVal folderStoreId As String)

        On Error GoTo ErrorHandler

        Dim longTermEntryId As String

        If m_subfoldersWantedList.ContainsKey(folderEntryId & ":" & folderStoreId) Then
            m_subfoldersWantedList.Remove(folderEntryId & ":" & folderStoreId)
        Else
            longTermEntryId = GetLongTermEntryId(folderEntryId, folderStoreId)
            If m_subfoldersWantedList.ContainsKey(longTermEntryId & ":" & folderStoreId) Then m_subfoldersWantedList.Remove(longTermEntryId & ":" & folderStoreId)
        End If

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ChooseOutlookFolders.RemoveFromSubfoldersWantedList")
    End Sub

    ''' <summary>
    ''' True when every descendant of rootNode, at any depth, is checked; a node without children
    ''' gives True. The walk goes depth first and stops at the first unchecked node or failing
    ''' subtree.
    ''' </summary>
    Private Function AllChildrenChecked(ByRef rootNode As System.Windows.Forms.TreeNode) As Boolean

        On Error GoTo ErrorHandler

        Dim childNode As System.Windows.Forms.TreeNode
        Dim result As Boolean

        childNode = rootNode.FirstNode
        result = True
        While Not childNode Is Nothing
            If Not childNode.Checked Then
                AllChildrenChecked = False
                childNode = Nothing
                Exit Function
            End If
            result = AllChildrenChecked(childNode)
            If result = True Then
                childNode = childNode.NextNode
            Else
                childNode = Nothing
            End If
        End While
        AllChildrenChecked = result
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ChooseOutlookFolders.AllChildrenChecked")
        Exit Function
    End Function

    ''' <summary>
    ''' Adds the folder and every descendant, each unless already present, walking RDO folders
    ''' rather than tree nodes. Any error ends the walk at that level through the handler at the end.
    ''' </summary>
    Private Sub EnumerateAllChildrenIntoList(ByRef rootFolder As Redemption.RDOFolder)

        On Error GoTo ErrorHandler

        Dim c As Integer
        Dim myRdoFolder As Redemption.RDOFolder
        Dim myDesFolder As CFolder

        ' The root itself is added first, keyed "EntryId:StoreId".
        myDesFolder = New CFolder
        myDesFolder.Name = rootFolder.Name
        myDesFolder.EntryId = rootFolder.EntryID
        myDesFolder.StoreId = rootFolder.StoreID
        If Not m_folderList.ContainsKey(myDesFolder.EntryId & ":" & myDesFolder.StoreId) Then
            m_folderList.Add(myDesFolder.EntryId & ":" & myDesFolder.StoreId, myDesFolder)
        End If
        myDesFolder = Nothing

        ' Folders is 1-based. Each child is listed before its own children, and the walk recurses
        ' only into children that have subfolders.
        For c = 1 To rootFolder.Folders.Count
            myRdoFolder = rootFolder.Folders.Item(c)
            myDesFolder = New CFolder
            myDesFolder.Name = myRdoFolder.Name
            myDesFolder.EntryId = myRdoFolder.EntryID
            myDesFolder.StoreId = myRdoFolder.StoreID
            If Not m_folderList.ContainsKey(myDesFolder.EntryId & ":" & myDesFolder.StoreId) Then
                m_folderList.Add(myDesFolder.EntryId & ":" & myDesFolder.StoreId, myDesFolder)
            End If
            If myRdoFolder.Folders IsNot Nothing Then
                If myRdoFolder.Folders.Count > 0 Then
                    EnumerateAllChildrenIntoList(myRdoFolder)
                End If
            End If
            myDesFolder = Nothing
            myRdoFolder = Nothing
        Next

' An error lands here and simply returns, so a caller further up the recursion carries on with its
' next sibling.
ErrorHandler:
    End Sub

    ''' <summary>
    ''' Depth-first search for the node whose FullPath equals givenPath, a path without a leading
    ''' "\\". Returns the first match or Nothing. An unloaded node is expanded, and so loaded, only
    ''' when givenPath contains its path, so unrelated branches stay unloaded.
    ''' </summary>
    Private Function FindRecursive(ByVal givenPath As String, ByVal theNode As System.Windows.Forms.TreeNode) As System.Windows.Forms.TreeNode

        Dim searchFinished As Boolean
        Dim foundNode As System.Windows.Forms.TreeNode
        Dim thisNode As System.Windows.Forms.TreeNode

        If theNode.FullPath = givenPath Then
            searchFinished = True
            foundNode = theNode
        Else
            ' Searching for "Mailbox\Inbox\Reports" expands an unloaded "Mailbox\Inbox" but not
            ' "Mailbox\Calendar".
            If theNode.GetNodeCount(False) = 1 Then
                If theNode.FirstNode.Text = m_expandingSubfoldersText Then
                    'Determine if the expand will help find the node
                    'Give it a try
                    If givenPath.Contains(theNode.FullPath) Then
                        ' Expanding raises AfterExpand, which replaces the placeholder with the
                        ' real child nodes for the loop below.
                        theNode.Expand()
                    End If
                End If
            End If
            For Each thisNode In theNode.Nodes
                If thisNode.FullPath = givenPath Then
                    foundNode = thisNode
                    searchFinished = True
                    Exit For
                Else
                    foundNode = FindRecursive(givenPath, thisNode)
                    If foundNode IsNot Nothing Then
                        searchFinished = True
                        Exit For
                    End If
                End If
            Next
            If searchFinished = False Then foundNode = Nothing
        End If

        Return foundNode

    End Function

    ''' <summary>
    ''' Finds a node by Outlook path. A leading "\\" is stripped so "\\Mailbox\Inbox" is searched as
    ''' the TreeView path "Mailbox\Inbox", then each root is searched in turn. Returns Nothing when
    ''' no root holds it.
    ''' </summary>
    Private Function FindNodeAtPath(ByVal givenPath As String) As System.Windows.Forms.TreeNode

        On Error GoTo ErrorHandler

        Dim foundNode As System.Windows.Forms.TreeNode
        Dim myNode As System.Windows.Forms.TreeNode
        Dim myPath As String

        foundNode = Nothing
        If givenPath.StartsWith("\\") Then
            myPath = givenPath.Substring(2)
        Else
            myPath = givenPath
        End If
        For Each myNode In TreeView1.Nodes
            foundNode = FindRecursive(myPath, myNode)
            If foundNode IsNot Nothing Then Return foundNode
        Next
        Return foundNode
ErrorHandler:
        YSUtil_MsgBox("Error occurred searching for '" & givenPath & "' .  Reason: " & Err.Description, , "FindNodeAtPath")
        Return foundNode
    End Function

    ''' <summary>
    ''' Opens the tree along an Outlook path one level at a time. "\\Mailbox\Inbox\Reports" yields
    ''' the prefixes "Mailbox", "Mailbox\Inbox" and "Mailbox\Inbox\Reports". The first prefix is
    ''' searched for from the roots, each later one only under the node found before. A node found
    ''' that way is fully expanded, loading its whole subtree through AfterExpand, and scrolled into
    ''' view. A prefix that is not found makes the next search start from the roots again.
    ''' </summary>
    Private Function ExpandToFolder(ByVal givenPath As String) As Boolean

        Dim pathParts() As String
        Dim partCount As Integer
        Dim myNode As System.Windows.Forms.TreeNode = Nothing
        Dim myNextNode As System.Windows.Forms.TreeNode
        Dim myPathToTry As String = ""

        ' givenPath must begin with two characters to drop, as Outlook FolderPath strings do with
        ' "\\".
        pathParts = Split(givenPath.Substring(2), "\")
        For partCount = pathParts.GetLowerBound(0) To pathParts.GetUpperBound(0)
            If myPathToTry = "" Then
                myPathToTry = pathParts(partCount)
            Else
                myPathToTry = myPathToTry & "\" & pathParts(partCount)
            End If
            ' A node found from the roots is neither expanded nor scrolled here; only nodes found
            ' under a previous node are.
            If myNode Is Nothing Then
                myNode = FindNodeAtPath(myPathToTry)
            Else
                myNextNode = myNode
                myNode = Nothing
                myNode = FindRecursive(myPathToTry, myNextNode)
                If myNode IsNot Nothing Then
                    myNode.ExpandAll()

                    myNode.EnsureVisible()
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Fills ImageList1 with the folder images, keyed by the names the image functions return, plus
    ''' PersonalFolders for store roots and TopLevelFolders for placeholders.
    ''' </summary>
    Private Sub LoadImageList()

        Dim ImageLoc As String
        Dim imageDir As String

        ' The images are 18 by 18 pixels, set one dimension at a time before any image is added.
        ImageList1.ImageSize = New System.Drawing.Size(18, ImageList1.ImageSize.Height)
        ImageList1.ImageSize = New System.Drawing.Size(ImageList1.ImageSize.Width, 18)

        imageDir = "OL2003"

        ' Files are looked up beside the application: ImageLoc & "-Inbox.png" names
        ' images\Toolbars\OL2003-Inbox.png under its directory. A missing file raises, and since
        ' this routine has no handler the error reaches ShowIt's handler, which switches to the
        ' native picker.
        ImageLoc = IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "Toolbars", imageDir)

        ' Initialize imagelist
        ImageList1.Images.Add("MailItems", System.Drawing.Image.FromFile(ImageLoc & "-Inbox.png"))
        ImageList1.Images.Add("PostItems", System.Drawing.Image.FromFile(ImageLoc & "-Subfolders.png"))
        ImageList1.Images.Add("CalendarItems", System.Drawing.Image.FromFile(ImageLoc & "-Calendar.png"))
        ImageList1.Images.Add("ContactItems", System.Drawing.Image.FromFile(ImageLoc & "-Contacts.png"))
        ImageList1.Images.Add("DeletedItems", System.Drawing.Image.FromFile(ImageLoc & "-DeletedItems.png"))
        ImageList1.Images.Add("Inbox", System.Drawing.Image.FromFile(ImageLoc & "-Inbox.png"))
        ImageList1.Images.Add("Drafts", System.Drawing.Image.FromFile(ImageLoc & "-Drafts.png"))
        ImageList1.Images.Add("JournalItems", System.Drawing.Image.FromFile(ImageLoc & "-Journal.png"))
        ImageList1.Images.Add("JunkEmail", System.Drawing.Image.FromFile(ImageLoc & "-JunkEmail.png"))
        ImageList1.Images.Add("NoteItems", System.Drawing.Image.FromFile(ImageLoc & "-Notes.png"))
        ImageList1.Images.Add("Outbox", System.Drawing.Image.FromFile(ImageLoc & "-Outbox.png"))
        ImageList1.Images.Add("PersonalFolders", System.Drawing.Image.FromFile(ImageLoc & "-PersonalFolders.png"))
        ImageList1.Images.Add("SentItems", System.Drawing.Image.FromFile(ImageLoc & "-SentItems.png"))
        ImageList1.Images.Add("Subfolders", System.Drawing.Image.FromFile(ImageLoc & "-SubFolders.png"))
        ImageList1.Images.Add("TaskItems", System.Drawing.Image.FromFile(ImageLoc & "-Tasks.png"))
        ImageList1.Images.Add("TopLevelFolders", System.Drawing.Image.FromFile(ImageLoc & "-TopLevelFolders.png"))

        ' Set only after every image loaded, so ShowIt retries the whole list after a failed load.
        m_imageListLoaded = True

    End Sub

    ''' <summary>
    ''' Picks an image key for a MAPI table row: first the English names of the standard mail
    ''' folders, then the container class prefix. "IPF.Appointment" gives CalendarItems, while
    ''' "IPF.Note" or anything unknown gives Subfolders.
    ''' </summary>
    Private Function GetContainerFolderImage(ByRef folderFullname As String, ByRef folderDefaultItemType As String) As String

        If folderFullname = "Deleted Items" Then 'OUTLOOK ITEM DEPENDENCY
            Return "DeletedItems"
        ElseIf folderFullname = "Inbox" Then 'OUTLOOK ITEM DEPENDENCY
            Return "Inbox"
        ElseIf folderFullname = "Drafts" Then 'OUTLOOK ITEM DEPENDENCY
            Return "Drafts"
        ElseIf folderFullname = "Junk E-mail" Then
            Return "JunkEmail"
        ElseIf folderFullname = "Outbox" Then 'OUTLOOK ITEM DEPENDENCY
            Return "Outbox"
        ElseIf folderFullname = "Sent Items" Then 'OUTLOOK ITEM DEPENDENCY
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
    ''' Same choice as GetContainerFolderImage, made for an RDOFolder from its DefaultItemType.
    ''' Distribution list folders share the contacts image; mail and post folders share the plain
    ''' subfolder image.
    ''' </summary>
    Private Function GetFolderImage(ByRef olFolder As Redemption.RDOFolder) As String

        With olFolder
            If .Name = "Deleted Items" Then 'OUTLOOK ITEM DEPENDENCY
                Return "DeletedItems"
            ElseIf .Name = "Inbox" Then 'OUTLOOK ITEM DEPENDENCY
                Return "Inbox"
            ElseIf .Name = "Drafts" Then 'OUTLOOK ITEM DEPENDENCY
                Return "Drafts"
            ElseIf .Name = "Junk E-mail" Then
                Return "JunkEmail"
            ElseIf .Name = "Outbox" Then 'OUTLOOK ITEM DEPENDENCY
                Return "Outbox"
            ElseIf .Name = "Sent Items" Then 'OUTLOOK ITEM DEPENDENCY
                Return "SentItems"
            ElseIf .DefaultItemType = rdoDefaultItemTypes.olAppointmentItem Then
                Return "CalendarItems"
            ElseIf .DefaultItemType = rdoDefaultItemTypes.olContactItem Then
                Return "ContactItems"
            ElseIf .DefaultItemType = rdoDefaultItemTypes.olDistributionListItem Then
                Return "ContactItems"
            ElseIf .DefaultItemType = rdoDefaultItemTypes.olJournalItem Then
                Return "JournalItems"
            ElseIf .DefaultItemType = rdoDefaultItemTypes.olMailItem Then
                Return "Subfolders"
            ElseIf .DefaultItemType = rdoDefaultItemTypes.olNoteItem Then
                Return "NoteItems"
            ElseIf .DefaultItemType = rdoDefaultItemTypes.olPostItem Then
                Return "Subfolders"
            ElseIf .DefaultItemType = rdoDefaultItemTypes.olTaskItem Then
                Return "TaskItems"
            Else
                Return "Subfolders"
            End If
        End With

    End Function

    ''' <summary>
    ''' Finds a folder by path when one is given, adding "\\" in front if it is missing, then by
    ''' entry id alone, then by entry id with store id. Every error is resumed past, so the result
    ''' is Nothing when all lookups fail rather than an error.
    ''' </summary>
    Public Function GetRDOFolder(ByVal EntryId As String, ByVal StoreId As String, Optional ByVal fullPath As String = "") As Redemption.RDOFolder

        On Error Resume Next

        Dim myRDOFolder As RDOFolder = Nothing
        Dim myMsg As String

        If fullPath <> "" Then
            If fullPath.StartsWith("\\") Then
                myRDOFolder = m_rdoSession.GetFolderFromPath(fullPath)
            Else
                myRDOFolder = m_rdoSession.GetFolderFromPath("\\" & fullPath)
            End If
        End If
        If myRDOFolder Is Nothing Then
            myRDOFolder = m_rdoSession.GetFolderFromID(EntryId)
            If myRDOFolder Is Nothing Then
                myRDOFolder = m_rdoSession.GetFolderFromID(EntryId, StoreId)
            End If
            Err.Clear()
        End If

        Return myRDOFolder

    End Function

    ''' <summary>
    ''' Writes one entry through a new CLog, filed under the shared m_section with the given
    ''' function name.
    ''' </summary>
    Private Sub WriteToLog(ByRef msg As String, ByRef btns As MsgBoxStyle, ByRef functionName As String)

        Dim myLog As CLog

        myLog = New CLog
        myLog.SaveMessage(DraneLor.Globals_Renamed.m_section, functionName, msg, False)
        myLog = Nothing

    End Sub

    ''' <summary>
    ''' Runs once per Timer1.Start. It stops itself first, ends initialization, then applies the
    ''' queued selection.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Timer1.Stop()

        m_initializing = False

        If m_SelectedNode IsNot Nothing Then
            TreeView1.SelectedNode = m_SelectedNode
            m_SelectedNode = Nothing
        End If

    End Sub

    Private Sub TreeView1_ControlAdded(sender As Object, e As ControlEventArgs) Handles TreeView1.ControlAdded

    End Sub

    ''' <summary>
    ''' Applies the application theme when the form first loads.
    ''' </summary>
    Private Sub frmChooseOutlookFolders_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        YSUtil_SetTheme(Me)
    End Sub

End Class
#End Region
