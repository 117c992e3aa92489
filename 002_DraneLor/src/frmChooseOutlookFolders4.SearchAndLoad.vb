' Fills a search list from a folder list saved as XML and filters that list as the user types.
' LoadFolderList opens the file into the shared m_recordset, and txtSearchFor_TextChanged then
' filters that recordset, so LoadFolderList must run first; until it succeeds, typing does
' nothing. Both routines decode stored paths the same way before showing them, and double-clicking
' an entry acts like OK. GetRDOFolder finds a folder through Redemption by path first, then by
' entry ID.
Partial Public Class frmChooseOutlookFolders4
    Inherits System.Windows.Forms.Form

    Private Function LoadFolderList() As Boolean
        On Error GoTo ERROR_HANDLER
        Dim SQL As String
        Dim i As Integer
        Dim strFolder As String
        Dim iLine As Integer
        ' iLine records progress, and the error handler reports it to show which step failed.
        iLine = 2
        ' A recordset from an earlier load is closed first so that reloading does not leave it
        ' open.
        If Not m_recordset Is Nothing Then
            m_recordset.Close()
        End If
        m_recordset = Nothing

        iLine = 4
        If My.Computer.FileSystem.FileExists(CYSUtil.YSUtil_GetAppDataFolder(False) & "\MyFolderList.xml") Then
            m_recordset = New ADODB.Recordset
            ' Opens a static, read-only cursor over the saved file; if the file is missing,
            ' m_recordset stays Nothing and the list is left as it was.
            m_recordset.Open(CYSUtil.YSUtil_GetAppDataFolder(False) & "\MyFolderList.xml", "Provider=MSPersist;", ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
            iLine = 6
            ' An empty list has no record to move to.
            If m_recordset.RecordCount > 0 Then
                m_recordset.MoveLast()
                m_recordset.MoveFirst()
            End If
            iLine = 8
            lstSearchResults.Items.Clear()
            For i = 1 To m_recordset.RecordCount()
                iLine = 10
                strFolder = m_recordset.Fields("FolderPath").Value
                ' Stored paths hold apostrophes as the literal text "Chr$(39)" and ampersands as
                ' "&amp;". This turns them back for display, so "BobChr$(39)s &amp; Co" shows as
                ' "Bob's & Co".
                strFolder = Replace(strFolder, "Chr$(" & 39 & ")", "'")
                strFolder = Replace(strFolder, "&amp;", "&")
                iLine = 12
                lstSearchResults.Items.Add(strFolder)
                iLine = 14
                m_recordset.MoveNext()
            Next
        End If

        ' Success returns here, so the handler below runs only after an error.
        Return True
ERROR_HANDLER:
        YSUtil_MsgBox("Error occurred at line " & iLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".LoadFolderList")
        ' A recordset whose Open failed was never opened. It is dropped, as closing it would fail
        ' the next load.
        If iLine = 4 Then m_recordset = Nothing
        Return False
    End Function

    Private Sub lstSearchResults_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstSearchResults.DoubleClick
        ' A double-click is handled as OK, with the list passed as the sender.
        cmdOk_Click(lstSearchResults, New System.EventArgs())
    End Sub

    Private Sub txtSearchFor_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtSearchFor.TextChanged
        On Error GoTo ERROR_HANDLER
        If m_recordset Is Nothing Then Exit Sub
        With m_recordset
            Dim i As Integer
            Dim strFname As String
            If txtSearchFor.Text <> "" Then
                strFname = txtSearchFor.Text
                ' Search text is encoded the way stored paths are, so "Bob's" becomes
                ' "BobChr$(39)s"; this matches the data and keeps the apostrophe from closing the
                ' quoted Filter literal.
                strFname = Replace(strFname, "'", "Chr$(" & 39 & ")")
                strFname = Replace(strFname, "&", "&amp;")
                ' Matches the text anywhere in FullName, while the list shows FolderPath.
                .Filter = "FullName LIKE '*" & strFname & "*'"
            Else
                ' Empty text clears the filter, so every record is listed again.
                .Filter = ""
            End If
            lstSearchResults.Items.Clear()
            Dim strFolder As String
            ' Setting Filter puts the cursor on the first matching record, so the loop needs no
            ' MoveFirst.
            For i = 1 To .RecordCount
                strFolder = .Fields("FolderPath").Value
                strFolder = Replace(strFolder, "Chr$(" & 39 & ")", "'")
                strFolder = Replace(strFolder, "&amp;", "&")
                lstSearchResults.Items.Add(strFolder)
                .MoveNext()
            Next
        End With
        Exit Sub
ERROR_HANDLER:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".txtSearchFor_Change")
    End Sub

    Public Function GetRDOFolder(ByRef myRDOSession As Redemption.RDOSession, ByRef EntryId As String, ByRef StoreId As String, Optional ByRef fullPath As String = "") As Redemption.RDOFolder
        ' Under Resume Next a failed lookup leaves rdoFolder as Nothing, so each fallback runs in
        ' turn, and Nothing is returned if all of them fail.
        On Error Resume Next
        Dim rdoFolder As Redemption.RDOFolder
        rdoFolder = Nothing
        ' The path lookup comes first; for example, "Mailbox\Inbox" is tried as "\\Mailbox\Inbox".
        If fullPath <> "" Then
            rdoFolder = myRDOSession.GetFolderFromPath("\\" & fullPath)
        End If
        If rdoFolder Is Nothing Then
            rdoFolder = myRDOSession.GetFolderFromID(EntryId)
            If rdoFolder Is Nothing Then
                ' Tries again with the store ID when the entry ID alone found no folder.
                rdoFolder = myRDOSession.GetFolderFromID(EntryId, StoreId)
            End If
            Err.Clear()
        End If
        Return rdoFolder
    End Function

    Private Sub WriteToLog(ByRef msg As String, ByRef btns As MsgBoxStyle, ByRef functionName As String)
        Dim myLog As CLog
        ' A new logger is created on each call and writes msg under this form's section and the
        ' given function name.
        myLog = New CLog
        myLog.SaveMessage(m_section, functionName, msg, False)
        myLog = Nothing
    End Sub

    Private Sub frmChooseOutlookFolders4_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Choose Outlook Folder(s)"
        ' Removes the second tab page, then selects and bolds the first.
        vsIndexTab1.TabPages.RemoveAt(1)
        vsIndexTab1.SelectedIndex = 0
        vsIndexTab1.SelectedTabBold = True
    End Sub

    Public WithEvents chkShowRights As System.Windows.Forms.CheckBox
    Public WithEvents Picture1 As System.Windows.Forms.Panel
End Class
