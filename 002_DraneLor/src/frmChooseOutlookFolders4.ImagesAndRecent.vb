' Maps Outlook folders to image key strings and keeps a fifteen-slot list of recently used folders
' for this chooser form. Two lookups turn a folder into a key such as "Inbox" or "TaskItems": one
' works from a display name and an item-type string, the other from a Redemption RDOFolder, and
' both test six well-known names before the item type. The recent list lives in application
' settings under m_section as MRUFolderN, MRUEntryIdN and MRUStoreIdN for N from 1 to 15.
' VerifyMRUList prunes entries whose paths no longer resolve, and a double-click on any of the
' fifteen text boxes makes that slot the sole selection and then calls cmdOk_Click. ShowRights and
' ShowLefts scroll every box to the end or the start of its text, and ReloadFolderList reloads the
' list and resets a refresh setting.
Imports DraneLor.CYSUtil

Partial Public Class frmChooseOutlookFolders4
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The fifteen text boxes display slots 1 to 15 of the recent-folder list. Their double-click
    ''' and Validating handlers below are bound through Handles clauses, which work only because the
    ''' fields are declared WithEvents. The declaration order here is not the slot order and has no
    ''' effect.
    ''' </summary>
    Public WithEvents txtMRUFolder2 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder15 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder13 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder14 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder12 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder10 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder11 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder9 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder7 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder8 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder6 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder4 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder5 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder3 As System.Windows.Forms.TextBox
    Public WithEvents txtMRUFolder1 As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Picks an image key for a folder from its display name and its default item type given as a
    ''' string. The six well-known names are tested first, so they win over the type: "Inbox" with a
    ''' type of "IPF.Appointment" still yields "Inbox". Names are compared as whole strings, so a
    ''' name that differs in any character falls through to the type tests. Neither argument is
    ''' changed, despite ByRef.
    ''' </summary>
    Private Function GetContainerFolderImage(ByRef folderFullname As String, ByRef folderDefaultItemType As String) As String
        If folderFullname = "Deleted Items" Then
            GetContainerFolderImage = "DeletedItems"
        ElseIf folderFullname = "Inbox" Then
            GetContainerFolderImage = "Inbox"
        ElseIf folderFullname = "Drafts" Then
            GetContainerFolderImage = "Drafts"
        ElseIf folderFullname = "Junk E-mail" Then
            GetContainerFolderImage = "JunkEmail"
        ElseIf folderFullname = "Outbox" Then
            GetContainerFolderImage = "Outbox"
        ElseIf folderFullname = "Sent Items" Then
            GetContainerFolderImage = "SentItems"
        ElseIf folderDefaultItemType.StartsWith("IPF.Appointment") Then
            GetContainerFolderImage = "CalendarItems"
        ElseIf folderDefaultItemType.StartsWith("IPF.Contact") Then
            GetContainerFolderImage = "ContactItems"
        ElseIf folderDefaultItemType.StartsWith("IPF.Note") Then
            GetContainerFolderImage = "Subfolders"
        ElseIf folderDefaultItemType.StartsWith("IPF.Journal") Then
            GetContainerFolderImage = "JournalItems"
        ElseIf folderDefaultItemType.StartsWith("IPF.StickyNote") Then
            GetContainerFolderImage = "NoteItems"
        ElseIf folderDefaultItemType.StartsWith("IPF.Task") Then
            GetContainerFolderImage = "TaskItems"
        Else
            GetContainerFolderImage = "Subfolders"
        End If
    End Function

    ''' <summary>
    ''' Uses the same mapping as GetContainerFolderImage, but reads the name and default item type
    ''' from a live Redemption folder. The type is compared as an rdoDefaultItemType enum value
    ''' rather than by string prefix. Name checks still come first. Each test re-reads olFolder.Name
    ''' or olFolder.DefaultItemType from the folder object, down the chain until a branch matches.
    ''' </summary>
    Private Function GetFolderImage(ByRef olFolder As Redemption.RDOFolder) As String
        If olFolder.Name = "Deleted Items" Then
            GetFolderImage = "DeletedItems"
        ElseIf olFolder.Name = "Inbox" Then
            GetFolderImage = "Inbox"
        ElseIf olFolder.Name = "Drafts" Then
            GetFolderImage = "Drafts"
        ElseIf olFolder.Name = "Junk E-mail" Then
            GetFolderImage = "JunkEmail"
        ElseIf olFolder.Name = "Outbox" Then
            GetFolderImage = "Outbox"
        ElseIf olFolder.Name = "Sent Items" Then
            GetFolderImage = "SentItems"
        ElseIf olFolder.DefaultItemType = Redemption.rdoDefaultItemType.olAppointmentItem Then
            GetFolderImage = "CalendarItems"
        ElseIf olFolder.DefaultItemType = Redemption.rdoDefaultItemType.olContactItem Then
            GetFolderImage = "ContactItems"
        ElseIf olFolder.DefaultItemType = Redemption.rdoDefaultItemType.olDistributionListItem Then
            GetFolderImage = "ContactItems"
        ElseIf olFolder.DefaultItemType = Redemption.rdoDefaultItemType.olJournalItem Then
            GetFolderImage = "JournalItems"
        ElseIf olFolder.DefaultItemType = Redemption.rdoDefaultItemType.olMailItem Then
            ' Mail and post folders get the generic "Subfolders" key, which is also what the Else
            ' branch returns.
            GetFolderImage = "Subfolders"
        ElseIf olFolder.DefaultItemType = Redemption.rdoDefaultItemType.olNoteItem Then
            GetFolderImage = "NoteItems"
        ElseIf olFolder.DefaultItemType = Redemption.rdoDefaultItemType.olPostItem Then
            GetFolderImage = "Subfolders"
        ElseIf olFolder.DefaultItemType = Redemption.rdoDefaultItemType.olTaskItem Then
            GetFolderImage = "TaskItems"
        Else
            GetFolderImage = "Subfolders"
        End If
    End Function

    ''' <summary>
    ''' Walks the stored recent-folder slots and removes any whose saved path no longer resolves in
    ''' the given session. Later slots shift up to close each gap. A slot is three settings
    ''' (MRUFolderN, MRUEntryIdN, MRUStoreIdN), and all three move together, so a slot's path, entry
    ''' ID and store ID stay paired.
    ''' </summary>
    Private Sub VerifyMRUList(ByRef myRDOSession As Redemption.RDOSession)
        ' With Resume Next, a failing GetFolderFromPath or settings call does not stop the sweep;
        ' execution carries on with the following statement.
        On Error Resume Next
        Dim l_folderPath As String
        Dim l_appTitle As String = YSUtil_GetAppTitle()
        Dim l_entryId As String
        Dim l_storeId As String
        Dim lRDOFolder As Redemption.RDOFolder

        ' Counting down from 15 means anything shifted into slot N came from slot N+1, which was
        ' already checked on an earlier pass. So each slot needs only one visit.
        Dim lCounter As Integer = 15
        While lCounter >= 1
            ' A slot that was never written returns the "" default. That empty path is then looked
            ' up like any other path.
            l_folderPath = GetSetting(l_appTitle, m_section, "MRUFolder" & lCounter, "")
            lRDOFolder = myRDOSession.GetFolderFromPath(l_folderPath)
            ' Nothing here covers two cases: a path the session could not find, and a lookup that
            ' raised an error. In the second case the assignment is skipped and the variable keeps
            ' the Nothing set at the end of the previous pass.
            If lRDOFolder Is Nothing Then
                ' Shifts slots lCounter+1 through 16 down by one. For example, if slot 3 fails,
                ' slot 4 moves to 3, slot 5 to 4, and so on until slot 15 moves to 14. Slot 15 is
                ' then filled from slot 16, which is never written and reads as "", so the last
                ' slot is blanked.
                For iIndex As Integer = lCounter To 15
                    ' The + operator binds tighter than &, so the key is "MRUFolder" followed by
                    ' iIndex+1. For example, the key is "MRUFolder4" when iIndex is 3.
                    l_folderPath = GetSetting(l_appTitle, m_section, "MRUFolder" & iIndex + 1, "")
                    l_entryId = GetSetting(l_appTitle, m_section, "MRUEntryId" & iIndex + 1, "")
                    l_storeId = GetSetting(l_appTitle, m_section, "MRUStoreId" & iIndex + 1, "")

                    SaveSetting(l_appTitle, m_section, "MRUFolder" & iIndex, l_folderPath)
                    SaveSetting(l_appTitle, m_section, "MRUEntryId" & iIndex, l_entryId)
                    SaveSetting(l_appTitle, m_section, "MRUStoreId" & iIndex, l_storeId)
                Next
            End If
            ' Clearing the reference on every pass makes a failed lookup on the next pass read as
            ' Nothing. Without this, the previous slot's folder would linger and the missing slot
            ' would be kept.
            lRDOFolder = Nothing
            lCounter = lCounter - 1
        End While


        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".VerifyMRUList")
    End Sub

    ''' <summary>
    ''' Double-clicking slot 1 makes that stored entry the form's whole selection and confirms it at
    ''' once. m_folderList is replaced with a new Collection holding one CFolder built from the
    ''' slot's three settings, so any earlier selection is discarded. The box is drawn bold and
    ''' m_pickedMRU and m_keepGoing are set, and only then is cmdOk_Click called, so those values
    ''' are already in place when it runs. The fourteen handlers below repeat this for slots 2 to
    ''' 15.
    ''' </summary>
    Private Sub txtMRUFolder1_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder1.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        ' Name comes from the stored path setting, not from the text shown in the box. An unset
        ' slot gives a CFolder whose three fields are all "".
        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder1", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId1", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId1", "")
        m_folderList.Add(CFolder)
        ' Clears any selection the double-click left in the box before the font is changed.
        txtMRUFolder1.SelectionLength = 0
        ' New Font(font, style) builds a bold copy of the current font. This handler never
        ' restores the regular style.
        txtMRUFolder1.Font = New Font(txtMRUFolder1.Font, Drawing.FontStyle.Bold)
        ' Only the local reference is dropped; the CFolder itself remains inside m_folderList.
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        ' Calls the OK handler synchronously, passing cmdOK as the sender as though the button had
        ' been clicked.
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 2 follows the same steps as slot 1, reading the three settings numbered 2 and bolding
    ''' txtMRUFolder2.
    ''' </summary>
    Private Sub txtMRUFolder2_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder2.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder2", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId2", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId2", "")
        m_folderList.Add(CFolder)
        txtMRUFolder2.SelectionLength = 0
        txtMRUFolder2.Font = New Font(txtMRUFolder2.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 3 follows the same steps, reading the settings numbered 3 and bolding txtMRUFolder3.
    ''' </summary>
    Private Sub txtMRUFolder3_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder3.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder3", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId3", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId3", "")
        m_folderList.Add(CFolder)
        txtMRUFolder3.SelectionLength = 0
        txtMRUFolder3.Font = New Font(txtMRUFolder3.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 4 follows the same steps, reading the settings numbered 4 and bolding txtMRUFolder4.
    ''' </summary>
    Private Sub txtMRUFolder4_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder4.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder4", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId4", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId4", "")
        m_folderList.Add(CFolder)
        txtMRUFolder4.SelectionLength = 0
        txtMRUFolder4.Font = New Font(txtMRUFolder4.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 5 follows the same steps, reading the settings numbered 5 and bolding txtMRUFolder5.
    ''' </summary>
    Private Sub txtMRUFolder5_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder5.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder5", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId5", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId5", "")
        m_folderList.Add(CFolder)
        txtMRUFolder5.SelectionLength = 0
        txtMRUFolder5.Font = New Font(txtMRUFolder5.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 6 follows the same steps, reading the settings numbered 6 and bolding txtMRUFolder6.
    ''' </summary>
    Private Sub txtMRUFolder6_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder6.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder6", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId6", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId6", "")
        m_folderList.Add(CFolder)
        txtMRUFolder6.SelectionLength = 0
        txtMRUFolder6.Font = New Font(txtMRUFolder6.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 7 follows the same steps, reading the settings numbered 7 and bolding txtMRUFolder7.
    ''' </summary>
    Private Sub txtMRUFolder7_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder7.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder7", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId7", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId7", "")
        m_folderList.Add(CFolder)
        txtMRUFolder7.SelectionLength = 0
        txtMRUFolder7.Font = New Font(txtMRUFolder7.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 8 follows the same steps, reading the settings numbered 8 and bolding txtMRUFolder8.
    ''' </summary>
    Private Sub txtMRUFolder8_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder8.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder8", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId8", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId8", "")
        m_folderList.Add(CFolder)
        txtMRUFolder8.SelectionLength = 0
        txtMRUFolder8.Font = New Font(txtMRUFolder8.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 9 follows the same steps, reading the settings numbered 9 and bolding txtMRUFolder9.
    ''' </summary>
    Private Sub txtMRUFolder9_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder9.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder9", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId9", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId9", "")
        m_folderList.Add(CFolder)
        txtMRUFolder9.SelectionLength = 0
        txtMRUFolder9.Font = New Font(txtMRUFolder9.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 10 follows the same steps, reading the settings numbered 10 and bolding txtMRUFolder10.
    ''' </summary>
    Private Sub txtMRUFolder10_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder10.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder10", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId10", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId10", "")
        m_folderList.Add(CFolder)
        txtMRUFolder10.SelectionLength = 0
        txtMRUFolder10.Font = New Font(txtMRUFolder10.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 11 follows the same steps, reading the settings numbered 11 and bolding txtMRUFolder11.
    ''' </summary>
    Private Sub txtMRUFolder11_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder11.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder11", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId11", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId11", "")
        m_folderList.Add(CFolder)
        txtMRUFolder11.SelectionLength = 0
        txtMRUFolder11.Font = New Font(txtMRUFolder11.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 12 follows the same steps, reading the settings numbered 12 and bolding txtMRUFolder12.
    ''' </summary>
    Private Sub txtMRUFolder12_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder12.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder12", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId12", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId12", "")
        m_folderList.Add(CFolder)
        txtMRUFolder12.SelectionLength = 0
        txtMRUFolder12.Font = New Font(txtMRUFolder12.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 13 follows the same steps, reading the settings numbered 13 and bolding txtMRUFolder13.
    ''' </summary>
    Private Sub txtMRUFolder13_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder13.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder13", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId13", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId13", "")
        m_folderList.Add(CFolder)
        txtMRUFolder13.SelectionLength = 0
        txtMRUFolder13.Font = New Font(txtMRUFolder13.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 14 follows the same steps, reading the settings numbered 14 and bolding txtMRUFolder14.
    ''' </summary>
    Private Sub txtMRUFolder14_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder14.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder14", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId14", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId14", "")
        m_folderList.Add(CFolder)
        txtMRUFolder14.SelectionLength = 0
        txtMRUFolder14.Font = New Font(txtMRUFolder14.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Slot 15 follows the same steps, reading the settings numbered 15, the last slot that
    ''' VerifyMRUList keeps, and bolding txtMRUFolder15.
    ''' </summary>
    Private Sub txtMRUFolder15_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder15.DoubleClick
        m_folderList = Nothing
        m_folderList = New Collection
        Dim CFolder As New CFolder

        CFolder.Name = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUFolder15", "")
        CFolder.EntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUEntryId15", "")
        CFolder.StoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MRUStoreId15", "")
        m_folderList.Add(CFolder)
        txtMRUFolder15.SelectionLength = 0
        txtMRUFolder15.Font = New Font(txtMRUFolder15.Font, Drawing.FontStyle.Bold)
        CFolder = Nothing
        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' This Validating handler and the fourteen below it have empty bodies, so eventArgs.Cancel
    ''' stays False and focus can always leave a recent-folder box.
    ''' </summary>
    Private Sub txtMRUFolder1_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder1.Validating
    End Sub
    Private Sub txtMRUFolder2_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder2.Validating
    End Sub
    Private Sub txtMRUFolder3_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder3.Validating
    End Sub
    Private Sub txtMRUFolder4_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder4.Validating
    End Sub
    Private Sub txtMRUFolder5_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder5.Validating
    End Sub
    Private Sub txtMRUFolder6_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder6.Validating
    End Sub
    Private Sub txtMRUFolder7_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder7.Validating
    End Sub
    Private Sub txtMRUFolder8_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder8.Validating
    End Sub
    Private Sub txtMRUFolder9_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder9.Validating
    End Sub
    Private Sub txtMRUFolder10_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder10.Validating
    End Sub
    Private Sub txtMRUFolder11_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder11.Validating
    End Sub
    Private Sub txtMRUFolder12_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder12.Validating
    End Sub
    Private Sub txtMRUFolder13_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder13.Validating
    End Sub
    Private Sub txtMRUFolder14_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder14.Validating
    End Sub
    Private Sub txtMRUFolder15_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtMRUFolder15.Validating
    End Sub
    ''' <summary>
    ''' Scrolls each of the fifteen boxes so the end of its text is visible, which helps when a
    ''' folder path is wider than its box. Setting SelectionStart to Len(Text) moves the caret to
    ''' the end of the text, and the TextBox scrolls to follow it.
    ''' </summary>
    Private Sub ShowRights()

        txtMRUFolder1.SelectionLength = 1
        txtMRUFolder1.SelectionStart = Len(txtMRUFolder1.Text)
        txtMRUFolder2.SelectionLength = 1
        txtMRUFolder2.SelectionStart = Len(txtMRUFolder2.Text)
        txtMRUFolder3.SelectionLength = 1
        txtMRUFolder3.SelectionStart = Len(txtMRUFolder3.Text)
        txtMRUFolder4.SelectionLength = 1
        txtMRUFolder4.SelectionStart = Len(txtMRUFolder4.Text)
        txtMRUFolder5.SelectionLength = 1
        txtMRUFolder5.SelectionStart = Len(txtMRUFolder5.Text)
        txtMRUFolder6.SelectionLength = 1
        txtMRUFolder6.SelectionStart = Len(txtMRUFolder6.Text)
        txtMRUFolder7.SelectionLength = 1
        txtMRUFolder7.SelectionStart = Len(txtMRUFolder7.Text)
        txtMRUFolder8.SelectionLength = 1
        txtMRUFolder8.SelectionStart = Len(txtMRUFolder8.Text)
        txtMRUFolder9.SelectionLength = 1
        txtMRUFolder9.SelectionStart = Len(txtMRUFolder9.Text)
        txtMRUFolder10.SelectionLength = 1
        txtMRUFolder10.SelectionStart = Len(txtMRUFolder10.Text)
        txtMRUFolder11.SelectionLength = 1
        txtMRUFolder11.SelectionStart = Len(txtMRUFolder11.Text)
        txtMRUFolder12.SelectionLength = 1
        txtMRUFolder12.SelectionStart = Len(txtMRUFolder12.Text)
        txtMRUFolder13.SelectionLength = 1
        txtMRUFolder13.SelectionStart = Len(txtMRUFolder13.Text)
        txtMRUFolder14.SelectionLength = 1
        txtMRUFolder14.SelectionStart = Len(txtMRUFolder14.Text)
        txtMRUFolder15.SelectionLength = 1
        txtMRUFolder15.SelectionStart = Len(txtMRUFolder15.Text)

        ' DoEvents lets the boxes repaint with the new caret positions. Afterwards only
        ' SelectionLength is cleared, so SelectionStart stays where it was and no text remains
        ' highlighted.
        System.Windows.Forms.Application.DoEvents()

        txtMRUFolder1.SelectionLength = 0
        txtMRUFolder2.SelectionLength = 0
        txtMRUFolder3.SelectionLength = 0
        txtMRUFolder4.SelectionLength = 0
        txtMRUFolder5.SelectionLength = 0
        txtMRUFolder6.SelectionLength = 0
        txtMRUFolder7.SelectionLength = 0
        txtMRUFolder8.SelectionLength = 0
        txtMRUFolder9.SelectionLength = 0
        txtMRUFolder10.SelectionLength = 0
        txtMRUFolder11.SelectionLength = 0
        txtMRUFolder12.SelectionLength = 0
        txtMRUFolder13.SelectionLength = 0
        txtMRUFolder14.SelectionLength = 0
        txtMRUFolder15.SelectionLength = 0
    End Sub
    ''' <summary>
    ''' Works like ShowRights in the other direction, bringing the start of each text back toward
    ''' view. SelectionStart is zero-based, so 1 puts the caret just after the first character
    ''' rather than before it.
    ''' </summary>
    Private Sub ShowLefts()

        txtMRUFolder1.SelectionLength = 1
        txtMRUFolder1.SelectionStart = 1
        txtMRUFolder2.SelectionLength = 1
        txtMRUFolder2.SelectionStart = 1
        txtMRUFolder3.SelectionLength = 1
        txtMRUFolder3.SelectionStart = 1
        txtMRUFolder4.SelectionLength = 1
        txtMRUFolder4.SelectionStart = 1
        txtMRUFolder5.SelectionLength = 1
        txtMRUFolder5.SelectionStart = 1
        txtMRUFolder6.SelectionLength = 1
        txtMRUFolder6.SelectionStart = 1
        txtMRUFolder7.SelectionLength = 1
        txtMRUFolder7.SelectionStart = 1
        txtMRUFolder8.SelectionLength = 1
        txtMRUFolder8.SelectionStart = 1
        txtMRUFolder9.SelectionLength = 1
        txtMRUFolder9.SelectionStart = 1
        txtMRUFolder10.SelectionLength = 1
        txtMRUFolder10.SelectionStart = 1
        txtMRUFolder11.SelectionLength = 1
        txtMRUFolder11.SelectionStart = 1
        txtMRUFolder12.SelectionLength = 1
        txtMRUFolder12.SelectionStart = 1
        txtMRUFolder13.SelectionLength = 1
        txtMRUFolder13.SelectionStart = 1
        txtMRUFolder14.SelectionLength = 1
        txtMRUFolder14.SelectionStart = 1
        txtMRUFolder15.SelectionLength = 1
        txtMRUFolder15.SelectionStart = 1

        ' Pauses and then clears the selections, in the same way as ShowRights.
        System.Windows.Forms.Application.DoEvents()

        txtMRUFolder1.SelectionLength = 0
        txtMRUFolder2.SelectionLength = 0
        txtMRUFolder3.SelectionLength = 0
        txtMRUFolder4.SelectionLength = 0
        txtMRUFolder5.SelectionLength = 0
        txtMRUFolder6.SelectionLength = 0
        txtMRUFolder7.SelectionLength = 0
        txtMRUFolder8.SelectionLength = 0
        txtMRUFolder9.SelectionLength = 0
        txtMRUFolder10.SelectionLength = 0
        txtMRUFolder11.SelectionLength = 0
        txtMRUFolder12.SelectionLength = 0
        txtMRUFolder13.SelectionLength = 0
        txtMRUFolder14.SelectionLength = 0
        txtMRUFolder15.SelectionLength = 0
    End Sub

    ''' <summary>
    ''' Reloads through LoadFolderList and returns its result unchanged. It then writes 0 to the
    ''' LoadRefreshWanted setting whether or not the load succeeded, so the setting is reset after
    ''' every reload attempt. SaveSetting stores the value as the string "0".
    ''' </summary>
    Public Function ReloadFolderList() As Boolean
        ReloadFolderList = LoadFolderList()
        SaveSetting(YSUtil_GetAppTitle(), m_section, "LoadRefreshWanted", 0)
    End Function
End Class
