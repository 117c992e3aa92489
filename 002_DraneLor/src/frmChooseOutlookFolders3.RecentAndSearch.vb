' Lets the user pick Outlook folders from two sources: fifteen recent-folder text boxes, whose
' entries are kept as numbered MRUFolder, MRUEntryId and MRUStoreId settings, and a search list
' filled from a MyFolderList.xml recordset. VerifyMRUList checks each saved recent path against
' the Redemption session and closes the gaps left by paths that no longer resolve. Double-clicking
' a recent box rebuilds m_folderList with the matching CFolder, sets m_pickedMRU, clears
' m_keepGoing and hands off to cmdOk_Click, while double-clicking a search result goes to
' cmdOk_Click directly. LoadFolderList fills m_recordset and the list box, and
' txtSearchFor_TextChanged filters that same recordset, so the list must be loaded before
' searching does anything. ShowRights and ShowLefts scroll the recent boxes to the end or the
' start of their text.
Partial Public Class frmChooseOutlookFolders3
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Walks the recent slots from 15 down to 1 and, for each saved path the Redemption session
    ''' cannot resolve, shifts every later slot up by one. Going downward means the entries moved
    ''' into a slot have already been checked. For example, if slot 3 fails, slots 4 to 15 move to 3
    ''' to 14, and slot 15 takes the values read for key 16, which come back as the empty default
    ''' because no code here saves a slot above 15.
    ''' </summary>
    Private Sub VerifyMRUList()
        ' Any failing call, including the folder lookup, carries on with the next statement, so a
        ' lookup that throws leaves tmpFolder as Nothing and the slot is treated as missing.
        On Error Resume Next
        Dim app_title As String
        Dim MRUNumber As Integer
        Dim FolderPath As String
        Dim EntryId As String
        Dim StoreId As String
        Dim tmpFolder As Redemption.RDOFolder
        Dim i As Integer

        app_title = CYSUtil.YSUtil_GetAppTitle()

        ' Fifteen is the number of recent-folder boxes and also the top of the shifting loop
        ' below.
        MRUNumber = 15


        Do While MRUNumber >= 1

            ' An unset slot reads as the empty string, which goes to the lookup like any other
            ' path.
            FolderPath = GetSetting(app_title, m_section, "MRUFolder" & MRUNumber, "")

            tmpFolder = m_rdoSession.GetFolderFromPath(FolderPath)
            If tmpFolder Is Nothing Then
                ' Copies slot i+1 into slot i for path, entry ID and store ID together, so the
                ' three keys of a slot move as one and keep describing the same folder.
                For i = MRUNumber To 15
                    FolderPath = GetSetting(app_title, m_section, "MRUFolder" & i + 1, "")
                    EntryId = GetSetting(app_title, m_section, "MRUEntryId" & i + 1, "")
                    StoreId = GetSetting(app_title, m_section, "MRUStoreId" & i + 1, "")
                    SaveSetting(app_title, m_section, "MRUFolder" & i, FolderPath)
                    SaveSetting(app_title, m_section, "MRUEntryId" & i, EntryId)
                    SaveSetting(app_title, m_section, "MRUStoreId" & i, StoreId)
                Next
            End If

            ' Clearing tmpFolder matters under Resume Next: if the next lookup throws, its
            ' assignment is skipped, and a folder left over from this pass would make a missing
            ' slot look valid.
            tmpFolder = Nothing
            MRUNumber = MRUNumber - 1
        Loop

        Exit Sub

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".VerifyMRUList")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Picks recent slot 1. Slot N reads Item(N - 1) of the freshly loaded folder collection, so
    ''' that collection's order has to match the order of the recent-folder boxes.
    ''' </summary>
    Private Sub txtMRUFolder1_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder1.DoubleClick

        ' m_folderList is replaced rather than added to, so after a recent pick it holds only this
        ' one folder and the Add below cannot meet an existing key.
        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        ' A new CFolders is created and loaded on each double-click, not kept on the form between
        ' picks.
        Folders.Load("")
        tmpFolder = Folders.Item(0)

        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        ' The key joins entry ID and store ID with a colon; an EntryId of E1 and a StoreId of S1
        ' give the key E1:S1.
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)

        Folders = Nothing

        ' Clearing the selection and bolding the text marks the picked slot before the OK handling
        ' runs.
        Me.txtMRUFolder1.SelectionLength = 0
        Me.txtMRUFolder1.Font = New Font(Me.txtMRUFolder1.Font, FontStyle.Bold)

        tmpFolder = Nothing

        ' Both flags are set before cmdOk_Click is called, so they are already in place while it
        ' runs.
        m_pickedMRU = True
        m_keepGoing = False
        WriteToLog("Calling Click_OK", MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        ' The form itself is passed as sender here, whereas slots 2 to 15 pass cmdOK.
        cmdOk_Click(Me, New System.EventArgs())

    End Sub

    ''' <summary>
    ''' Same steps as slot 1, reading Item(1), without the log line written before the call to
    ''' cmdOk_Click.
    ''' </summary>
    Private Sub txtMRUFolder2_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder2.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(1)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder2.SelectionLength = 0
        Me.txtMRUFolder2.Font = New Font(Me.txtMRUFolder2.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 3 reads Item(2); the rest matches slot 2, including cmdOK as sender.
    ''' </summary>
    Private Sub txtMRUFolder3_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder3.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(2)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder3.SelectionLength = 0
        Me.txtMRUFolder3.Font = New Font(Me.txtMRUFolder3.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 4 reads Item(3) and otherwise follows the same steps as the other slots.
    ''' </summary>
    Private Sub txtMRUFolder4_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder4.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(3)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder4.SelectionLength = 0
        Me.txtMRUFolder4.Font = New Font(Me.txtMRUFolder4.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 5 reads Item(4); the box's font becomes bold to mark the pick.
    ''' </summary>
    Private Sub txtMRUFolder5_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder5.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(4)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder5.SelectionLength = 0
        Me.txtMRUFolder5.Font = New Font(Me.txtMRUFolder5.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 6 reads Item(5) before handing over to cmdOk_Click.
    ''' </summary>
    Private Sub txtMRUFolder6_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder6.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(5)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder6.SelectionLength = 0
        Me.txtMRUFolder6.Font = New Font(Me.txtMRUFolder6.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 7 reads Item(6); m_folderList again ends up holding this single folder.
    ''' </summary>
    Private Sub txtMRUFolder7_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder7.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(6)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder7.SelectionLength = 0
        Me.txtMRUFolder7.Font = New Font(Me.txtMRUFolder7.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 8 reads Item(7) and sets the same two flags before the OK call.
    ''' </summary>
    Private Sub txtMRUFolder8_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder8.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(7)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder8.SelectionLength = 0
        Me.txtMRUFolder8.Font = New Font(Me.txtMRUFolder8.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 9 reads Item(8) from a freshly loaded collection.
    ''' </summary>
    Private Sub txtMRUFolder9_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder9.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(8)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder9.SelectionLength = 0
        Me.txtMRUFolder9.Font = New Font(Me.txtMRUFolder9.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 10 reads Item(9); the key format is the same EntryId:StoreId as in every slot.
    ''' </summary>
    Private Sub txtMRUFolder10_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder10.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(9)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder10.SelectionLength = 0
        Me.txtMRUFolder10.Font = New Font(Me.txtMRUFolder10.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 11 reads Item(10) and follows the shared pattern.
    ''' </summary>
    Private Sub txtMRUFolder11_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder11.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(10)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder11.SelectionLength = 0
        Me.txtMRUFolder11.Font = New Font(Me.txtMRUFolder11.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 12 reads Item(11) and then hands over to cmdOk_Click.
    ''' </summary>
    Private Sub txtMRUFolder12_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder12.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(11)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder12.SelectionLength = 0
        Me.txtMRUFolder12.Font = New Font(Me.txtMRUFolder12.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 13 reads Item(12); the selection is cleared before the bold font is applied.
    ''' </summary>
    Private Sub txtMRUFolder13_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder13.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(12)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder13.SelectionLength = 0
        Me.txtMRUFolder13.Font = New Font(Me.txtMRUFolder13.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 14 reads Item(13) with the same steps.
    ''' </summary>
    Private Sub txtMRUFolder14_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder14.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(13)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder14.SelectionLength = 0
        Me.txtMRUFolder14.Font = New Font(Me.txtMRUFolder14.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Slot 15 reads Item(14), the last index used by the recent boxes, matching the fifteen slots
    ''' VerifyMRUList checks.
    ''' </summary>
    Private Sub txtMRUFolder15_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMRUFolder15.DoubleClick

        m_folderList = Nothing
        m_folderList = New Generic.Dictionary(Of String, CFolder)

        Dim tmpFolder As New CFolder
        Dim Folders As New CFolders

        Folders.Load("")
        tmpFolder = Folders.Item(14)
        WriteToLog("Selecting folder " & tmpFolder.Name, MsgBoxStyle.OkOnly, m_section & ".frmChoosefolders3.Doubleclick")
        m_folderList.Add(tmpFolder.EntryId & ":" & tmpFolder.StoreId, tmpFolder)
        Folders = Nothing

        Me.txtMRUFolder15.SelectionLength = 0
        Me.txtMRUFolder15.Font = New Font(Me.txtMRUFolder15.Font, FontStyle.Bold)

        tmpFolder = Nothing

        m_pickedMRU = True
        m_keepGoing = False
        cmdOk_Click(Me.cmdOK, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Scrolls each recent box so that the end of its path is in view: the caret goes to the end of
    ''' the text, DoEvents lets the boxes repaint in that position, and only then are the selections
    ''' cleared.
    ''' </summary>
    Private Sub ShowRights()
        txtMRUFolder1.SelectionLength = 1
        ' Len of an empty box is 0, which leaves the caret at the start.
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

        ' Pending window messages, including repaints, are processed here while each caret still
        ' sits at the end of its text.
        System.Windows.Forms.Application.DoEvents()

        ' Setting the length to 0 removes the highlighted character and leaves the caret where it
        ' was placed.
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
    ''' Counterpart of ShowRights that puts the caret at index 1, just after the first character, so
    ''' the beginning of a long path is in view; DoEvents again runs before the selections are
    ''' cleared.
    ''' </summary>
    Private Sub ShowLefts()
        txtMRUFolder1.SelectionLength = 1
        ' Index 1 is the second character; TextBox keeps the selection start within the text
        ' length, so a short box is not a problem.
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
    ''' Reloads the search list and then stores 0 under LoadRefreshWanted, whether or not the load
    ''' succeeded; the return value is LoadFolderList's, True on success and False after an error.
    ''' </summary>
    Public Function ReloadFolderList() As Boolean

        ReloadFolderList = LoadFolderList()

        ' The setting is written under the application title and m_section, the same place the
        ' recent-folder slots are kept.
        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "LoadRefreshWanted", 0)
    End Function

    ''' <summary>
    ''' Also returns True when the file does not exist; then m_recordset stays Nothing,
    ''' lstSearchResults keeps its previous items, and searching does nothing until a later load
    ''' finds the file.
    ''' </summary>
    Private Function LoadFolderList() As Boolean
        '----------------------------------------------------------------------------------------------------
        ' This function will load the SBS Folder List from the MyFolderlist XML file into the listbox.
        '----------------------------------------------------------------------------------------------------
        On Error GoTo ErrHandler
        Dim i As Integer
        ' iLine records how far the load got. The error message reports it as the "line", so keep
        ' the values distinct when adding steps.
        Dim iLine As Integer
        Dim folderPath As String

        iLine = 2

        ' The previous recordset is closed before its reference is dropped, so each reload starts
        ' from a new open.
        If Not m_recordset Is Nothing Then
            m_recordset.Close()
        End If

        m_recordset = Nothing
        iLine = 4

        ' The file is looked for in the application data folder; without it no recordset is
        ' created.
        If My.Computer.FileSystem.FileExists(CYSUtil.YSUtil_GetAppDataFolder(False) & "\MyFolderList.xml") Then

            'Create the recordset:
            m_recordset = New ADODB.Recordset

            'Open the Recordset with the current database:
            With m_recordset
                ' The MSPersist provider reads a recordset saved as XML; the static, read-only
                ' cursor gives a usable RecordCount and allows the MoveLast and MoveFirst below.
                .Open(CYSUtil.YSUtil_GetAppDataFolder(False) & "\MyFolderList.xml", "Provider=MSPersist;", ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, -1)
                iLine = 6
                ' Moving to the end and back leaves the cursor on the first record for the loop
                ' below, which walks RecordCount rows with MoveNext. An empty list has no record
                ' to move to.
                If .RecordCount > 0 Then
                    .MoveLast()
                    .MoveFirst()
                End If
                iLine = 8

                'Fill the listbox with the data from the recordset:
                lstSearchResults.Items.Clear()

                ' RecordCount is read once when the loop starts; each pass adds one row and moves
                ' on, so for an empty file the loop does not run and the list stays cleared.
                For i = 1 To .RecordCount
                    iLine = 10
                    'Correct single quote problem:
                    folderPath = "" & .Fields("FolderPath").Value
                    ' Stored paths carry a single quote as the literal text Chr$(39) and an
                    ' ampersand as &amp;. Both are turned back here for display. For example, a
                    ' stored Tom&amp;Jerry shows as Tom&Jerry.
                    folderPath = Replace(folderPath, "Chr$(" & 39 & ")", "'")
                    'To handle Froogle (140)
                    folderPath = Replace(folderPath, "&amp;", "&")

                    iLine = 12
                    ' Only the decoded FolderPath is shown; the other fields stay in m_recordset
                    ' for the search filter.
                    lstSearchResults.Items.Add(folderPath)
                    iLine = 14
                    .MoveNext()
                Next
            End With
        End If

        ' Reached only when no error occurred; the ErrHandler path leaves the result at False.
        LoadFolderList = True

        Exit Function
ErrHandler:
        ' iLine names the last step reached, for example 10 when reading a row's FolderPath
        ' failed.
        YSUtil_MsgBox("Error occurred at line " & iLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".LoadFolderList")
        ' A recordset whose Open failed was never opened. It is dropped, as closing it would fail
        ' the next load.
        If iLine = 4 Then m_recordset = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Passes the list box as sender and leaves m_pickedMRU and m_folderList unchanged, unlike the
    ''' recent-box double-clicks.
    ''' </summary>
    Private Sub lstSearchResults_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstSearchResults.DoubleClick
        cmdOk_Click(lstSearchResults, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Runs on every keystroke and refills lstSearchResults from m_recordset, filtered by the typed
    ''' text, or unfiltered when the box is empty.
    ''' </summary>
    Private Sub txtSearchFor_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtSearchFor.TextChanged
        '----------------------------------------------------------------------------------------------------
        ' This function will search for any text matches that have been entered in the SEARCH box.
        ' It will also display those results in the resulting box.
        '----------------------------------------------------------------------------------------------------
        On Error GoTo ErrHandler
        Dim i As Integer
        Dim wk As String

        ' Without a loaded folder list there is no recordset to search.
        If m_recordset Is Nothing Then Exit Sub
        With m_recordset
            If Me.txtSearchFor.Text <> "" Then
                'Resolve single quote problem:
                wk = txtSearchFor.Text
                ' The search text is encoded the same way the stored values are. Typing O'Brien
                ' then matches a stored OChr$(39)Brien, typing A&B matches A&amp;B, and no raw
                ' quote reaches the filter string.
                wk = Replace(wk, "'", "Chr$(" & 39 & ")")
                'Resolve & character problem:
                wk = Replace(wk, "&", "&amp;")

                ' The asterisk wildcards on both sides make a contains match on FullName, while
                ' the list shows FolderPath; typing box gives FullName LIKE '*box*'.
                .Filter = "FullName LIKE '*" & wk & "*'"
            Else
                ' An empty filter brings back every row of the recordset.
                .Filter = ""
            End If

            'Clear the listbox:
            lstSearchResults.Items.Clear()

            'Fill the listbox with the contents of the recordset:
            For i = 1 To .RecordCount
                ' Setting Filter makes the first visible row current, and RecordCount then counts
                ' only the filtered rows, so this loop walks just the matches from the top without
                ' a MoveFirst.
                wk = "" & .Fields("FolderPath").Value
                'Correct single quote problem:
                wk = Replace(wk, "Chr$(" & 39 & ")", "'")
                'To handle Froogle (140)
                wk = Replace(wk, "&amp;", "&")
                ' Decoded the same way as in LoadFolderList, so filtered and unfiltered lists show
                ' paths in the same form.
                lstSearchResults.Items.Add(wk)
                .MoveNext()
            Next
        End With

        Exit Sub
ErrHandler:
        ' On error the list keeps whatever rows were added before the failure.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".txtSearchFor_Change")
    End Sub
End Class
