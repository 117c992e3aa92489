' Adds two folder actions to the chooser form: creating a subfolder under the tree node held in
' m_node, and picking folders through a native dialog into m_folderList. Both bind a Redemption
' RDO session to the MAPI session behind m_nameSpace, so RDO objects and the Outlook namespace see
' the same profile. Tree nodes follow one convention in both directions: the node Name holds the
' folder entry ID and the Tag holds the store ID. Failures jump to a ProcError label that reports
' the error in a message box titled with m_section.
Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class frmChooseOutlookFolders4
    Inherits System.Windows.Forms.Form

    Private Sub cmdNewFolder_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles cmdNewFolder.Click
        On Error GoTo ProcError
        ' iLineNo records the last stage reached (2, 4, 6, 8, 10 or 12), and the error handler
        ' reports it.
        Dim iLineNo As Integer = 2
        Dim cUserFolder As CFolder
        Dim mySession As Redemption.RDOSession
        Dim mainFolder As Redemption.RDOFolder
        Dim newFolder As Redemption.RDOFolder
        Dim frm As frmNewOutlookFolder
        Dim newEntryId As String
        Dim sFolderImg As String
        Dim nodeNewFolder As TreeNode = Nothing
        Dim newFolderName As String
        Dim dlgRes As DialogResult
        Dim supportHead As String
        Dim supportText As String
        Dim wrkString As String

        ' With no node held, localized help texts 228 and 229 are shown and nothing is created.
        If (m_node Is Nothing) Then
            supportText = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 228)
            supportHead = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 229)

            MsgBox(supportText, MsgBoxStyle.OkOnly, supportHead)
            Exit Sub
        End If

        ' A held node that is no longer selected is also refused, with text 230.
        If (m_node.IsSelected = False) Then
            supportText = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 230)
            supportHead = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 229)
            MsgBox(supportText, MsgBoxStyle.OkOnly, supportHead)
            Exit Sub
        End If

        ' Expanding first lets the child added later appear under an open parent.
        m_node.Expand()

        cUserFolder = New CFolder
        cUserFolder.Name = m_node.Text
        ' Reads the node back through the key convention: Name is the entry ID and Tag is the
        ' store ID.
        cUserFolder.EntryId = m_node.Name
        cUserFolder.StoreId = CStr(m_node.Tag)
        iLineNo = 4

        mySession = CType(CreateObject("SSOutlook.SSRDOSession"), Redemption.RDOSession)
        ' Sharing MAPIOBJECT makes the RDO session reuse the namespace's existing logon.
        mySession.MAPIOBJECT = m_nameSpace.MAPIOBJECT

        ' If the folder cannot be resolved, everything below is skipped without any message.
        mainFolder = GetRDOFolder(mySession, cUserFolder.EntryId, cUserFolder.StoreId, "")

        If Not (mainFolder Is Nothing) Then

            frm = New frmNewOutlookFolder
            ' The dialog label comes from the parent's default item type; unmatched types fall
            ' back to string 234, the same label used for mail folders.
            If (mainFolder.DefaultItemType = Outlook.OlItemType.olAppointmentItem) Then
                frm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 231)

            ElseIf (mainFolder.DefaultItemType = Outlook.OlItemType.olContactItem) Then
                frm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 232)

            ElseIf (mainFolder.DefaultItemType = Outlook.OlItemType.olJournalItem) Then
                frm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 233)

            ElseIf (mainFolder.DefaultItemType = Outlook.OlItemType.olMailItem) Then
                frm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 234)

            ElseIf (mainFolder.DefaultItemType = Outlook.OlItemType.olNoteItem) Then
                frm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 235)

            ElseIf (mainFolder.DefaultItemType = Outlook.OlItemType.olPostItem) Then
                frm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 236)

            ElseIf (mainFolder.DefaultItemType = Outlook.OlItemType.olTaskItem) Then
                frm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 237)

            Else
                frm.FolderTypeName = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 234)
            End If

            frm.LangStrings = m_langStrings
            frm.FolderParentName = mainFolder.Name
            dlgRes = frm.ShowDialog
            ' Any result other than OK skips creation, but the dialog is still disposed.
            If (dlgRes = Windows.Forms.DialogResult.OK) Then

                newFolderName = frm.NewOutlookFolderName
                wrkString = "New Folder Name to add: " & newFolderName
                WriteToLog(wrkString, MsgBoxStyle.OkOnly, "NewFolder")
                ' An empty name is logged but creates nothing.
                If (newFolderName <> "") Then

                    iLineNo = 6
                    ' The folder is created in the store here; if this fails, the handler reports
                    ' stage 6 and the tree is left untouched.
                    newFolder = mainFolder.Folders.Add(newFolderName)

                    newEntryId = newFolder.EntryID

                    iLineNo = 8
                    sFolderImg = GetFolderImage(newFolder)
                    ' The new node is keyed by the new entry ID and shows the name the store
                    ' returned, with the image key from GetFolderImage.
                    nodeNewFolder = m_node.Nodes.Add(newEntryId, newFolder.Name, sFolderImg)
                    nodeNewFolder.Tag = newFolder.StoreID

                    iLineNo = 10
                    ' The new node is selected and scrolled into view only when the first tab is
                    ' active.
                    If (vsIndexTab1.SelectedIndex = 0) Then
                        TreeView1.SelectedNode = nodeNewFolder
                        nodeNewFolder.EnsureVisible()
                        TreeView1.Focus()
                        TreeView1.Refresh()
                    End If

                    nodeNewFolder = Nothing

                    newFolder = Nothing
                    iLineNo = 12

                    WriteToLog("New folder created", MsgBoxStyle.OkOnly, "NewFolder")
                End If
            End If
            frm.Dispose()
        End If

        mainFolder = Nothing

        cUserFolder = Nothing
        mySession = Nothing
        Exit Sub

ProcError:
        wrkString = "Error occurred at line " & CStr(iLineNo) & ".  Reason: " & Err.Description
        YSUtil_MsgBox(wrkString, MsgBoxResult.Ok, m_section & ".NewFolder")
    End Sub

    ''' <summary>
    ''' Returns True only after the user confirms and m_folderList has been rebuilt; cancelling
    ''' returns the default False and leaves the list unchanged.
    ''' </summary>
    Private Function NativePickFolder() As Boolean
        On Error GoTo ProcError
        Dim folder As CFolder
        Dim mySession As Redemption.RDOSession
        Dim selectFolderDlg As Redemption.RDOSelectFoldersDialog
        Dim retFolder As Redemption.RDOFolder2
        Dim iFolders As Integer
        Dim sEntry As String
        Dim wrkString As String
        Dim pickedFolder As Outlook.MAPIFolder
        Dim i As Integer

        If (m_singleFolderOnly = True) Then
            ' In single-folder mode Outlook's own picker is used, and it yields Nothing on cancel.
            pickedFolder = m_nameSpace.PickFolder()
            If (pickedFolder IsNot Nothing) Then

                ' The list is replaced only once a folder has been chosen, so it then holds
                ' exactly that one folder.
                m_folderList = Nothing
                m_folderList = New Collection

                folder = New CFolder
                folder.Name = pickedFolder.Name
                folder.EntryId = pickedFolder.EntryID
                folder.StoreId = pickedFolder.StoreID
                m_folderList.Add(folder)
                folder = Nothing
                NativePickFolder = True
            End If
        Else
            mySession = CType(CreateObject("SSOutlook.SSRDOSession"), Redemption.RDOSession)
            mySession.MAPIOBJECT = m_nameSpace.MAPIOBJECT

            selectFolderDlg = mySession.GetSelectFoldersDialog()
            ' Multi-select mode also offers resizing, a new-folder button, and parent and public
            ' folders.
            selectFolderDlg.AllowMultipleSelection = True
            selectFolderDlg.AllowSizing = True

            selectFolderDlg.Caption = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 218)
            selectFolderDlg.LabelCaption = m_mainLabel
            selectFolderDlg.NewCaption = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 222)
            selectFolderDlg.ShowNewButton = True
            selectFolderDlg.ShowParentFolders = True
            selectFolderDlg.ShowPublicFolders = True
            ' Display returns True only on confirmation, so a cancel keeps the previous
            ' m_folderList.
            If (selectFolderDlg.Display() = True) Then
                m_folderList = Nothing
                m_folderList = New Collection

                iFolders = selectFolderDlg.SelectedEntryIds.Count
                ' SelectedEntryIds is read 1-based. Each ID is resolved without a store ID, and
                ' IDs that resolve to Nothing are skipped, so the list can end up shorter than the
                ' selection, or even empty, while the function still returns True.
                For i = 1 To iFolders
                    sEntry = selectFolderDlg.SelectedEntryIds.Item(i)
                    retFolder = CType(mySession.GetFolderFromID(sEntry), Redemption.RDOFolder2)
                    If (retFolder IsNot Nothing) Then
                        folder = New CFolder
                        folder.Name = retFolder.Name
                        folder.EntryId = retFolder.EntryID
                        folder.StoreId = retFolder.StoreID
                        m_folderList.Add(folder)
                        folder = Nothing
                    End If
                    retFolder = Nothing
                Next i
                NativePickFolder = True
            End If

            selectFolderDlg = Nothing
            mySession = Nothing
        End If

        Exit Function
ProcError:
        ' Unlike the new-folder handler, this message carries no stage number.
        wrkString = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(wrkString, MsgBoxResult.Ok, m_section & ".NativePickFolder")
        Exit Function
    End Function

End Class
