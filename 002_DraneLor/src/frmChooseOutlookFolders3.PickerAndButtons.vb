' Handles folder selection for the form in two ways: a Redemption folder-picker dialog opened by
' NativePickFolder, and the form's own tabs, where OK can resolve a folder chosen from a
' search-results list. Both ways end by replacing m_folderList with CFolder entries keyed as
' "EntryId:StoreId". The picker's size and position are read from and saved to the
' ChooseOutlookFolders* settings, and cmdOk_Click also writes the form's own bounds to those
' settings. m_initializing is shared state: while it is True, picker selection events and tree
' check events are ignored. The OK, Cancel and delete buttons set m_cancelled, m_deleted and
' m_keepGoing before the folder list is prepared.
Imports VB = Microsoft.VisualBasic

Partial Public Class frmChooseOutlookFolders3

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shows the Redemption folder picker with the current m_folderList preselected. If the user
    ''' confirms, it rebuilds m_folderList from the choice and returns True. It returns False when
    ''' the user dismisses the picker, leaving m_folderList as it was, and when a step raises, after
    ''' reporting the error. m_initializing is set True first, so preselecting folders does not
    ''' trigger the checks in m_pickFoldersDialog_OnSelectFolder.
    ''' </summary>
    Public Function NativePickFolder() As Boolean
        Dim retval As Boolean = False
        On Error GoTo errHandler
        Dim rdoFolder As Redemption.RDOFolder2
        Dim singleFolderID As String
        Dim singleFolderStoreID As String
        Dim i As Integer
        Dim result As Boolean

        m_initializing = True
        ' The new session is attached to the MAPI object already held by m_nameSpace, so it works
        ' against the same logged-on profile instead of starting a new logon.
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

        ' GetSetting returns the default 0 when nothing was saved, and 0 is treated as "not set",
        ' so the dialog keeps its own default. The same holds for all four geometry values, which
        ' means a saved coordinate of exactly 0 is never applied.
        Dim foldersTop As Integer = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersTop", 0)
        WriteToLog("Setting location and size of folders window (top): " & foldersTop, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.NativePickFolder")
        If foldersTop <> 0 Then
            m_pickFoldersDialog.Top = foldersTop
        End If

        Dim foldersLeft As Integer = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersLeft", 0)
        WriteToLog("Setting location and size of folders window (left): " & foldersLeft, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.NativePickFolder")
        If (foldersLeft <> 0) Then
            m_pickFoldersDialog.Left = foldersLeft
        End If

        Dim foldersHeight As Integer = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersHeight", 0)
        WriteToLog("Setting location and size of folders window (height): " & foldersHeight, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.NativePickFolder")
        If (foldersHeight <> 0) Then
            m_pickFoldersDialog.Height = foldersHeight
        End If

        Dim foldersWidth As Integer = GetSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersWidth", 0)
        WriteToLog("Setting location and size of folders window (width): " & foldersWidth, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.NativePickFolder")
        If (foldersWidth <> 0) Then
            m_pickFoldersDialog.Width = foldersWidth
        End If

        ' rdoFolder must start as Nothing. In single-folder mode a failed lookup under On Error
        ' Resume Next leaves it unassigned, and the Nothing check below relies on that.
        rdoFolder = Nothing
        If m_singleFolderOnly = True Then
            m_pickFoldersDialog.AllowMultipleSelection = False
            If m_folderList IsNot Nothing Then
                If m_folderList.Count > 0 Then
                    ' Only the first entry is preselected, because of the Exit For at the end of
                    ' the loop body.
                    For Each kvp As KeyValuePair(Of String, CFolder) In m_folderList
                        singleFolderID = kvp.Value.EntryId
                        singleFolderStoreID = kvp.Value.StoreId

                        ' "Uninitialized" marks an entry known only by its English system name.
                        ' Inbox and Contacts are resolved through the default-folder lookup, which
                        ' does not depend on the mailbox's display language. Any other name cannot
                        ' be resolved and is only reported.
                        If singleFolderID = "Uninitialized" Then
                            'need to initialize for this locale
                            '- Inbox vs. Boite de reception, etc.
                            If kvp.Value.Name = "Inbox" Then
                                rdoFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                            ElseIf kvp.Value.Name = "Contacts" Then
                                rdoFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts)
                            Else
                                YSUtil_MsgBox("Error occurred trying to fetch IDs of folder '" & kvp.Value.Name & "'.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, m_section & "..NativePickFolder")
                            End If
                        Else
                            ' A stale or unreachable ID must not abort the dialog, so errors are
                            ' ignored for the lookup and the handler is restored right after. A
                            ' failed lookup shows up as rdoFolder still being Nothing. The store
                            ' ID is passed only when one was recorded.
                            On Error Resume Next
                            If singleFolderStoreID = "" Then
                                rdoFolder = m_rdoSession.GetFolderFromID(singleFolderID)
                            Else
                                rdoFolder = m_rdoSession.GetFolderFromID(singleFolderID, singleFolderStoreID)
                            End If
                            Err.Clear()
                            On Error GoTo errHandler
                        End If

                        If rdoFolder IsNot Nothing Then
                            m_pickFoldersDialog.SelectedFolder = rdoFolder
                        Else
                            WriteToLog("Error occurred pre-selecting folder '" & kvp.Value.Name & "'...continuing", MsgBoxStyle.OkCancel, "NativePickFolder")
                        End If
                        Exit For 'there is only one
                    Next
                End If
            End If
        Else
            ' In multi-select mode every entry of m_folderList is preselected, not just the first.
            m_pickFoldersDialog.AllowMultipleSelection = True
            'Any folder names we have that are not yet initialized are names
            'corresponding to reserved system names.  Convert to the locale 
            'equivalent and preselect their IDs for the folder picker.
            If m_folderList IsNot Nothing Then
                If m_folderList.Count > 0 Then
                    Dim selectedEntryID As String
                    ' Each resolvable entry adds its entry ID to the picker's preselection. An
                    ' entry whose ID ends up empty is logged and skipped, and the loop goes on.
                    For Each kvp As KeyValuePair(Of String, CFolder) In m_folderList
                        selectedEntryID = kvp.Value.EntryId
                        If selectedEntryID = "Uninitialized" Then
                            If kvp.Value.Name = "Inbox" Then
                                rdoFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                                selectedEntryID = rdoFolder.EntryID
                            ElseIf kvp.Value.Name = "Contacts" Then
                                rdoFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts)
                                selectedEntryID = rdoFolder.EntryID
                            Else
                                YSUtil_MsgBox("Error occurred trying to fetch IDs of folder '" & kvp.Value.Name & "'.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, m_section & "...NativePickFolder")
                                selectedEntryID = ""
                            End If
                            rdoFolder = Nothing
                        End If
                        If selectedEntryID <> "" Then
                            m_pickFoldersDialog.SelectedEntryIds.Add(selectedEntryID)
                        Else
                            WriteToLog("Error occurred pre-selecting multi-folder '" & kvp.Value.Name & "'", MsgBoxStyle.OkCancel, "NativePickFolder")
                        End If
                    Next
                End If
            End If
        End If

        ' The timer is started just before Display, so its Tick handler can run every 100 ms while
        ' the picker is shown.
        Timer1.Interval = 100
        Timer1.Start()

        WriteToLog("Showing folders window", MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.NativePickFolder")
        result = m_pickFoldersDialog.Display
        WriteToLog("Back from showing folders window", MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.NativePickFolder")

        ' Display returns False when the user dismisses the picker, which leaves m_folderList
        ' untouched and retval False.
        If result = True Then
            ' The mode is read back from the dialog, not from m_singleFolderOnly. The two agree
            ' because AllowMultipleSelection was set from that flag above.
            If m_pickFoldersDialog.AllowMultipleSelection = False Then
                m_folderList = Nothing
                m_folderList = New Dictionary(Of String, CFolder)
                rdoFolder = m_pickFoldersDialog.SelectedFolder
                Dim cf As New CFolder
                cf.Name = rdoFolder.Name
                cf.EntryId = rdoFolder.EntryID
                cf.StoreId = rdoFolder.StoreID
                ' The key joins entry and store IDs: entry "A1" in store "S9" is keyed "A1:S9".
                ' Dictionary.Add raises on a repeated key, which would divert control to
                ' errHandler.
                m_folderList.Add(cf.EntryId & ":" & cf.StoreId, cf)
                cf = Nothing
                rdoFolder = Nothing
            Else
                Dim selectedEntryID As String
                m_folderList = Nothing
                m_folderList = New Dictionary(Of String, CFolder)
                ' SelectedEntryIds is indexed from 1, hence the 1 To Count loop. Each ID is looked
                ' up without a store ID. When a lookup returns Nothing, that ID is dropped, so the
                ' list can be shorter than the selection.
                For i = 1 To m_pickFoldersDialog.SelectedEntryIds.Count
                    selectedEntryID = m_pickFoldersDialog.SelectedEntryIds.Item(i)
                    rdoFolder = m_rdoSession.GetFolderFromID(selectedEntryID)
                    If rdoFolder IsNot Nothing Then
                        Dim cf As New CFolder
                        cf.Name = rdoFolder.Name
                        cf.EntryId = rdoFolder.EntryID
                        cf.StoreId = rdoFolder.StoreID
                        m_folderList.Add(cf.EntryId & ":" & cf.StoreId, cf)
                        cf = Nothing
                    End If
                    rdoFolder = Nothing
                Next
            End If
            retval = True
        End If
        WriteToLog("Setting folders window to nothing", MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.NativePickFolder")
        ' Setting the WithEvents reference to Nothing also detaches the handlers below, so no
        ' further picker events reach this form.
        m_pickFoldersDialog = Nothing
        Return retval
' The method reports the error, clears m_initializing and returns retval. retval is False for any
' failure that happens before the selection was stored.
errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".NativePickFolder")

        m_initializing = False
        Return retval
    End Function
    ''' <summary>
    ''' Runs as the picker closes and saves its geometry under the four keys NativePickFolder reads
    ''' on its next call. Cancel is never changed, so the close always goes ahead.
    ''' </summary>
    Private Sub m_pickFoldersDialog_OnBeforeClose(ByRef Cancel As Boolean) Handles m_pickFoldersDialog.OnBeforeClose
        'Save size and location of folder picker between sessions
        SaveSetting(GetAppTitle, m_engineSection, "ChooseOutlookFoldersTop", m_pickFoldersDialog.Top)
        SaveSetting(GetAppTitle, m_engineSection, "ChooseOutlookFoldersLeft", m_pickFoldersDialog.Left)
        SaveSetting(GetAppTitle, m_engineSection, "ChooseOutlookFoldersHeight", m_pickFoldersDialog.Height)
        SaveSetting(GetAppTitle, m_engineSection, "ChooseOutlookFoldersWidth", m_pickFoldersDialog.Width)
        WriteToLog("Set location and size (top): " & m_pickFoldersDialog.Top, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.OnBeforeClose")
        WriteToLog("Set location and size (left): " & m_pickFoldersDialog.Left, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.OnBeforeClose")
        WriteToLog("Set location and size (height): " & m_pickFoldersDialog.Height, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.OnBeforeClose")
        WriteToLog("Set location and size (width): " & m_pickFoldersDialog.Width, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.OnBeforeClose")
    End Sub
    ''' <summary>
    ''' Checks each folder the user highlights and decides, through EnableOkButton, whether OK is
    ''' allowed. While m_initializing is True nothing is checked, and EnableOkButton stays as the
    ''' dialog passed it. Rejected folders are store roots, search folders, folders whose path has a
    ''' single segment, and whatever IsInvalidFolder flags.
    ''' </summary>
    Private Sub m_pickFoldersDialog_OnSelectFolder(ByVal Folder As Redemption.RDOFolder, ByRef EnableOkButton As Boolean) Handles m_pickFoldersDialog.OnSelectFolder
        On Error GoTo errHandler
        Dim msg As String
        Dim folderPath As String
        Dim rdoFolder2 As Redemption.RDOFolder2

        If m_initializing = False Then

            If Folder.FolderKind = Redemption.rdoFolderKind.fkRoot Then
                MsgBox("Root mailbox folders cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
                EnableOkButton = False
            ElseIf Folder.FolderKind = Redemption.rdoFolderKind.fkSearch Then
                'It's a search folder...
                MsgBox("Search folders cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
                EnableOkButton = False
            Else
                ' The implicit conversion to RDOFolder2 gives access to FolderPath. If it fails,
                ' the error handler reports it and EnableOkButton is left unchanged.
                rdoFolder2 = Folder
                folderPath = rdoFolder2.FolderPath
                ' After the leading "\\" is removed, a backslash remains only when the path has
                ' more than one segment. For example, "\\Mailbox\Inbox" becomes "Mailbox\Inbox"
                ' and passes, while "\\Mailbox" becomes "Mailbox" and is rejected as a root
                ' folder.
                folderPath = folderPath.Replace("\\", "")
                WriteToLog("Checking folder validity for " & folderPath, MsgBoxStyle.OkOnly, "frmChooseOutlookFolders3.OnSelectFolder")

                If folderPath.Contains("\") = False Then
                    MsgBox("Root folders cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
                    EnableOkButton = False
                Else
                    If IsInvalidFolder(Folder) = True Then
                        MsgBox("This folder cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
                        EnableOkButton = False
                    Else
                        EnableOkButton = True
                    End If
                End If
            End If
        End If
        Exit Sub
errHandler:
        msg = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxStyle.OkOnly, m_section & ".m_pickFoldersDialog_OnSelectFolder")
    End Sub
    ''' <summary>
    ''' Converts a twip measure to horizontal pixels using the form's current horizontal DPI. At 96
    ''' DPI, 1440 twips give 96 pixels and 720 give 48. At 120 DPI, 1440 twips give 120. CInt rounds
    ''' to the nearest integer, sending halves to the even neighbour.
    ''' </summary>
    Private Function TwipsToPixelsX(ByVal Twips As Integer) As Integer
        On Error GoTo errHandler
        Dim pixels As Integer = 0
        Dim g As Graphics = Me.CreateGraphics()
        pixels = CInt(Twips * g.DpiX / 1440) 'logical inch = 1440 twips
        g.Dispose()
        Return pixels
' On failure, both the error and the input are reported, and the function's implicit return value,
' still 0, is returned.
errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".TwipsToPixelsX")
        YSUtil_MsgBox("Twips: " & Twips, MsgBoxResult.Ok, m_section & ".TwipsToPixelsX")
        Return TwipsToPixelsX
    End Function
    'search folder stuff
    Private Sub SimulateSelectedFolderOKClick()
        ' Does the OK step that cmdOk_Click calls when tab index 1 is selected, and does nothing
        ' once m_deleted is set. For an MRU pick, it only checks that the first folder in
        ' m_folderList still resolves. Otherwise it resolves the path selected in
        ' lstSearchResults, makes that folder the only entry in m_folderList and, if the path is
        ' new, puts it at the top of the MRU list.
        On Error GoTo errHandler

        If m_deleted = True Then
            Exit Sub
        End If
        Dim path As String
        Dim testPath As String
        Dim rdoSession As Redemption.RDOSession
        Dim rdoFolder As Redemption.RDOFolder2
        Dim eligibleFolder As CFolder
        If m_pickedMRU = True Then
            ' m_folderList must hold at least one entry here. First raises on an empty collection,
            ' which would send control to the error handler.
            eligibleFolder = m_folderList.Values.First()
            rdoSession = CreateObject("SSOutlook.SSRDOSession")
            rdoSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT
            ' A Nothing result means the MRU entry no longer maps to a reachable folder. The user
            ' is told, and the method exits without changing m_folderList.
            rdoFolder = GetRDOFolder(eligibleFolder.EntryId, eligibleFolder.StoreId, "")
            If rdoFolder Is Nothing Then
                'This should be legitimate. A user might delete an MRU entry post
                'adjustment to the MRU list.
                MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 216), vbOKOnly, m_friendlyName)
                YSUtil_MsgBox("Error occurred.  Could not retrieve folder from MRU List: '" & eligibleFolder.Name & "'", MsgBoxResult.Ok, m_section & ".cmdSelectedFolderOK")
                rdoFolder = Nothing
                rdoSession = Nothing
                eligibleFolder = Nothing
                Exit Sub
            End If
            rdoFolder = Nothing
            rdoSession = Nothing
        Else
            If m_cancelled = True Then
                Exit Sub
            End If
            ' When nothing is selected, the cast yields Nothing. VB compares Nothing as equal to
            ' "", so the whole resolve step is skipped.
            path = DirectCast(lstSearchResults.SelectedItem, String)
            If path <> "" Then
                rdoSession = CreateObject("SSOutlook.SSRDOSession")
                rdoSession.MAPIOBJECT = m_nameSpace.MAPIOBJECT
                rdoFolder = rdoSession.GetFolderFromPath(path)
                If rdoFolder IsNot Nothing Then
                    m_folderList = Nothing
                    m_folderList = New Dictionary(Of String, CFolder)
                    eligibleFolder = New CFolder
                    eligibleFolder.Name = rdoFolder.Name
                    testPath = rdoFolder.FolderPath
                    WriteToLog("myRDOFolder.FolderPath: " & testPath, MsgBoxStyle.OkOnly, "cmdSelectedFolder_Click")
                    ' testPath is given a leading "\\" when it lacks one, e.g. "Mailbox\Projects"
                    ' becomes "\\Mailbox\Projects". The MRU comparison and m_lastFolderChosen
                    ' therefore always use the prefixed form.
                    If VB.Left(rdoFolder.FolderPath, 2) <> "\\" Then
                        testPath = "\\" & rdoFolder.FolderPath
                    End If
                    eligibleFolder.EntryId = rdoFolder.EntryID
                    eligibleFolder.StoreId = rdoFolder.StoreID
                    m_folderList.Add(eligibleFolder.EntryId & ":" & eligibleFolder.StoreId, eligibleFolder)
                    eligibleFolder = Nothing
                    ' These flags record that the choice came from the search results and not from
                    ' the MRU list. m_pickedSelectedFolder decides whether the MRU update below
                    ' runs.
                    m_pickedMRU = False
                    m_keepGoing = False
                    m_pickedSelectedFolder = True
                Else
                    ' m_folderList has not been touched yet on this path, since it is rebuilt only
                    ' after the lookup succeeds.
                    MsgBox("Folder not found or permission not granted.  Please select another folder or choose Cancel and manually file this email.", MsgBoxStyle.OkOnly, m_friendlyName)
                    YSUtil_MsgBox("Error occurred.  Could not retrieve folder from path '" & path & "'", MsgBoxResult.Ok, m_section & ".cmdSelectedFolderOK")
                    rdoFolder = Nothing
                    rdoSession = Nothing
                    Exit Sub
                End If
                rdoFolder = Nothing
                rdoSession = Nothing
                If m_pickedSelectedFolder = True Then
                    'If the user picked the folder through the alternate folder
                    'tree instead of the MRU list, then add that folder to the
                    'MRU list.
                    '- Write it to the top of the MRU list.
                    '- Replace existing entry at top of list (if it matches)
                    Dim appTitle As String = CYSUtil.YSUtil_GetAppTitle()
                    Dim i As Integer
                    Dim key As String
                    Dim savedPath As String
                    Dim cmp As Integer

                    'Scan the entire list for a match
                    For i = 1 To 15
                        key = "MRUFolder" & CStr(i)
                        savedPath = GetSetting(appTitle, m_section, key, "")
                        If savedPath = "" Then Exit For
                        WriteToLog("Comparing " & testPath & " and " & savedPath, MsgBoxStyle.OkOnly, "ChooseOutlookFolder")
                        cmp = CYSUtil.YSUtil_Compare(testPath, savedPath)
                        If cmp Then
                            WriteToLog("Found it in the list", MsgBoxStyle.OkOnly, "ChooseOutlookFolder")
                            Exit For
                        End If
                    Next

                    'If path is already in the list then do nothing.  Path
                    'may be in the list but not be the top item on the list
                    If cmp = 0 Then
                        'Otherwise, write this as the TOP item.  Prior top item will remain
                        'as second item, unless that path has been reused.
                        Dim menuFolders As CFolders = New CFolders
                        ' CFolders loads the stored MRU list, puts the new folder at the front and
                        ' saves the list. If Load reports failure, nothing is written. The "adding
                        ' it" log line below is written either way.
                        Dim fOK As Boolean = menuFolders.Load("")
                        Dim cf As CFolder
                        If fOK Then
                            cf = Me.m_folderList.Values.First()
                            menuFolders.AddToFront(cf)
                            fOK = menuFolders.Save("")
                            If fOK Then
                                WriteToLog("Saved new MRU list", MsgBoxStyle.OkOnly, "ChooseOutlookFolder.SimulateSelectedFolderOkClick")
                            End If
                        End If
                        WriteToLog("Did not find it in the list...adding it", MsgBoxStyle.OkOnly, "ChooseOutlookFolder")
                        eligibleFolder = Nothing
                    End If
                    ' This is recorded in the "\\"-prefixed form, whether or not the MRU list
                    ' changed.
                    Me.m_lastFolderChosen = testPath
                End If
            End If
        End If
        Exit Sub
errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".SimulateSelectedFolderOkClick")
    End Sub
    ''' <summary>
    ''' Commits the dialog. It runs the tab-1 OK step, marks the outcome as not cancelled, remembers
    ''' the selected tab, runs PrepareFolderlist and closes with DialogResult.OK. The close happens
    ''' even when SimulateSelectedFolderOKClick reported that the folder could not be found.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        WriteToLog("cmdOK_Click Enter", MsgBoxStyle.OkCancel, m_section & ".frmChooseOutlookFolders3.cmdOk")
        If Me.vsIndexTab1.SelectedIndex = 1 Then
            WriteToLog("Calling SimulatedOk", MsgBoxStyle.OkCancel, m_section & ".frmChooseOutlookFolders3.cmdOk")
            Me.SimulateSelectedFolderOKClick()
        End If
        m_cancelled = False
        m_keepGoing = False
        ' The tab index is saved under m_section, apart from the geometry keys kept under
        ' m_engineSection.
        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "LastFolderTabShown", Me.vsIndexTab1.SelectedIndex)
        Me.PrepareFolderlist()

        'Save size and location of folder picker between sessions
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersTop", Me.Top)
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersLeft", Me.Left)
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersHeight", Me.Height)
        SaveSetting(GetAppTitle(), m_engineSection, "ChooseOutlookFoldersWidth", Me.Width)

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    ''' <summary>
    ''' Sets the cancelled outcome before PrepareFolderlist runs, the same order the other buttons
    ''' use, then closes with DialogResult.Cancel. No geometry is saved on this path.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        m_cancelled = True
        m_keepGoing = False
        Me.PrepareFolderlist()
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

        Me.Close()
    End Sub
    ''' <summary>
    ''' Unlike OK and Cancel, this path reports the result through the FoldersChosen event with the
    ''' current m_folderList, and hides the form with HideIt instead of closing it. m_deleted also
    ''' makes any later SimulateSelectedFolderOKClick call return at once.
    ''' </summary>
    Private Sub cmdDeleteTheEmail_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDeleteTheEmail.Click
        m_deleted = True
        m_cancelled = False
        m_keepGoing = False
        Me.PrepareFolderlist()
        RaiseEvent FoldersChosen(m_folderList)
        HideIt()
    End Sub
    ''' <summary>
    ''' Unchecks a node and then every descendant, depth first. A child that was collapsed when
    ''' visited is collapsed again after its subtree is done, so the tree keeps its visible shape.
    ''' </summary>
    Private Sub UncheckNodeAndChildren(ByVal theNode As TreeNode)
        'The node may or may not contain children.  Recurse until we reach the
        'bottom and begin unchecking.
        On Error GoTo errHandler

        theNode.Checked = False
        WriteToLog("Clearing " & theNode.FullPath, MsgBoxStyle.OkOnly, "UncheckNodeAndChildren")
        Dim i As Integer
        Dim cNodeChild As TreeNode
        ' TreeNodeCollection is zero-based, hence the 1 To Count loop reading Item(i - 1).
        For i = 1 To theNode.Nodes.Count
            cNodeChild = theNode.Nodes.Item(i - 1)
            Dim collapseIt As Boolean = False
            If cNodeChild.IsExpanded = False Then
                collapseIt = True
            End If
            UncheckNodeAndChildren(cNodeChild)
            If collapseIt = True Then
                cNodeChild.Collapse()
            End If
            cNodeChild = Nothing
        Next

        Exit Sub
errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, m_section & ".UncheckNodeAndChildren")
    End Sub
    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        'Iterate all nodes and clear any checked boxes
        'The initializing flag disables the Treeview1_AfterCheck event handler
        On Error GoTo errHandler
        ' Both m_folderList and m_subfoldersWantedList are emptied here directly, because the
        ' AfterCheck handler does not run during the pass. Each top-level node that was collapsed
        ' is expanded for the walk and collapsed again afterwards. BeginUpdate stops the tree from
        ' redrawing node by node.
        m_initializing = True
        Me.m_folderList = Nothing
        Me.m_folderList = New Dictionary(Of String, CFolder)
        Me.m_subfoldersWantedList = New Dictionary(Of String, CFolder)
        Cursor.Current = Cursors.WaitCursor
        TreeView1.BeginUpdate()
        Dim theNode As TreeNode
        Dim i As Integer
        For i = 1 To TreeView1.Nodes.Count
            theNode = TreeView1.Nodes.Item(i - 1)
            Dim expanded As Boolean = False
            If theNode.IsExpanded = False Then
                theNode.ExpandAll()
                expanded = True
            End If
            UncheckNodeAndChildren(theNode)
            If expanded = True Then
                theNode.Collapse()
            End If
            theNode = Nothing
        Next
        TreeView1.EndUpdate()
        Cursor.Current = Cursors.Default
        m_initializing = False
        Exit Sub
' The error path repeats the cleanup, so the tree is not left frozen by BeginUpdate, the wait
' cursor is removed and m_initializing is not left True.
errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, m_section & ".ClearAll")
        TreeView1.EndUpdate()
        Cursor.Current = Cursors.Default
        m_initializing = False
    End Sub
    ''' <summary>
    ''' Keeps the most recently selected tree node in m_node, replacing the previous reference.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        m_node = Nothing
        m_node = e.Node
    End Sub
End Class
