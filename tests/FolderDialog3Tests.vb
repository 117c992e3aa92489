Imports System.Reflection
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports DraneLor

' frmChooseOutlookFolders3 opened as the program opens it, through PickOutlookFolders1, over the stores
' that FolderDialogTests builds, and driven while it is shown.
Public Class FolderDialog3Tests
    Implements IDisposable

    ''' <summary>
    ''' Text of the box the dialog shows when a folder may not be chosen. The tests compare it with
    ''' Ui.Boxes, box by box and in order.
    ''' </summary>
    Private Const Refused As String = "This folder cannot be selected.  Please choose another folder."
    ''' <summary>
    ''' Stores are built afresh for each test, since xUnit makes a new instance of the class per
    ''' test. Dispose releases them after the two files are deleted.
    ''' </summary>
    Private m_stores As New FolderDialogTests
    ''' <summary>
    ''' The recent-folders file is deleted both on construction and in Dispose, so no test sees
    ''' folders recorded by another.
    ''' </summary>
    Private m_recentFile As String = GetAppDataFolder() & "MRUFolderCacheList.xml"
    ''' <summary>
    ''' MyFolderList.xml is written only by the reload test. Dispose deletes it so it does not
    ''' outlast the test.
    ''' </summary>
    Private m_folderListFile As String = CYSUtil.YSUtil_GetAppDataFolder(False) & "MyFolderList.xml"

    Public Sub New()
        ' File.Delete raises no error for a missing file, so this also works when no recent list
        ' was ever saved.
        IO.File.Delete(m_recentFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(m_recentFile)
        IO.File.Delete(m_folderListFile)
        m_stores.Dispose()
    End Sub

    ' The shown dialog once its load is done (the tree is sorted last) and its start-up timer has run.
    Private Shared Function Ready(ByRef f As frmChooseOutlookFolders3) As Boolean
        ' f is ByRef so the calling step can go on using the form it found. It is Nothing while no
        ' such dialog is open.
        f = Ui.Open(Of frmChooseOutlookFolders3)()
        ' Returns False until all three conditions hold, so each test's first step does nothing
        ' until the load is complete.
        Return f IsNot Nothing AndAlso f.TreeView1.Sorted AndAlso Not f.Timer1.Enabled
    End Function

    Private Function Pick(ByVal multiple As Boolean, ByRef list As Dictionary(Of String, CFolder)) As Boolean
        ' multiple selects ticking over single selection. The test reads the chosen folders back
        ' from list. The Boolean is True after OK and False after Cancel, as the asserts show.
        Return New CExtendedMAPIProperties().PickOutlookFolders1(m_stores.m_app, multiple, list, "Choose")
    End Function

    Private Function Preselected(ByVal path As String) As Dictionary(Of String, CFolder)
        ' Builds a one-entry dictionary keyed and valued as the stores give them for path, so the
        ' dialog opens with that folder already chosen.
        Return New Dictionary(Of String, CFolder) From {{m_stores.Key(path), m_stores.Entry(path)}}
    End Function

    <Fact>
    Public Sub ExpandingLoadsChildrenAndPickingAfterRefusalsReturnsTheFolderAndRecordsItAsRecent()
        Dim list As New Dictionary(Of String, CFolder)
        Dim picked As Boolean
        Dim f As frmChooseOutlookFolders3 = Nothing
        ' Collects four fields joined by "|": the node selected on load, the only child of
        ' unexpanded Archive, whether Archive\2019 exists right after Expand, and the children
        ' shown when Projects expands. The expected value is "Personal Folders\Inbox|Expanding
        ' subfolders...|True|Alpha,Beta".
        Dim loaded As String = ""
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Read before Archive is expanded, while its single child is still
                                ' the placeholder text rather than a subfolder.
                                loaded = f.TreeView1.SelectedNode.FullPath & "|" & FolderDialogTests.Node(f.TreeView1, "Archive").FirstNode.Text
                                ' Expand is called directly, and the next line checks in the same
                                ' step that the real child node is already there.
                                FolderDialogTests.Node(f.TreeView1, "Archive").Expand()
                                loaded &= "|" & (FolderDialogTests.Node(f.TreeView1, "Archive\2019") IsNot Nothing)
                                ' Renames the folder in the store after the tree was built. The
                                ' expected "Alpha,Beta" shows Projects still expands to its
                                ' subfolders.
                                m_stores.Folder("Personal Folders\Projects").Name = "Work"
                                ' The expand is posted, and its children are read in the next
                                ' step.
                                Return FolderDialogTests.Post(Sub() FolderDialogTests.Node(f.TreeView1, "Personal Folders\Projects").Expand())
                            End Function,
                            Function()
                                loaded &= "|" & String.Join(",", FolderDialogTests.Node(f.TreeView1, "Personal Folders\Projects").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                                ' Three selections follow, each in its own step. Archive and
                                ' Outbox each bring the Refused box and Drafts brings the warning,
                                ' matching the three boxes asserted below in that order.
                                Return FolderDialogTests.Post(Sub() f.TreeView1.SelectedNode = FolderDialogTests.Node(f.TreeView1, "Archive"))
                            End Function,
                            Function() FolderDialogTests.Post(Sub() f.TreeView1.SelectedNode = FolderDialogTests.Node(f.TreeView1, "Personal Folders\Outbox")),
                            Function() FolderDialogTests.Post(Sub() f.TreeView1.SelectedNode = FolderDialogTests.Node(f.TreeView1, "Personal Folders\Drafts")),
                            Function() f.TreeView1.SelectedNode.Text = "Drafts" AndAlso FolderDialogTests.Post(Sub() f.cmdOK.PerformClick()))
                   ' Steps are set up before Pick, which shows the dialog and returns only once it
                   ' is closed, so picked and list are read after Ui.Run.
                   picked = Pick(False, list)
               End Sub)
        Assert.Equal({Refused, Refused, "Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?"}, Ui.Boxes)
        Assert.Equal("Personal Folders\Inbox|Expanding subfolders...|True|Alpha,Beta", loaded)
        Assert.True(picked)
        ' In single mode the dictionary ends with exactly Drafts' key. Single throws if there are
        ' none or several.
        Assert.Equal(m_stores.Key("Personal Folders\Drafts"), list.Keys.Single())
        Dim recent As New CFolders
        ' A fresh CFolders loads the saved recent list. Item 0, at the front, is the folder just
        ' picked, named with "\\" before its tree path.
        recent.Load("")
        Assert.Equal("\\Personal Folders\Drafts", recent.Item(0).Name)
    End Sub

    <Fact>
    Public Sub RecentFoldersShowInTheBoxesADoubleClickReturnsOneAndOnlyDeadSettingsSlotsAreDropped()
        ' Builds the recent list the dialog will show. AddToFront puts each entry first, so
        ' Archive\2019, added last, ends at the front and Beta second.
        Dim recent As New CFolders
        For Each path As String In {"Personal Folders\Projects\Beta", "Archive\2019"}
            Dim entry As CFolder = m_stores.Entry(path)
            ' Recent entries are named "\\" plus the path, the form the boxes display.
            entry.Name = "\\" & path
            recent.AddToFront(entry)
        Next
        recent.Save("")
        ' The numbered settings slots hold Beta, \\Personal Folders\Gone and Archive\2019. The
        ' final assert expects only the middle slot dropped and the third moved up into its place.
        SaveSetting(GetAppTitle(), m_section, "MRUFolder1", "\\Personal Folders\Projects\Beta")
        SaveSetting(GetAppTitle(), m_section, "MRUFolder2", "\\Personal Folders\Gone")
        SaveSetting(GetAppTitle(), m_section, "MRUFolder3", "\\Archive\2019")
        Dim list As New Dictionary(Of String, CFolder)
        Dim picked As Boolean
        Dim f As frmChooseOutlookFolders3 = Nothing
        ' Expected "\\Archive\2019|\\Personal Folders\Projects\Beta|": the boxes follow the saved
        ' list front first, and with two entries the third box stays empty.
        Dim shown As String = ""
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                shown = f.txtMRUFolder1.Text & "|" & f.txtMRUFolder2.Text & "|" & f.txtMRUFolder3.Text
                                ' OnDoubleClick is Protected on Control, so it is reached by
                                ' reflection to raise DoubleClick on the second box without mouse
                                ' input.
                                Dim onDoubleClick As MethodInfo = GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance)
                                Return FolderDialogTests.Post(Sub()
                                                                  onDoubleClick.Invoke(f.txtMRUFolder2, {EventArgs.Empty})
                                                                  ' If the double-click did not close the dialog with
                                                                  ' OK, Cancel closes it instead. Pick then still
                                                                  ' returns, and picked comes out False and fails the
                                                                  ' assert rather than leaving the dialog open.
                                                                  If f.DialogResult <> DialogResult.OK Then f.cmdCancel.PerformClick()
                                                              End Sub)
                            End Function)
                   picked = Pick(False, list)
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal("\\Archive\2019|\\Personal Folders\Projects\Beta|", shown)
        Assert.True(picked)
        Assert.Equal(m_stores.Key("Personal Folders\Projects\Beta"), list.Keys.Single())
        ' After the dialog, slot 1 still holds Beta and Archive\2019 sits in slot 2, leaving slot
        ' 3 empty. Only the dead slot was removed.
        Assert.Equal({"\\Personal Folders\Projects\Beta", "\\Archive\2019", ""},
                     {1, 2, 3}.Select(Function(i) GetSetting(GetAppTitle(), m_section, "MRUFolder" & i)))
    End Sub

    <Fact>
    Public Sub PreselectedFolderIsTickedAndTheTickedOnesWithACtrlTickedParentAreReturnedButNotTheOutbox()
        ' Beta comes in as already chosen, so the first step can check that its node opens ticked.
        Dim list As Dictionary(Of String, CFolder) = Preselected("Personal Folders\Projects\Beta")
        Dim picked As Boolean
        Dim f As frmChooseOutlookFolders3 = Nothing
        Dim ticked As Boolean
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ticked = FolderDialogTests.Node(f.TreeView1, "Personal Folders\Projects\Beta").Checked
                                FolderDialogTests.Node(f.TreeView1, "Personal Folders\Inbox").Checked = True
                                FolderDialogTests.Node(f.TreeView1, "Personal Folders\Projects\Alpha").Checked = True
                                ' Ctrl is held while Projects is ticked. The expected result then
                                ' holds Projects and its subfolders Alpha, Beta and Old, with
                                ' Alpha, also ticked on its own, listed once.
                                FolderDialogTests.HoldCtrl(True)
                                FolderDialogTests.Node(f.TreeView1, "Personal Folders\Projects").Checked = True
                                ' Ctrl is released before the next tick, so Outbox is ticked
                                ' plainly.
                                FolderDialogTests.HoldCtrl(False)
                                ' Ticking Outbox is posted. It brings the one Refused box asserted
                                ' below, and Outbox is absent from the result.
                                Return FolderDialogTests.Post(Sub() FolderDialogTests.Node(f.TreeView1, "Personal Folders\Outbox").Checked = True)
                            End Function,
                            Function() FolderDialogTests.Post(Sub() f.cmdOK.PerformClick()))
                   picked = Pick(True, list)
               End Sub)
        Assert.Equal({Refused}, Ui.Boxes)
        Assert.True(ticked)
        Assert.True(picked)
        Assert.Equal("Alpha,Beta,Inbox,Old,Projects", FolderDialogTests.Names(list.Values))
    End Sub

    <Fact>
    Public Sub UntickingLeavesOutTheFolderWhetherCtrlIsHeldAsAtTheTickOrNot()
        Dim list As Dictionary(Of String, CFolder) = Preselected("Personal Folders\Projects\Beta")
        Dim picked As Boolean
        Dim f As frmChooseOutlookFolders3 = Nothing
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Archive is expanded first so that Archive\2019 has a node to
                                ' tick.
                                FolderDialogTests.Node(f.TreeView1, "Archive").Expand()
                                ' Beta, preselected, is unticked with Ctrl down. 2019 is ticked
                                ' with Ctrl down and unticked with it up. Neither is in the
                                ' result, which is Inbox alone.
                                FolderDialogTests.HoldCtrl(True)
                                FolderDialogTests.Node(f.TreeView1, "Personal Folders\Projects\Beta").Checked = False
                                FolderDialogTests.Node(f.TreeView1, "Archive\2019").Checked = True
                                FolderDialogTests.HoldCtrl(False)
                                FolderDialogTests.Node(f.TreeView1, "Archive\2019").Checked = False
                                FolderDialogTests.Node(f.TreeView1, "Personal Folders\Inbox").Checked = True
                                Return FolderDialogTests.Post(Sub() f.cmdOK.PerformClick())
                            End Function)
                   picked = Pick(True, list)
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.True(picked)
        Assert.Equal("Inbox", FolderDialogTests.Names(list.Values))
    End Sub

    <Fact>
    Public Sub ClearAllUnticksAndCancelLeavesTheCallersList()
        Dim list As Dictionary(Of String, CFolder) = Preselected("Personal Folders\Projects\Beta")
        Dim picked As Boolean
        Dim f As frmChooseOutlookFolders3 = Nothing
        ' Starts at -1 so the assert of 0 fails if the counting step never ran.
        Dim count As Integer = -1
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                FolderDialogTests.Node(f.TreeView1, "Personal Folders\Inbox").Checked = True
                                ' Clear All is posted with both Inbox and the preselected Beta
                                ' ticked. The next step counts ticked nodes under every root and
                                ' expects none.
                                Return FolderDialogTests.Post(Sub() f.cmdClear.PerformClick())
                            End Function,
                            Function()
                                count = f.TreeView1.Nodes.Cast(Of TreeNode).Sum(Function(n) FolderDialogTests.Ticked(n))
                                ' Cancel after clearing makes Pick return False, and the caller's
                                ' list keeps Beta despite the tick changes made in the dialog.
                                Return FolderDialogTests.Post(Sub() f.cmdCancel.PerformClick())
                            End Function)
                   picked = Pick(True, list)
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal(0, count)
        Assert.False(picked)
        Assert.Equal("Beta", FolderDialogTests.Names(list.Values))
    End Sub

    <Fact>
    Public Sub NewFolderIsCreatedInTheStoreSelectedAndReturned()
        Dim list As New Dictionary(Of String, CFolder)
        Dim f As frmChooseOutlookFolders3 = Nothing
        ' Projects is selected first, and the last step waits for the selection to move to
        ' Projects\Reports before pressing OK.
        Ui.Run(Sub()
                   Ui.Steps(Function() Ready(f) AndAlso FolderDialogTests.Post(Sub() f.TreeView1.SelectedNode = FolderDialogTests.Node(f.TreeView1, "Personal Folders\Projects")),
                            Function() f.TreeView1.SelectedNode.Text = "Projects" AndAlso FolderDialogTests.Post(Sub() f.cmdNewFolder.PerformClick()),
                            Function()
                                ' This step returns False until the new-folder dialog opened from
                                ' the chooser is found. It then names the folder and confirms it.
                                Dim d As frmNewOutlookFolder = Ui.Open(Of frmNewOutlookFolder)()
                                If d Is Nothing Then Return False
                                d.txtFolderName.Text = "Reports"
                                d.cmdOK.PerformClick()
                                Return True
                            End Function,
                            Function() f.TreeView1.SelectedNode.FullPath = "Personal Folders\Projects\Reports" AndAlso FolderDialogTests.Post(Sub() f.cmdOK.PerformClick()))
                   Assert.True(Pick(False, list))
               End Sub)
        Assert.Empty(Ui.Boxes)
        ' The key returned is the one the stores give for the new path, so the folder exists in
        ' the store and not only in the tree.
        Assert.Equal(m_stores.Key("Personal Folders\Projects\Reports"), list.Keys.Single())
    End Sub

    <Fact>
    Public Sub ReloadFolderListListsThePathsOfMyFolderList()
        ' Initial content of one row, in the rowset XML layout that MyFolderList.xml is written
        ' in.
        Dim rows As String = "<z:row FullName='Inbox' FolderPath='\\Personal Folders\Inbox'/>"
        ' The lambda reads rows when called, since VB closures capture the variable itself, so the
        ' row appended later is included by the second call.
        Dim write As Action = Sub() IO.File.WriteAllText(m_folderListFile, "<xml xmlns:rs='urn:schemas-microsoft-com:rowset' xmlns:z='#RowsetSchema'><rs:data>" & rows & "</rs:data></xml>")
        write()
        Dim f As frmChooseOutlookFolders3 = Nothing
        Dim listed As String = ""
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' The appended row is escaped twice. The XML reader turns
                                ' "&amp;amp;" into "&amp;", and the expected list shows it
                                ' displayed as "&" with Chr$(39) as an apostrophe, giving
                                ' \\Archive\Tom&Jerry's.
                                rows &= "<z:row FullName='Tom&amp;amp;Jerry' FolderPath='\\Archive\Tom&amp;amp;JerryChr$(39)s'/>"
                                write()
                                ' Count 1 is the list the dialog loaded at start from the one-row
                                ' file. ReloadFolderList is then called directly, returns True,
                                ' and leaves both paths listed.
                                listed = f.lstSearchResults.Items.Count & "|" & f.ReloadFolderList() & "|" & String.Join(",", f.lstSearchResults.Items.Cast(Of String))
                                Return FolderDialogTests.Post(Sub() f.cmdCancel.PerformClick())
                            End Function)
                   ' Only the listing matters here, so the result of the cancelled pick is
                   ' ignored.
                   Pick(False, New Dictionary(Of String, CFolder))
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal("1|True|\\Personal Folders\Inbox,\\Archive\Tom&Jerry's", listed)
    End Sub

    <Fact>
    Public Sub NativePickerOpensPreselectedRefusesARootReturnsTheChosenFolderAndKeepsItsSize()
        ' With this setting Pick shows Outlook.FolderPicker instead of the chooser, as the steps
        ' below drive it.
        SaveSetting(GetAppTitle(), m_section, "UseNativeOutlookPickFolders", "1")
        Dim list As Dictionary(Of String, CFolder) = Preselected("Personal Folders\Projects\Beta")
        Dim p As Outlook.FolderPicker = Nothing
        Dim shown As DateTime
        Dim preselectedPath As String = ""
        Dim width As Integer
        Dim picked As Boolean
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                p = Ui.Open(Of Outlook.FolderPicker)()
                                ' Records when the picker was found. The next step returns False
                                ' until 300 ms have passed since then.
                                shown = DateTime.Now
                                Return p IsNot Nothing
                            End Function,
                            Function()
                                If DateTime.Now < shown.AddMilliseconds(300) Then Return False
                                ' Read once the wait is over. The assert expects the preselected
                                ' Beta.
                                preselectedPath = p.TreeView1.SelectedNode.FullPath
                                ' Selecting Archive brings the root message. The next step waits
                                ' for a box and a disabled OK before selecting Archive\2019.
                                Return FolderDialogTests.Post(Sub() p.TreeView1.SelectedNode = FolderDialogTests.Node(p.TreeView1, "Archive"))
                            End Function,
                            Function() Ui.Boxes.Count > 0 AndAlso Not p.cmdOK.Enabled AndAlso FolderDialogTests.Post(Sub() p.TreeView1.SelectedNode = FolderDialogTests.Node(p.TreeView1, "Archive\2019")),
                            Function()
                                ' OK is enabled again once 2019 is selected. The width is read
                                ' just before OK so it can be compared with the saved width.
                                If Not p.cmdOK.Enabled Then Return False
                                width = p.Width
                                Return FolderDialogTests.Post(Sub() p.cmdOK.PerformClick())
                            End Function)
                   picked = Pick(False, list)
               End Sub)
        ' Read before the loop below overwrites the saved size and position settings with 0.
        Dim savedWidth As String = GetSetting(GetAppTitle(), m_section, "ChooseOutlookFoldersWidth")
        For Each name As String In {"Top", "Left", "Height", "Width"}
            ' Set to 0 after the read, so no saved picker geometry is left for the tests that
            ' follow.
            SaveSetting(GetAppTitle(), m_section, "ChooseOutlookFolders" & name, "0")
        Next
        ' (The picker may also refuse the store root it selects on taking the focus.)
        Assert.NotEmpty(Ui.Boxes)
        Assert.All(Ui.Boxes, Sub(b) Assert.Equal("Root mailbox folders cannot be selected.  Please choose another folder.", b))
        Assert.Equal("Personal Folders\Projects\Beta", preselectedPath)
        Assert.True(picked)
        Assert.Equal(m_stores.Key("Archive\2019"), list.Keys.Single())
        ' The saved width matches the picker's width at the moment OK was pressed.
        Assert.Equal(CStr(width), savedWidth)
    End Sub
End Class
