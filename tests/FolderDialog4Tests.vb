Imports System.Reflection
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports DraneLor

' D25: frmChooseOutlookFolders4 opened as an add-in does (Application, SingleFolderOnly, folderList, MainLabel,
' ShowIt) over the stores of FolderDialogTests, driven while it is shown; the caller reads FoldersChosen.
Public Class FolderDialog4Tests
    Implements IDisposable

    ''' <summary>
    ''' Stores are built per test instance, as xUnit makes one instance per test. Every chooser here
    ''' is opened over them through m_app.
    ''' </summary>
    Private ReadOnly m_stores As New FolderDialogTests
    ''' <summary>
    ''' Holds the last collection passed by FoldersChosen. It is set only by the handler Chooser
    ''' adds, so it stays Nothing until a chooser raises the event.
    ''' </summary>
    Private m_chosen As Collection

    Public Sub Dispose() Implements IDisposable.Dispose
        m_stores.Dispose()
        ' ShowRightsWanted is set back to 0 because one test turns it on, and the dialog reflects
        ' it in chkShowRights.Checked when shown.
        SaveSetting(GetAppTitle(), m_section, "ShowRightsWanted", "0")
    End Sub

    Private Function Chooser(ByVal singleFolder As Boolean, ByVal folders As Collection) As frmChooseOutlookFolders4
        ' Sets the properties a caller sets before ShowIt. MainLabel becomes lblMain's text, as
        ' the first test's "Choose" shows.
        Dim f As New frmChooseOutlookFolders4 With {.Application = m_stores.m_app, .SingleFolderOnly = singleFolder, .MainLabel = "Choose"}
        ' folderList is left alone when Nothing is passed. The second run of the ticking test
        ' shows the ticked folder is still returned then.
        If folders IsNot Nothing Then f.folderList = folders
        ' The handler takes its argument ByRef to match the event, and keeps the collection in
        ' m_chosen.
        AddHandler f.FoldersChosen, Sub(ByRef c As Collection) m_chosen = c
        Return f
    End Function

    Private Shared Function Ready(ByRef f As frmChooseOutlookFolders4) As Boolean
        f = Ui.Open(Of frmChooseOutlookFolders4)()
        ' Only requires the form to be open, unlike the frmChooseOutlookFolders3 tests, which also
        ' wait for a sorted tree and a stopped timer.
        Return f IsNot Nothing
    End Function

    Private Shared Function Node(ByVal f As frmChooseOutlookFolders4, ByVal path As String) As TreeNode
        Return FolderDialogTests.Node(f.TreeView1, path)
    End Function

    ' Opens the chooser in single mode with an empty list, selects the (loaded) folder at path and takes it.
    Private Function Pick(ByVal path As String) As Boolean
        Dim f As frmChooseOutlookFolders4 = Nothing
        Dim picked As Boolean
        Ui.Run(Sub()
                   Ui.Steps(Function() Ready(f) AndAlso FolderDialogTests.Post(Sub() f.TreeView1.SelectedNode = Node(f, path)),
                            Function() f.TreeView1.SelectedNode.FullPath = path AndAlso FolderDialogTests.Post(Sub() f.cmdOK.PerformClick()))
                   ' Uses single mode with an empty caller's list. The second step waits until the
                   ' selection has taken before pressing OK, and ShowIt returns True after OK.
                   picked = Chooser(True, New Collection).ShowIt()
               End Sub)
        Return picked
    End Function

    <Fact>
    Public Sub OpensWithTheLanguageCaptionsAndTheInboxInBoldAndTakesOneFolderAsTheNewestRecent()
        ' One recent folder is already saved in slot 1, and the pick below pushes it to slot 2.
        SaveSetting(GetAppTitle(), m_section, "MRUFolder1", "\\Personal Folders\Calendar")
        Dim f As frmChooseOutlookFolders4 = Nothing
        ' Expected "Explore|New Folder|Show the end of each folder path|Choose|Expanding
        ' subfolders...|14|True|Archive\2019". These are the tab, button and checkbox captions,
        ' then MainLabel, Archive's placeholder child, 14 child nodes under Personal Folders, a
        ' bold Inbox, and the 2019 node once Archive is expanded.
        Dim shown As String = ""
        Dim picked As Boolean
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                shown = f.vsIndexTab1.TabPages(0).Text & "|" & f.cmdNewFolder.Text & "|" & f.chkShowRights.Text & "|" & f.lblMain.Text & "|" &
                                        Node(f, "Archive").FirstNode.Text & "|" & Node(f, "Personal Folders").Nodes.Count & "|" & Node(f, "Personal Folders\Inbox").NodeFont.Bold
                                ' Archive is expanded for the 2019 node read in the next step, and
                                ' Projects so that Beta has a node to select.
                                Node(f, "Archive").Expand()
                                Node(f, "Personal Folders\Projects").Expand()
                                Return FolderDialogTests.Post(Sub() f.TreeView1.SelectedNode = Node(f, "Personal Folders\Projects\Beta"))
                            End Function,
                            Function()
                                shown &= "|" & Node(f, "Archive\2019").FullPath
                                Return f.TreeView1.SelectedNode.Text = "Beta" AndAlso FolderDialogTests.Post(Sub() f.cmdOK.PerformClick())
                            End Function)
                   ' Nothing leaves folderList unset, and single mode returns just the selected
                   ' Beta.
                   picked = Chooser(True, Nothing).ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal("Explore|New Folder|Show the end of each folder path|Choose|Expanding subfolders...|14|True|Archive\2019", shown)
        Assert.True(picked)
        ' Single throws unless FoldersChosen passed exactly one folder, whose EntryId must be
        ' Beta's.
        Assert.Equal(m_stores.Folder("Personal Folders\Projects\Beta").EntryID, m_chosen.Cast(Of CFolder).Single().EntryId)
        ' Slot 1 now holds Beta's path, entry id and store id. The path first saved in slot 1 has
        ' moved to slot 2, making the pick the newest recent.
        Assert.Equal({"\\Personal Folders\Projects\Beta", m_stores.Folder("Personal Folders\Projects\Beta").EntryID, m_stores.Folder("Personal Folders\Projects\Beta").StoreID, "\\Personal Folders\Calendar"},
                     {GetSetting(GetAppTitle(), m_section, "MRUFolder1"), GetSetting(GetAppTitle(), m_section, "MRUEntryId1"), GetSetting(GetAppTitle(), m_section, "MRUStoreId1"), GetSetting(GetAppTitle(), m_section, "MRUFolder2")})
        ' Shown again, the form has the controls and icons of its first showing.
        Dim first As String = f.Controls.Count & "|" & f.ImageList1.Images.Count
        ' For the second showing of the same form object, Ready assigns f again. Its counts are
        ' compared with the first showing's, so a repeat load that added controls or images again
        ' would differ.
        Dim again As String = ""
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                again = f.Controls.Count & "|" & f.ImageList1.Images.Count
                                Return FolderDialogTests.Post(Sub() f.cmdCancel.PerformClick())
                            End Function)
                   ' ShowIt is called on f, the form from the first run, not on a new Chooser.
                   f.ShowIt()
               End Sub)
        Assert.Equal(first, again)
    End Sub

    <Fact>
    Public Sub TicksTheCallersFolderAndReturnsTheTickedOnesWithTheSubfoldersOfACtrlTickedOne()
        Dim f As frmChooseOutlookFolders4 = Nothing
        Dim preselected As Boolean
        Dim picked As Boolean
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Read before any change: the caller's Beta in folderList opens
                                ' ticked.
                                preselected = Node(f, "Personal Folders\Projects\Beta").Checked
                                Node(f, "Personal Folders\Inbox").Checked = True
                                ' Ctrl held while Projects is ticked brings its subfolders Alpha,
                                ' Beta and Old into the result, alongside Projects itself and
                                ' Inbox.
                                FolderDialogTests.HoldCtrl(True)
                                Node(f, "Personal Folders\Projects").Checked = True
                                FolderDialogTests.HoldCtrl(False)
                                Return FolderDialogTests.Post(Sub() f.cmdOK.PerformClick())
                            End Function)
                   ' Multi mode, with a caller's collection holding Beta.
                   picked = Chooser(False, New Collection From {m_stores.Entry("Personal Folders\Projects\Beta")}).ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.True(preselected)
        Assert.True(picked)
        Assert.Equal("Alpha,Beta,Inbox,Old,Projects", FolderDialogTests.Names(m_chosen))
        ' With no caller's list, the ticked folder is returned.
        Ui.Run(Sub()
                   ' Second showing, with a new chooser and no folderList. Only the ticked
                   ' Calendar comes back.
                   Ui.Steps(Function() Ready(f) AndAlso FolderDialogTests.Post(Sub() Node(f, "Personal Folders\Calendar").Checked = True),
                            Function() FolderDialogTests.Post(Sub() f.cmdOK.PerformClick()))
                   Chooser(False, Nothing).ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal("Calendar", FolderDialogTests.Names(m_chosen))
    End Sub

    <Fact>
    Public Sub ClearAllUnticksEverythingAndForgetsACtrlTickedFolder()
        Dim f As frmChooseOutlookFolders4 = Nothing
        Dim count As Integer
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Projects is ticked with Ctrl, then Clear All runs in the same
                                ' step. The tick count right after is 0, and the later result of
                                ' Inbox alone shows Projects' subfolders are not added back.
                                FolderDialogTests.HoldCtrl(True)
                                Node(f, "Personal Folders\Projects").Checked = True
                                FolderDialogTests.HoldCtrl(False)
                                f.cmdClear.PerformClick()
                                count = f.TreeView1.Nodes.Cast(Of TreeNode).Sum(Function(n) FolderDialogTests.Ticked(n))
                                Node(f, "Personal Folders\Inbox").Checked = True
                                Return FolderDialogTests.Post(Sub() f.cmdOK.PerformClick())
                            End Function)
                   ' Archive\2019 comes in preselected, and it too is absent from the result after
                   ' Clear All.
                   Chooser(False, New Collection From {m_stores.Entry("Archive\2019")}).ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal(0, count)
        Assert.Equal("Inbox", FolderDialogTests.Names(m_chosen))
    End Sub

    <Fact>
    Public Sub CreatesANewFolderAndCancelChoosesNothing()
        Dim f As frmChooseOutlookFolders4 = Nothing
        ' Starts True so the assert of False shows that ShowIt itself returned False.
        Dim picked As Boolean = True
        Ui.Run(Sub()
                   Ui.Steps(Function() Ready(f) AndAlso FolderDialogTests.Post(Sub() f.TreeView1.SelectedNode = Node(f, "Personal Folders\Projects")),
                            Function() f.TreeView1.SelectedNode.Text = "Projects" AndAlso FolderDialogTests.Post(Sub() f.cmdNewFolder.PerformClick()),
                            Function()
                                Dim d As frmNewOutlookFolder = Ui.Open(Of frmNewOutlookFolder)()
                                ' The colon puts both statements in the single-line If, so the
                                ' name is typed and OK pressed only once the new-folder dialog is
                                ' open. The step returns False until then.
                                If d IsNot Nothing Then d.txtFolderName.Text = "Reports" : d.cmdOK.PerformClick()
                                Return d IsNot Nothing
                            End Function,
                            Function() f.TreeView1.SelectedNode.FullPath = "Personal Folders\Projects\Reports" AndAlso FolderDialogTests.Post(Sub() f.cmdCancel.PerformClick()))
                   picked = Chooser(False, New Collection From {m_stores.Entry("Archive\2019")}).ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        ' The folder stays in the store even though the chooser was cancelled.
        Assert.Equal("Reports", m_stores.Folder("Personal Folders\Projects\Reports").Name)
        Assert.False(picked)
        ' Assert.Empty throws on Nothing, so this also shows FoldersChosen was raised on Cancel
        ' with an empty collection.
        Assert.Empty(m_chosen)
    End Sub

    <Fact>
    Public Sub TwoPicksShowNewestFirstAndADoubleClickOnTheSecondBoxReturnsItsFolder()
        ' Two picks through the Pick helper record Inbox and then Calendar as recent.
        Assert.True(Pick("Personal Folders\Inbox"))
        Assert.True(Pick("Personal Folders\Calendar"))
        Dim f As frmChooseOutlookFolders4 = Nothing
        Dim boxes As String = ""
        Dim picked As Boolean
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Expected "\\Personal Folders\Calendar|\\Personal
                                ' Folders\Inbox|": the newest in the first box, the older in the
                                ' second, and the third empty.
                                boxes = f.txtMRUFolder1.Text & "|" & f.txtMRUFolder2.Text & "|" & f.txtMRUFolder3.Text
                                ' The Protected OnDoubleClick, reached by reflection, raises
                                ' DoubleClick on the second box. No step presses OK, so that alone
                                ' closes the dialog with Inbox chosen.
                                Return FolderDialogTests.Post(Sub() GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.txtMRUFolder2, {EventArgs.Empty}))
                            End Function)
                   picked = Chooser(True, New Collection).ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal("\\Personal Folders\Calendar|\\Personal Folders\Inbox|", boxes)
        Assert.True(picked)
        Assert.Equal(m_stores.Folder("Personal Folders\Inbox").EntryID, m_chosen.Cast(Of CFolder).Single().EntryId)
    End Sub

    <Fact>
    Public Sub ARecentFolderGoneFromTheStoreIsDroppedAndTheBoxesShowThePathsRightHandSide()
        Dim paths() As String = {"\\Personal Folders\Inbox", "\\Personal Folders\Projects\Gone", "\\Archive\2019"}
        ' Slots 1 to 3 each get a path and an id. The middle path names a Projects subfolder that
        ' the later asserts expect dropped.
        For i As Integer = 1 To 3
            SaveSetting(GetAppTitle(), m_section, "MRUFolder" & i, paths(i - 1))
            SaveSetting(GetAppTitle(), m_section, "MRUEntryId" & i, "id" & i)
        Next
        ' Turns on the show-rights setting. The checkbox is read back as Checked, and Dispose
        ' turns the setting off again.
        SaveSetting(GetAppTitle(), m_section, "ShowRightsWanted", "1")
        Dim f As frmChooseOutlookFolders4 = Nothing
        Dim boxes As String = ""
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Expected "\\Personal Folders\Inbox|\\Archive\2019||14|True".
                                ' SelectionStart 14 is the length of \\Archive\2019, the end of
                                ' its text, so the box shows the right-hand side of the path.
                                boxes = f.txtMRUFolder1.Text & "|" & f.txtMRUFolder2.Text & "|" & f.txtMRUFolder3.Text & "|" & f.txtMRUFolder2.SelectionStart & "|" & f.chkShowRights.Checked
                                Return FolderDialogTests.Post(Sub() f.cmdCancel.PerformClick())
                            End Function)
                   Chooser(True, New Collection).ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal("\\Personal Folders\Inbox|\\Archive\2019||14|True", boxes)
        ' Entry ids move with their paths: id3 follows 2019 into slot 2, and slot 3 is emptied.
        Assert.Equal({"id1", "id3", ""}, {1, 2, 3}.Select(Function(i) GetSetting(GetAppTitle(), m_section, "MRUEntryId" & i)))
    End Sub

    <Fact>
    Public Sub ReloadFolderListFillsTheSearchListFromMyFolderListAndClearsTheRefreshWanted()
        Dim file As String = CYSUtil.YSUtil_GetAppDataFolder(False) & "MyFolderList.xml"
        Dim f As frmChooseOutlookFolders4 = Nothing
        Dim reloaded As Boolean
        Dim items As String = ""
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Written while the form is open, so the list checked is what
                                ' ReloadFolderList reads.
                                IO.File.WriteAllText(file, "<xml xmlns:rs='urn:schemas-microsoft-com:rowset' xmlns:z='#RowsetSchema'><rs:data>" &
                                    "<z:row FullName='Beta' FolderPath='\\Personal Folders\Projects\Beta'/>" &
                                    "<z:row FullName='BobChr$(39)s &amp;amp; Co' FolderPath='\\Archive\BobChr$(39)s &amp;amp; Co'/></rs:data></xml>")
                                ' Set to 1 just before reloading. The final assert expects it to
                                ' be back at 0 afterwards.
                                SaveSetting(GetAppTitle(), m_section, "LoadRefreshWanted", "1")
                                reloaded = f.ReloadFolderList()
                                ' Expected "\\Personal Folders\Projects\Beta|\\Archive\Bob's &
                                ' Co". The XML reader turns "&amp;amp;" into "&amp;", and the list
                                ' shows it as "&" with Chr$(39) as an apostrophe.
                                items = String.Join("|", f.lstSearchResults.Items.Cast(Of String))
                                Return FolderDialogTests.Post(Sub() f.cmdCancel.PerformClick())
                            End Function)
                   Chooser(True, New Collection).ShowIt()
               End Sub)
        ' Deleted after Run, so the file does not remain for later tests.
        IO.File.Delete(file)
        Assert.Empty(Ui.Boxes)
        Assert.True(reloaded)
        Assert.Equal("\\Personal Folders\Projects\Beta|\\Archive\Bob's & Co", items)
        Assert.Equal("0", GetSetting(GetAppTitle(), m_section, "LoadRefreshWanted"))
    End Sub

    <Fact>
    Public Sub WithTheSettingOutlooksPickerTakesOneFolderAndRedemptionsDialogSeveral()
        SaveSetting(GetAppTitle(), m_section, "UseNativeOutlookPickFolders", "1")
        Dim results As New List(Of String)
        ' Runs once in single mode and once in multi mode, each with a caller's Beta.
        For Each singleFolder As Boolean In {True, False}
            Ui.Run(Sub()
                       Ui.Steps(Function()
                                    Dim p As Outlook.FolderPicker = Ui.Open(Of Outlook.FolderPicker)()
                                    If p Is Nothing Then Return False
                                    ' In single mode 2019 is selected. In multi mode the picker's
                                    ' caption is recorded and Calendar and Alpha are ticked.
                                    If singleFolder Then
                                        p.TreeView1.SelectedNode = FolderDialogTests.Node(p.TreeView1, "Archive\2019")
                                    Else
                                        results.Add(p.Text)
                                        FolderDialogTests.Node(p.TreeView1, "Personal Folders\Calendar").Checked = True
                                        FolderDialogTests.Node(p.TreeView1, "Personal Folders\Projects\Alpha").Checked = True
                                    End If
                                    Return FolderDialogTests.Post(Sub() p.cmdOK.PerformClick())
                                End Function)
                       ' ShowIt's Boolean is joined as True or False, before the names that
                       ' FoldersChosen passed.
                       results.Add(Chooser(singleFolder, New Collection From {m_stores.Entry("Personal Folders\Projects\Beta")}).ShowIt() & ":" & FolderDialogTests.Names(m_chosen))
                   End Sub)
            Assert.Empty(Ui.Boxes)
        Next
        ' In order: the single pick, the caption added inside the multi-mode step, then the multi
        ' pick. The preselected Beta is not among the returned names.
        Assert.Equal({"True:2019", "Choose Outlook Folders", "True:Alpha,Calendar"}, results)
    End Sub

    ' The caller's first folder gone from the store, a folder renamed in Outlook while the dialog is open, then
    ' typing in the search box, first with no MyFolderList.xml, then with it loaded.
    <Fact>
    Public Sub OpensOverAGoneFolderExpandsARenamedOneAndFiltersTheSearchList()
        Dim file As String = CYSUtil.YSUtil_GetAppDataFolder(False) & "MyFolderList.xml"
        ' A CFolder made here with the Personal Folders store id is passed as the caller's only
        ' folder. The empty Boxes assert shows the chooser opens over it without a message.
        Dim gone As New CFolder With {.Name = "Gone", .EntryId = "00000000000000FF", .StoreId = m_stores.Folder("Personal Folders").StoreID}
        Dim f As frmChooseOutlookFolders4 = Nothing
        Dim shown As String = ""
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Renamed in the store after the tree loaded, yet expanding
                                ' Projects still lists Alpha,Beta.
                                m_stores.Folder("Personal Folders\Projects").Name = "Work"
                                Return FolderDialogTests.Post(Sub() Node(f, "Personal Folders\Projects").Expand())
                            End Function,
                            Function()
                                shown = String.Join(",", Node(f, "Personal Folders\Projects").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                                ' Searching "beta" before any MyFolderList.xml is loaded gives 0
                                ' items, the second field of the expected text.
                                Return FolderDialogTests.Post(Sub() f.txtSearchFor.Text = "beta")
                            End Function,
                            Function()
                                shown &= "|" & f.lstSearchResults.Items.Count
                                IO.File.WriteAllText(file, "<xml xmlns:rs='urn:schemas-microsoft-com:rowset' xmlns:z='#RowsetSchema'><rs:data>" &
                                    "<z:row FullName='Beta' FolderPath='\\Personal Folders\Projects\Beta'/>" &
                                    "<z:row FullName='BobChr$(39)s &amp;amp; Co' FolderPath='\\Archive\BobChr$(39)s &amp;amp; Co'/></rs:data></xml>")
                                ' After the file is written and reloaded, "ETA" matches Beta's
                                ' path despite the case. The Bob row's path does not contain it.
                                f.ReloadFolderList()
                                Return FolderDialogTests.Post(Sub() f.txtSearchFor.Text = "ETA")
                            End Function,
                            Function()
                                shown &= "|" & String.Join(",", f.lstSearchResults.Items.Cast(Of String))
                                ' The decoded text is what gets searched: "bob's &" finds
                                ' \\Archive\Bob's & Co, whose row holds Chr$(39) and "&amp;amp;".
                                Return FolderDialogTests.Post(Sub() f.txtSearchFor.Text = "bob's &")
                            End Function,
                            Function()
                                shown &= "|" & String.Join(",", f.lstSearchResults.Items.Cast(Of String))
                                Return FolderDialogTests.Post(Sub() f.cmdCancel.PerformClick())
                            End Function)
                   Chooser(False, New Collection From {gone}).ShowIt()
               End Sub)
        ' Deleted after Run, so no MyFolderList.xml remains.
        IO.File.Delete(file)
        Assert.Empty(Ui.Boxes)
        Assert.Equal("Alpha,Beta|0|\\Personal Folders\Projects\Beta|\\Archive\Bob's & Co", shown)
    End Sub

    ' The tree is kept from taking the focus (it would select its top node) and no folder is preselected.
    <Fact>
    Public Sub NewFolderWithNoFolderSelectedAsksForOne()
        Dim f As frmChooseOutlookFolders4 = Nothing
        Ui.Run(Sub()
                   ' The chooser is made before its ShowIt call here, so a Load handler can be
                   ' added to it first.
                   f = Chooser(False, New Collection)
                   AddHandler f.Load, Sub(form, e) CType(form, frmChooseOutlookFolders4).TreeView1.TabStop = False
                   Ui.Steps(Function() Ready(f) AndAlso FolderDialogTests.Post(Sub() f.cmdNewFolder.PerformClick()),
                            Function() Ui.Boxes.Count = 1 AndAlso FolderDialogTests.Post(Sub() f.cmdCancel.PerformClick()))
                   f.ShowIt()
               End Sub)
        ' This is the only box: New Folder with no selection asks for a parent folder, and Cancel
        ' then closes the chooser.
        Assert.Equal({"Please select the folder that will hold the new folder."}, Ui.Boxes)
    End Sub
End Class
