Imports Outlook = Microsoft.Office.Interop.Outlook
Imports DraneLor

' frmChooseOutlookFoldersWithHistory opened with ShowIt (as an add-in would) over the stores of FolderDialogTests,
' driven while it is shown; its history list (CLBRecentlyUsed) is kept in the settings FolderHistory0..19.
Public Class FolderDialogHistoryTests
    Implements IDisposable

    ''' <summary>
    ''' Builds the same two stores, folders and settings that FolderDialogTests sets up in its
    ''' constructor. Disposing it in Dispose also resets UseNativeOutlookPickFolders to "0" and
    ''' deletes the MRU settings. xUnit makes a new instance of the class for each test, so each
    ''' test gets its own Outlook objects and its own copy of these fields.
    ''' </summary>
    Private m_stores As New FolderDialogTests
    ''' <summary>
    ''' Set only by the FoldersChosen handler that Chooser adds, so it stays Nothing when the dialog
    ''' closes without raising the event; the Cancel test asserts exactly that.
    ''' </summary>
    Private m_chosen As Dictionary(Of String, CFolder)
    ''' <summary>
    ''' The dictionary that the latest Chooser call gave the dialog as folderList. Tests check its
    ''' keys after the dialog closes to show the caller's list was not rewritten, even when other
    ''' folders were chosen.
    ''' </summary>
    Private m_given As Dictionary(Of String, CFolder)

    ''' <summary>
    ''' Runs after each test: it removes the history lines the dialog or the test wrote, then lets
    ''' m_stores undo its own settings.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Covers all twenty history settings, FolderHistory0 to FolderHistory19.
        For i As Integer = 0 To 19
            ' GetSetting returns "" for a missing key, and DeleteSetting raises an error on a key
            ' that is not there, so only lines that exist are deleted.
            If GetSetting(GetAppTitle(), m_section, "FolderHistory" & i) <> "" Then DeleteSetting(GetAppTitle(), m_section, "FolderHistory" & i)
        Next
        m_stores.Dispose()
    End Sub

    ' The dialog with the caller's list of the folders at these paths; FoldersChosen is kept in m_chosen.
    Private Function Chooser(ByVal singleFolder As Boolean, ByVal ParamArray paths() As String) As frmChooseOutlookFoldersWithHistory
        ' The caller's list is keyed EntryID:StoreID (see FolderDialogTests.Key), with a CFolder
        ' for each path. With no paths it is empty, and Dictionary.Add would throw if the same
        ' path were passed twice.
        Dim list As New Dictionary(Of String, CFolder)
        For Each p As String In paths
            list.Add(m_stores.Key(p), m_stores.Entry(p))
        Next
        ' Kept by reference, so later asserts see whatever the dialog left in this very
        ' dictionary.
        m_given = list
        ' All inputs are set before ShowIt is called; MainLabel is "Choose" in every test here.
        Dim f As New frmChooseOutlookFoldersWithHistory With {.Application = m_stores.m_app, .SingleFolderOnly = singleFolder, .folderList = list, .MainLabel = "Choose"}
        ' The handler takes the list ByRef, as the event declares it, and keeps the reference.
        ' Each raise of FoldersChosen therefore replaces m_chosen with the dialog's latest result.
        AddHandler f.FoldersChosen, Sub(ByRef c As Dictionary(Of String, CFolder)) m_chosen = c
        Return f
    End Function

    ' The shown dialog, once its start-up timer has run.
    Private Shared Function Ready(ByVal f As frmChooseOutlookFoldersWithHistory) As Boolean
        ' Both checks must hold. Another open instance of the same form fails the reference test,
        ' and while Timer1 is still on, the dialog's start-up work is not finished.
        Return Ui.Open(Of frmChooseOutlookFoldersWithHistory)() Is f AndAlso Not f.Timer1.Enabled
    End Function

    ' A history line as the dialog writes it, e.g. Beta "\\Personal Folders\Projects\Beta".
    Private Shared Function Line(ByVal path As String) As String
        ' Splits on backslashes and puts the last part as the label before the quoted full path
        ' with a leading "\\". For example, "Archive\2019" gives 2019 "\\Archive\2019", and a
        ' one-part path such as "Archive" gives Archive "\\Archive".
        Return path.Split("\"c).Last() & " ""\\" & path & """"
    End Function

    ''' <summary>
    ''' Flattens the history list into one string: every item in list order, prefixed "+" when its
    ''' box is ticked and "-" when not, joined by "|". Two items with only the first ticked read
    ''' "+A|-B". The indexed Select overload lets GetItemChecked look up each item's own tick.
    ''' </summary>
    Private Shared Function Lines(ByVal f As frmChooseOutlookFoldersWithHistory) As String
        Return String.Join("|", f.CLBRecentlyUsed.Items.Cast(Of String).Select(Function(s, i) If(f.CLBRecentlyUsed.GetItemChecked(i), "+", "-") & s))
    End Function

    ''' <summary>
    ''' Searches only the nodes the tree has loaded so far and returns Nothing for folders under a
    ''' collapsed node, so tests expand a parent before looking up its children.
    ''' </summary>
    Private Shared Function Node(ByVal f As frmChooseOutlookFoldersWithHistory, ByVal path As String) As TreeNode
        Return FolderDialogTests.Node(f.TreeView1, path)
    End Function

    ''' <summary>
    ''' Single mode with no caller's list. Records the dialog's initial state, picks Archive\2019
    ''' after expanding its store, and checks that the pick is both returned and pushed to the top
    ''' of the MRU settings.
    ''' </summary>
    <Fact>
    Public Sub OneFolderPickedAfterExpandingIsChosenAndShiftsTheRecentFolders()
        ' A previous MRU entry, so the test can see it move down from MRUFolder1 to MRUFolder2
        ' after the pick.
        SaveSetting(GetAppTitle(), m_section, "MRUFolder1", "\\Personal Folders\Calendar")
        Dim f As frmChooseOutlookFoldersWithHistory = Nothing
        Dim loaded As String = ""
        Ui.Run(Sub()
                   f = Chooser(True)
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Read before Archive is expanded, so its first child is still the
                                ' placeholder line "Expanding subfolders..." rather than a folder.
                                loaded = f.Text & "|" & f.TreeView1.SelectedNode.FullPath & "|" & Lines(f) & "|" & Node(f, "Archive").FirstNode.Text
                                Node(f, "Archive").Expand()
                                ' Typing into the search box is posted like the clicks; the next
                                ' step then selects Archive\2019 directly from the tree.
                                Return Post(Sub() f.txtSearchFor.Text = "beta")
                            End Function,
                            Function() Post(Sub() f.TreeView1.SelectedNode = Node(f, "Archive\2019")),
                            Function() f.TreeView1.SelectedNode.Text = "2019" AndAlso Post(Sub() f.cmdOK.PerformClick()))
                   f.ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        ' Expected: the title, Inbox selected at start, a history list holding only Inbox and
        ' ticked, and the collapsed Archive store showing only its placeholder child.
        Assert.Equal("Choose Outlook Folder(s)|Personal Folders\Inbox|+" & Line("Personal Folders\Inbox") & "|Expanding subfolders...", loaded)
        ' Single fails unless exactly one folder was returned.
        Assert.Equal(m_stores.Folder("Archive\2019").EntryID, m_chosen.Values.Single().EntryId)
        Assert.False(f.Visible)
        ' The pick is stored with a leading "\\" before the store name, and the seeded Calendar
        ' entry now sits one place lower.
        Assert.Equal("\\Archive\2019", GetSetting(GetAppTitle(), m_section, "MRUFolder1"))
        Assert.Equal("\\Personal Folders\Calendar", GetSetting(GetAppTitle(), m_section, "MRUFolder2"))
    End Sub

    ''' <summary>
    ''' Multiple mode: the caller's Calendar plus ticked Inbox and Alpha are returned, and the
    ''' history settings are rewritten with the folders of this run above the older line.
    ''' </summary>
    <Fact>
    Public Sub TickedFoldersAreChosenAndWrittenToTheTopOfTheHistory()
        ' One older history line, which must end up below the folders chosen in this run.
        SaveSetting(GetAppTitle(), m_section, "FolderHistory0", Line("Archive\2019"))
        Dim f As frmChooseOutlookFoldersWithHistory = Nothing
        Ui.Run(Sub()
                   f = Chooser(False, "Personal Folders\Calendar")
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Projects must be expanded first so that its child Alpha is a
                                ' loaded node that Node can find.
                                Node(f, "Personal Folders\Projects").Expand()
                                Node(f, "Personal Folders\Inbox").Checked = True
                                Node(f, "Personal Folders\Projects\Alpha").Checked = True
                                Return Post(Sub() f.cmdOK.PerformClick())
                            End Function)
                   f.ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        ' Names sorts, so the order of ticking does not matter here.
        Assert.Equal("Alpha,Calendar,Inbox", FolderDialogTests.Names(m_chosen.Values))
        ' Expected order of the five settings: Alpha, then Inbox, then the caller's Calendar, then
        ' the seeded Archive\2019. The fifth read is "", because GetSetting returns "" for a
        ' setting never written, so exactly four lines are stored.
        Assert.Equal({Line("Personal Folders\Projects\Alpha"), Line("Personal Folders\Inbox"), Line("Personal Folders\Calendar"), Line("Archive\2019"), ""},
                     Enumerable.Range(0, 5).Select(Function(i) GetSetting(GetAppTitle(), m_section, "FolderHistory" & i)))
    End Sub

    ' The preselected and last chosen folders are listed ticked, the history below them; a line and its
    ' tree node follow each other.
    <Fact>
    Public Sub TheHistoryIsListedAndATickedLineReturnsItsFolder()
        ' Two history lines, Alpha then Archive\2019, which the list must show below the caller's
        ' Beta and the last chosen Inbox.
        SaveSetting(GetAppTitle(), m_section, "FolderHistory0", Line("Personal Folders\Projects\Alpha"))
        SaveSetting(GetAppTitle(), m_section, "FolderHistory1", Line("Archive\2019"))
        Dim f As frmChooseOutlookFoldersWithHistory = Nothing
        Dim listed As String = ""
        Dim followed As String = ""
        Ui.Run(Sub()
                   f = Chooser(False, "Personal Folders\Projects\Beta")
                   ' The last chosen folder is given in the "\\store\path" form that the MRU
                   ' settings use.
                   f.LastFolderChosen = "\\Personal Folders\Inbox"
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Taken before any change, so it records the list exactly as
                                ' loaded.
                                listed = Lines(f)
                                ' Index 2 is the Alpha line, as the expected listing puts Beta and
                                ' Inbox at 0 and 1. Ticking it is expected to tick and select the
                                ' Alpha node.
                                f.CLBRecentlyUsed.SetItemChecked(2, True)
                                followed = Node(f, "Personal Folders\Projects\Alpha").Checked & "|" & f.TreeView1.SelectedNode.FullPath
                                Node(f, "Personal Folders\Projects\Beta").Checked = False
                                followed &= "|" & f.CLBRecentlyUsed.GetItemChecked(0)
                                Return Post(Sub() f.cmdOK.PerformClick())
                            End Function)
                   f.ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal(String.Join("|", "+" & Line("Personal Folders\Projects\Beta"), "+" & Line("Personal Folders\Inbox"),
                                 "-" & Line("Personal Folders\Projects\Alpha"), "-" & Line("Archive\2019")), listed)
        ' "True" for the Alpha node, its path as the selection, and "False" for Beta's unticked
        ' line.
        Assert.Equal("True|Personal Folders\Projects\Alpha|False", followed)
        ' Checks keys, not a count: Alpha was added through its history line, and Beta was removed
        ' through its node.
        Assert.Contains(m_stores.Key("Personal Folders\Projects\Alpha"), m_chosen.Keys)
        Assert.DoesNotContain(m_stores.Key("Personal Folders\Projects\Beta"), m_chosen.Keys)
    End Sub

    ''' <summary>
    ''' A created folder is kept in the store even when the dialog is then cleared and cancelled.
    ''' Cancel neither raises FoldersChosen nor touches the caller's list.
    ''' </summary>
    <Fact>
    Public Sub NewFolderAndClearAllThenCancelHidesWithoutTheEventAndLeavesTheCallersList()
        Dim f As frmChooseOutlookFoldersWithHistory = Nothing
        Dim count As Integer
        Ui.Run(Sub()
                   f = Chooser(False, "Personal Folders\Projects\Beta")
                   ' Each selection and click is posted. The next step waits on the selected text
                   ' before pressing New Folder, and NameTheNewFolder waits for the naming dialog.
                   Ui.Steps(Function() Ready(f) AndAlso Post(Sub() f.TreeView1.SelectedNode = Node(f, "Personal Folders\Projects\Alpha")),
                            Function() f.TreeView1.SelectedNode.Text = "Alpha" AndAlso Post(Sub() f.cmdNewFolder.PerformClick()),
                            Function() NameTheNewFolder("Reports"),
                            Function()
                                Dim made As TreeNode = f.TreeView1.SelectedNode
                                ' Waits until the dialog has selected the folder it just created
                                ' under Alpha.
                                If made.FullPath <> "Personal Folders\Projects\Alpha\Reports" Then Return False
                                made.Checked = True
                                ' Clicked directly, not posted, so the count below is taken right
                                ' after Clear all has run.
                                f.cmdClear.PerformClick()
                                ' Counts ticked nodes at every depth through Ticked, plus ticked
                                ' history lines; 0 means Clear all emptied both the tree and the
                                ' list.
                                count = f.TreeView1.Nodes.Cast(Of TreeNode).Sum(Function(n) FolderDialogTests.Ticked(n)) + f.CLBRecentlyUsed.CheckedItems.Count
                                Return Post(Sub() f.cmdCancel.PerformClick())
                            End Function)
                   f.ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        ' Read straight from the store, so the new folder exists even though the dialog was
        ' cancelled.
        Assert.Equal("Reports", m_stores.Folder("Personal Folders\Projects\Alpha\Reports").Name)
        Assert.Equal(0, count)
        ' Still Nothing, because the FoldersChosen handler never ran.
        Assert.Null(m_chosen)
        Assert.False(f.Visible)
        ' The caller's dictionary still holds Beta alone.
        Assert.Equal(m_stores.Key("Personal Folders\Projects\Beta"), m_given.Keys.Single())
    End Sub

    ' With the setting, the native picker opens on the caller's folder: single mode returns the folder
    ' picked, multiple mode the ones ticked; the caller's list stays as it was.
    <Fact>
    Public Sub NativePickerOpensOnTheCallersFolderAndReturnsTheChosenOnes()
        ' Turns on the native picker. FolderDialogTests' constructor set this to "0", and its
        ' Dispose sets it back.
        SaveSetting(GetAppTitle(), m_section, "UseNativeOutlookPickFolders", "1")
        Dim p As Outlook.FolderPicker = Nothing
        Dim shown As DateTime
        Dim preselected As String = ""
        Dim picked As New List(Of Boolean)
        Ui.Run(Sub()
                   Dim f As frmChooseOutlookFoldersWithHistory = Chooser(True, "Personal Folders\Projects\Beta")
                   Ui.Steps(Function()
                                p = Ui.Open(Of Outlook.FolderPicker)()
                                ' The time the picker was first found, used by the next step.
                                shown = DateTime.Now
                                Return p IsNot Nothing
                            End Function,
                            Function()
                                ' Returns False until 300 ms have passed since the picker was
                                ' found; only then is its selected node read as the preselection.
                                If DateTime.Now < shown.AddMilliseconds(300) Then Return False
                                preselected = p.TreeView1.SelectedNode.FullPath
                                Return Post(Sub() p.TreeView1.SelectedNode = FolderDialogTests.Node(p.TreeView1, "Personal Folders\Projects\Alpha"))
                            End Function,
                            Function() p.cmdOK.Enabled AndAlso p.TreeView1.SelectedNode.Text = "Alpha" AndAlso Post(Sub() p.cmdOK.PerformClick()))
                   ' ShowIt's Boolean result for each run is collected and compared after both
                   ' runs.
                   picked.Add(f.ShowIt())
               End Sub)
        Assert.Equal("Personal Folders\Projects\Beta", preselected)
        ' Single mode returns only the folder picked, Alpha, through the event.
        Assert.Equal(m_stores.Key("Personal Folders\Projects\Alpha"), m_chosen.Keys.Single())
        ' m_given is the list Chooser built for this run, still holding Beta alone.
        Assert.Equal(m_stores.Key("Personal Folders\Projects\Beta"), m_given.Keys.Single())
        Ui.Run(Sub()
                   ' The same flow in multiple mode, where the picker's nodes are ticked rather
                   ' than selected.
                   Dim f As frmChooseOutlookFoldersWithHistory = Chooser(False, "Personal Folders\Projects\Beta")
                   Ui.Steps(Function()
                                p = Ui.Open(Of Outlook.FolderPicker)()
                                If p Is Nothing Then Return False
                                ' preselected is a String, so the Boolean Checked is stored as
                                ' "True" or "False".
                                preselected = FolderDialogTests.Node(p.TreeView1, "Personal Folders\Projects\Beta").Checked
                                FolderDialogTests.Node(p.TreeView1, "Personal Folders\Projects\Beta").Checked = False
                                FolderDialogTests.Node(p.TreeView1, "Personal Folders\Inbox").Checked = True
                                ' With Beta unticked and Inbox and Alpha ticked, the result should
                                ' be Alpha and Inbox only.
                                FolderDialogTests.Node(p.TreeView1, "Personal Folders\Projects\Alpha").Checked = True
                                Return Post(Sub() p.cmdOK.PerformClick())
                            End Function)
                   picked.Add(f.ShowIt())
               End Sub)
        Assert.Equal("True", preselected)
        ' Both runs returned True.
        Assert.Equal({True, True}, picked)
        Assert.Equal("Alpha,Inbox", FolderDialogTests.Names(m_chosen.Values))
    End Sub

    ' Every chooser in multiple mode, the caller's list holding Beta: Inbox ticked, Projects Ctrl-ticked,
    ' then Clear all leaves nothing ticked, and OK returns Calendar alone, ticked after it.
    <Fact>
    Public Sub ClearAllForgetsTheCtrlTickedFoldersInEveryChooser()
        ' Every chooser starts with the caller's list holding this folder.
        Const beta As String = "Personal Folders\Projects\Beta"
        Dim notes As New List(Of String)
        Dim list As Dictionary(Of String, CFolder) = Nothing
        ' Each entry sets up the ClearAll steps for its own dialog type, opens that chooser and
        ' returns the folders it chose. The loop below can then treat all five choosers the same
        ' way.
        Dim choosers As New List(Of Func(Of IEnumerable)) From {
            Function()
                ' Set up before the chooser is opened, with the ready test for this dialog type:
                ' frmChooseOutlookFolders counts as ready once Timer1 is off.
                ClearAll(Of frmChooseOutlookFolders)(Function(f) Not f.Timer1.Enabled, notes)
                ' PickOutlookFolders gets this dictionary, and the result is read back from it.
                list = New Dictionary(Of String, CFolder) From {{m_stores.Key(beta), m_stores.Entry(beta)}}
                Call New CExtendedMAPIProperties().PickOutlookFolders(m_stores.m_app, True, list, "Choose")
                Return list.Values
            End Function,
            Function()
                ' frmChooseOutlookFolders3 is taken as ready only once its tree is sorted as well
                ' as its timer stopped.
                ClearAll(Of frmChooseOutlookFolders3)(Function(f) f.TreeView1.Sorted AndAlso Not f.Timer1.Enabled, notes)
                list = New Dictionary(Of String, CFolder) From {{m_stores.Key(beta), m_stores.Entry(beta)}}
                Call New CExtendedMAPIProperties().PickOutlookFolders1(m_stores.m_app, True, list, "Choose")
                Return list.Values
            End Function,
            Function()
                ClearAll(Of frmChooseOutlookFolders5)(Function(f) Not f.Timer1.Enabled, notes)
                ' frmChooseOutlookFolders5 takes a Collection of CFolder instead of a dictionary,
                ' and its result is read from its folderList.
                Dim f5 As New frmChooseOutlookFolders5 With {.Application = m_stores.m_app, .SingleFolderOnly = False, .folderList = New Collection From {m_stores.Entry(beta)}, .MainLabel = "Choose"}
                f5.ShowIt()
                Return f5.folderList
            End Function,
            Function()
                ClearAll(Of frmChooseOutlookFoldersWithHistory)(Function(f) Not f.Timer1.Enabled, notes)
                ' The history dialog's result comes through m_chosen, from the FoldersChosen
                ' handler.
                Chooser(False, beta).ShowIt()
                Return m_chosen.Values
            End Function,
            Function()
                ' frmChooseOutlookFolders2 counts as ready as soon as it is open, and it is given
                ' no MainLabel.
                ClearAll(Of frmChooseOutlookFolders2)(Function(f) True, notes)
                Dim f2 As New frmChooseOutlookFolders2 With {.Application = m_stores.m_app, .SingleFolderOnly = False, .folderList = New Collection From {m_stores.Entry(beta)}}
                f2.ShowIt()
                Return f2.folderList
            End Function}
        ' Each chooser runs inside its own Ui.Run.
        For Each chooser As Func(Of IEnumerable) In choosers
            ' The note joins the sorted names, a "|", and whatever Ui.Boxes holds, joined by "|".
            ' With Ui.Boxes empty, the note is just "Calendar|".
            Ui.Run(Sub() notes.Add(FolderDialogTests.Names(chooser()) & "|" & String.Join("|", Ui.Boxes)))
        Next
        ' For five choosers, notes should read "0", "Calendar|" five times in a row. ClearAll's
        ' second step adds the tick count before the chooser returns, and the loop then adds the
        ' result. SelectMany flattens the repeated pairs into these ten strings.
        Assert.Equal(Enumerable.Repeat({"0", "Calendar|"}, 5).SelectMany(Function(n) n), notes)
    End Sub

    ' Once the open chooser T is ready: ticks Inbox, Ctrl-ticks Projects and presses Clear all; then
    ' notes the ticks left, ticks Calendar and presses OK.
    Private Shared Sub ClearAll(Of T As Form)(ByVal ready As Func(Of T, Boolean), ByVal notes As List(Of String))
        ' The first step fills f, and tree and press read it later, because the lambdas capture
        ' the variable rather than its value.
        Dim f As T = Nothing
        ' Finds TreeView1 by name among nested controls, because T is only known to be a Form.
        ' Find returns an array and the first match is used, so a dialog without such a control
        ' fails here with an index error.
        Dim tree As Func(Of TreeView) = Function() CType(f.Controls.Find("TreeView1", True)(0), TreeView)
        ' The same lookup for a button, with the click posted and True returned through Post.
        Dim press As Func(Of String, Boolean) = Function(name) Post(Sub() CType(f.Controls.Find(name, True)(0), Button).PerformClick())
        Ui.Steps(Function()
                     f = Ui.Open(Of T)()
                     ' Returns False until an instance of T is open and passes ready.
                     If f Is Nothing OrElse Not ready(f) Then Return False
                     FolderDialogTests.Node(tree(), "Personal Folders\Inbox").Checked = True
                     ' Ctrl is held only around the Projects tick, so Inbox is ticked the plain
                     ' way.
                     FolderDialogTests.HoldCtrl(True)
                     FolderDialogTests.Node(tree(), "Personal Folders\Projects").Checked = True
                     FolderDialogTests.HoldCtrl(False)
                     Return press("cmdClear")
                 End Function,
                 Function()
                     ' The count of ticked nodes after Clear all, stored as text; every chooser
                     ' must give "0".
                     notes.Add(CStr(tree().Nodes.Cast(Of TreeNode).Sum(Function(n) FolderDialogTests.Ticked(n))))
                     ' Calendar is ticked after the clear, so it should be the only folder
                     ' returned.
                     FolderDialogTests.Node(tree(), "Personal Folders\Calendar").Checked = True
                     Return press("cmdOK")
                 End Function)
    End Sub

    ''' <summary>
    ''' Escape in the tree closes the dialog and still raises FoldersChosen, with the caller's Beta
    ''' plus the ticked Inbox.
    ''' </summary>
    <Fact>
    Public Sub EscapeRaisesTheEventWithTheCurrentList()
        Dim f As frmChooseOutlookFoldersWithHistory = Nothing
        Ui.Run(Sub()
                   f = Chooser(False, "Personal Folders\Projects\Beta")
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                Node(f, "Personal Folders\Inbox").Checked = True
                                ' Escape pressed in the tree: the key-down message the tree gets from the display.
                                Dim key As Message = Message.Create(f.TreeView1.Handle, &H100, New IntPtr(Keys.Escape), IntPtr.Zero)
                                ' TreeView.WndProc is not public, so it is looked up with the
                                ' NonPublic and Instance flags. It is then invoked on f.TreeView1
                                ' with the message built above, so the tree and the dialog handle
                                ' Escape through the tree's own message handling.
                                GetType(TreeView).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.TreeView1, {key})
                                ' The step is done only once the dialog has hidden itself.
                                Return Not f.Visible
                            End Function)
                   f.ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        ' Beta from the caller's list and the ticked Inbox are both in the event's list.
        Assert.Equal("Beta,Inbox", FolderDialogTests.Names(m_chosen.Values))
    End Sub

    ' The caller's list keyed by index; ticking Projects leaves the history line of Alpha below it alone;
    ' Ctrl-ticking Projects over a ticked Alpha returns the whole branch, each folder once. Shown again, the
    ' dialog has one set of controls, its images and its own Inbox.
    <Fact>
    Public Sub IndexKeyedListBranchesAndHistoryAgreeAndTheDialogShowsAgain()
        ' Alpha's history line, whose tick state is read after Projects is ticked.
        SaveSetting(GetAppTitle(), m_section, "FolderHistory0", Line("Personal Folders\Projects\Alpha"))
        Dim f As frmChooseOutlookFoldersWithHistory = Nothing
        Dim first As String = ""
        Dim noted As String = ""
        Dim again As String = ""
        Ui.Run(Sub()
                   ' Chooser(False) with no paths makes m_given an empty dictionary. The next line
                   ' then gives the dialog a list keyed "0" instead of EntryID:StoreID.
                   f = Chooser(False)
                   f.folderList = New Dictionary(Of String, CFolder) From {{"0", m_stores.Entry("Personal Folders\Projects\Beta")}}
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Control and image counts at the first show, compared with the
                                ' second show at the end.
                                first = f.Controls.Count & "|" & f.ImageList1.Images.Count
                                Node(f, "Personal Folders\Projects").Expand()
                                ' A plain tick on Projects, without Ctrl. noted then shows that
                                ' Alpha's node and history line are still unticked.
                                Node(f, "Personal Folders\Projects").Checked = True
                                noted = Lines(f) & "|" & Node(f, "Personal Folders\Projects\Alpha").Checked
                                ' Projects is unticked again before Alpha is ticked and Projects
                                ' is Ctrl-ticked, so Alpha is ticked both on its own and as part
                                ' of the branch.
                                Node(f, "Personal Folders\Projects").Checked = False
                                Node(f, "Personal Folders\Projects\Alpha").Checked = True
                                FolderDialogTests.HoldCtrl(True)
                                Node(f, "Personal Folders\Projects").Checked = True
                                FolderDialogTests.HoldCtrl(False)
                                Return Post(Sub() f.cmdOK.PerformClick())
                            End Function)
                   f.ShowIt()
                   ' A new empty list for the second show of the same dialog object.
                   f.folderList = New Dictionary(Of String, CFolder)
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' The third part checks that the selected node belongs to this
                                ' dialog's own tree.
                                again = f.Controls.Count & "|" & f.ImageList1.Images.Count & "|" & (f.TreeView1.SelectedNode.TreeView Is f.TreeView1)
                                Return Post(Sub() f.cmdCancel.PerformClick())
                            End Function)
                   f.ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        ' Beta's line is ticked from the "0"-keyed list, Alpha's line is unticked, and the Alpha
        ' node is unticked.
        Assert.Equal("+" & Line("Personal Folders\Projects\Beta") & "|-" & Line("Personal Folders\Projects\Alpha") & "|False", noted)
        ' The branch under Projects (Projects, Alpha, Old, Beta) with no name twice, though Alpha
        ' was also ticked alone and Beta was already in the list under key "0".
        Assert.Equal("Alpha,Beta,Old,Projects", FolderDialogTests.Names(m_chosen.Values))
        ' The second show has the same counts as the first, and its selection is in f.TreeView1.
        Assert.Equal(first & "|True", again)
    End Sub

    ' The caller's Calendar is ticked while the tree loads, so no node is selected or expanded.
    <Fact>
    Public Sub NewFolderWithNoFolderSelectedAsksForOne()
        ' The history dialog with Calendar preselected; the first step presses New Folder only
        ' once the tree has no selected node.
        Ui.Run(Sub()
                   Dim f As frmChooseOutlookFoldersWithHistory = Chooser(False, "Personal Folders\Calendar")
                   Ui.Steps(Function() Ready(f) AndAlso f.TreeView1.SelectedNode Is Nothing AndAlso Post(Sub() f.cmdNewFolder.PerformClick()),
                            Function() Ui.Boxes.Count = 1 AndAlso Post(Sub() f.cmdCancel.PerformClick()))
                   f.ShowIt()
               End Sub)
        ' The request for a parent folder is the only text expected.
        Assert.Equal({"Please select the folder that will hold the new folder."}, Ui.Boxes)
    End Sub

    ''' <summary>
    ''' Returns False while frmNewOutlookFolder is not open. Once it is, types the name and clicks
    ''' its OK directly, without posting.
    ''' </summary>
    Private Shared Function NameTheNewFolder(ByVal name As String) As Boolean
        Dim d As frmNewOutlookFolder = Ui.Open(Of frmNewOutlookFolder)()
        If d IsNot Nothing Then d.txtFolderName.Text = name : d.cmdOK.PerformClick()
        Return d IsNot Nothing
    End Function

    ''' <summary>
    ''' Same as FolderDialogTests.Post, so steps here read the same way as there.
    ''' </summary>
    Private Shared Function Post(ByVal action As Action) As Boolean
        Return FolderDialogTests.Post(action)
    End Function
End Class
