Imports System.Reflection
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports DraneLor

' The folder dialogs opened over stand-in stores and driven while they are shown; the other dialogs'
' tests build the same stores through an instance of this class and use its Friend helpers. The default store
' "Personal Folders" has Projects with Alpha (and Alpha\Old) and Beta; a second store "Archive" has 2019.
Public Class FolderDialogTests
    Implements IDisposable

    ''' <summary>
    ''' One Outlook application per test class instance; the history tests reach it through their
    ''' m_stores.
    ''' </summary>
    Friend m_app As New Outlook.Application
    ''' <summary>
    ''' The MAPI namespace. Its Folders collection, which is 1-based, holds Personal Folders at
    ''' index 1 and, after the constructor, Archive at index 2.
    ''' </summary>
    Friend m_ns As Outlook.NameSpace = m_app.GetNamespace("MAPI")
    ''' <summary>
    ''' Used only in the constructor, to add Alpha, Old and Beta.
    ''' </summary>
    Private m_projects As Outlook.MAPIFolder

    ''' <summary>
    ''' Adds the Archive store, builds Projects\Alpha\Old and Projects\Beta in the default store and
    ''' 2019 in Archive. It then turns the native picker off, so the dialogs' own trees are used
    ''' unless a test sets it to "1".
    ''' </summary>
    Public Sub New()
        ' Added first, so that Folders.Item(2) below is the Archive store.
        m_ns.AddStore("C:\data\Archive.pst")
        m_projects = m_ns.Folders.Item(1).Folders.Add("Projects")
        ' Folders.Add returns the new folder, which lets Alpha take Old in the same line.
        m_projects.Folders.Add("Alpha").Folders.Add("Old")
        m_projects.Folders.Add("Beta")
        m_ns.Folders.Item(2).Folders.Add("2019")
        SaveSetting(GetAppTitle(), m_section, "UseNativeOutlookPickFolders", "0")
    End Sub

    ' Leaves the settings the dialogs read or write as other tests expect them.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Reset here because several tests set it to "1".
        SaveSetting(GetAppTitle(), m_section, "UseNativeOutlookPickFolders", "0")
        ' Three MRU lists of fifteen settings each. Only those present are deleted, since
        ' DeleteSetting raises an error for a missing key.
        For Each name As String In {"MRUFolder", "MRUEntryId", "MRUStoreId"}
            For i As Integer = 1 To 15
                If GetSetting(GetAppTitle(), m_section, name & i) <> "" Then DeleteSetting(GetAppTitle(), m_section, name & i)
            Next
        Next
    End Sub

    ' The Outlook folder at a path below the stores, e.g. "Personal Folders\Projects\Beta".
    Friend Function Folder(ByVal path As String) As Outlook.MAPIFolder
        ' The first part picks the store, and each later part is a folder name looked up one level
        ' down. For "Personal Folders\Projects\Beta" it takes store 1, then Projects, then Beta.
        Dim parts() As String = path.Split("\"c)
        ' Only "Archive" selects the second store; any other first part, whatever its text,
        ' selects the first.
        Dim f As Outlook.MAPIFolder = m_ns.Folders.Item(If(parts(0) = "Archive", 2, 1))
        ' A one-part path returns the store root itself.
        For i As Integer = 1 To parts.Length - 1
            f = f.Folders.Item(parts(i))
        Next
        Return f
    End Function

    ''' <summary>
    ''' The key form the dialogs' results use: the EntryID, a colon, then the StoreID. The path is
    ''' resolved twice.
    ''' </summary>
    Friend Function Key(ByVal path As String) As String
        Return Folder(path).EntryID & ":" & Folder(path).StoreID
    End Function

    Friend Function Entry(ByVal path As String) As CFolder
        ' A CFolder built from a fresh lookup for each property.
        Return New CFolder With {.Name = Folder(path).Name, .EntryId = Folder(path).EntryID, .StoreId = Folder(path).StoreID}
    End Function

    ' The loaded tree node at a full path, or Nothing.
    Friend Shared Function Node(ByVal tree As TreeView, ByVal path As String, Optional ByVal nodes As TreeNodeCollection = Nothing) As TreeNode
        ' Depth-first search over loaded nodes: from the tree's roots at first, then from each
        ' node's children on the recursive calls. Returns the first node whose FullPath matches;
        ' FullPath joins the node texts with the tree's path separator, "\" by default.
        For Each n As TreeNode In If(nodes, tree.Nodes)
            If n.FullPath = path Then Return n
            ' Only nodes already in the tree are searched, so children still under a collapsed
            ' placeholder are not found.
            Dim found As TreeNode = Node(tree, path, n.Nodes)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ' The shown dialog, once its start-up timer has run: checks and selections count from then on.
    Private Shared Function Ready(ByRef f As frmChooseOutlookFolders) As Boolean
        ' ByRef, so the caller's f is set to the dialog PickOutlookFolders opened, which the test
        ' never built itself.
        f = Ui.Open(Of frmChooseOutlookFolders)()
        Return f IsNot Nothing AndAlso Not f.Timer1.Enabled
    End Function

    ''' <summary>
    ''' The same for frmChooseOutlookFolders5.
    ''' </summary>
    Private Shared Function Ready(ByRef f As frmChooseOutlookFolders5) As Boolean
        f = Ui.Open(Of frmChooseOutlookFolders5)()
        Return f IsNot Nothing AndAlso Not f.Timer1.Enabled
    End Function

    ' Runs action after the current step, so a message box or dialog it opens does not run the step again.
    Friend Shared Function Post(ByVal action As Action) As Boolean
        ' BeginInvoke queues the action on the message loop of the thread that owns OpenForms(0),
        ' so at least one form must be open. Returning True lets a step end in "condition AndAlso
        ' Post(...)", which is True once the condition holds and the action is queued.
        Application.OpenForms(0).BeginInvoke(action)
        Return True
    End Function

    ' Holds (or releases) the Ctrl key as Control.ModifierKeys sees it under Mono's X11 driver.
    Friend Shared Sub HoldCtrl(ByVal down As Boolean)
        ' Private members of the X11 driver, both static and instance, are read through these
        ' flags.
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance
        Dim x11 As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11")
        ' Instance holds the driver object, and its Keyboard field holds the key state.
        Dim keyboard As Object = x11.GetField("Keyboard", flags).GetValue(x11.GetField("Instance", flags).GetValue(Nothing))
        ' The table is an array, so writing an element below changes the driver's own key state.
        Dim table() As Byte = keyboard.GetType().GetField("key_state_table", flags).GetValue(keyboard)
        ' Indexed by the ControlKey code: &H80 while held, 0 after release.
        table(Keys.ControlKey) = If(down, &H80, 0)
    End Sub

    ''' <summary>
    ''' Builds an frmChooseOutlookFolders5 with the given mode, Collection and the label "Choose".
    ''' The Collection object is the caller's list the tests inspect.
    ''' </summary>
    Private Function Chooser5(ByVal singleFolder As Boolean, ByVal folders As Collection) As frmChooseOutlookFolders5
        Dim f As New frmChooseOutlookFolders5
        f.Application = m_app
        f.SingleFolderOnly = singleFolder
        f.folderList = folders
        f.MainLabel = "Choose"
        Return f
    End Function

    ''' <summary>
    ''' Like Chooser5, but with no MainLabel.
    ''' </summary>
    Private Function Chooser2(ByVal singleFolder As Boolean, ByVal folders As Collection) As frmChooseOutlookFolders2
        Dim f As New frmChooseOutlookFolders2
        f.Application = m_app
        f.SingleFolderOnly = singleFolder
        f.folderList = folders
        Return f
    End Function

    ''' <summary>
    ''' Counts this node if ticked, plus every ticked node below it at any depth; a ticked node with
    ''' two ticked children gives 3.
    ''' </summary>
    Friend Shared Function Ticked(ByVal n As TreeNode) As Integer
        Return If(n.Checked, 1, 0) + n.Nodes.Cast(Of TreeNode).Sum(Function(c) Ticked(c))
    End Function

    ''' <summary>
    ''' Sorted names joined by commas, so the order of choosing does not matter: {Inbox, Alpha}
    ''' gives "Alpha,Inbox", and an empty list gives "".
    ''' </summary>
    Friend Shared Function Names(ByVal folders As IEnumerable) As String
        Return String.Join(",", folders.Cast(Of CFolder)().Select(Function(c) c.Name).OrderBy(Function(n) n))
    End Function

    ''' <summary>
    ''' PickOutlookFolders in single mode. Checks the title, label and placeholder before expanding,
    ''' then picks Beta and checks the result and the MRU setting.
    ''' </summary>
    <Fact>
    Public Sub PickOneFolderAfterExpandingRecordsItAsRecent()
        Dim list As New Dictionary(Of String, CFolder)
        Dim picked As Boolean
        Dim f As frmChooseOutlookFolders = Nothing
        Dim shown As String = ""
        Ui.Run(Sub()
                   ' The steps are set up before PickOutlookFolders opens the dialog, and Ready
                   ' fills f with it.
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Records the title, the label passed to the call, Archive's
                                ' placeholder child, and how many nodes Personal Folders has at
                                ' load.
                                shown = f.Text & "|" & f.lblMain.Text & "|" & Node(f.TreeView1, "Archive").FirstNode.Text & "|" & Node(f.TreeView1, "Personal Folders").Nodes.Count
                                Node(f.TreeView1, "Archive").Expand()
                                Node(f.TreeView1, "Personal Folders\Projects").Expand()
                                Return True
                            End Function,
                            Function()
                                ' After expanding: Archive's node count, and whether 2019 can now
                                ' be found.
                                shown &= "|" & Node(f.TreeView1, "Archive").Nodes.Count & "|" & (Node(f.TreeView1, "Archive\2019") IsNot Nothing)
                                f.TreeView1.SelectedNode = Node(f.TreeView1, "Personal Folders\Projects\Beta")
                                ' Clicked directly in the step, not posted.
                                f.cmdOK.PerformClick()
                                Return True
                            End Function)
                   picked = New CExtendedMAPIProperties().PickOutlookFolders(m_app, False, list, "Choose a folder")
               End Sub)
        Assert.Empty(Ui.Boxes)
        ' Both node counts are 14, and 2019 was loaded by the expand.
        Assert.Equal("Choose Outlook Folders|Choose a folder|Expanding subfolders...|14|14|True", shown)
        ' picked is PickOutlookFolders' own result.
        Assert.True(picked)
        ' The caller's dictionary now holds only Beta, keyed EntryID:StoreID.
        Assert.Equal(Key("Personal Folders\Projects\Beta"), list.Keys.Single())
        Assert.Equal("Beta", list.Values.Single().Name)
        Assert.Equal("\\Personal Folders\Projects\Beta", GetSetting(GetAppTitle(), m_section, "MRUFolder1"))
    End Sub

    ''' <summary>
    ''' Multiple mode: plain ticks on Inbox and Alpha, a Ctrl tick on Projects, and a refused Outbox
    ''' tick.
    ''' </summary>
    <Fact>
    Public Sub TickTwoAndACtrlTickedParentReturnsThemWithItsSubfoldersButNotTheOutbox()
        Dim list As New Dictionary(Of String, CFolder)
        Dim picked As Boolean
        Dim f As frmChooseOutlookFolders = Nothing
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                Node(f.TreeView1, "Personal Folders\Projects").Expand()
                                Node(f.TreeView1, "Personal Folders\Inbox").Checked = True
                                Node(f.TreeView1, "Personal Folders\Projects\Alpha").Checked = True
                                HoldCtrl(True)
                                Node(f.TreeView1, "Personal Folders\Projects").Checked = True
                                HoldCtrl(False)
                                ' The Outbox tick is posted as the step's last act, because it is
                                ' refused with a message.
                                Return Post(Sub() Node(f.TreeView1, "Personal Folders\Outbox").Checked = True)
                            End Function,
                            Function() Post(Sub() f.cmdOK.PerformClick()))
                   picked = New CExtendedMAPIProperties().PickOutlookFolders(m_app, True, list, "Choose folders")
               End Sub)
        Assert.Equal({"This folder cannot be selected.  Please choose another folder."}, Ui.Boxes)
        Assert.True(picked)
        ' The branch under the Ctrl-ticked Projects (Projects, Alpha, Old, Beta) plus Inbox.
        ' Alpha, ticked both ways, appears once, and Outbox not at all.
        Assert.Equal("Alpha,Beta,Inbox,Old,Projects", Names(list.Values))
        ' Old is two levels below Projects and Alpha was never expanded, yet Old's key is in the
        ' result.
        Assert.Contains(Key("Personal Folders\Projects\Alpha\Old"), list.Keys)
    End Sub

    ''' <summary>
    ''' Selecting a store root or the Outbox is refused, selecting Drafts warns first, and Drafts is
    ''' returned after OK.
    ''' </summary>
    <Fact>
    Public Sub StoreRootAndOutboxAreRefusedAndDraftsIsTakenAfterAWarning()
        Dim list As New Dictionary(Of String, CFolder)
        Dim f As frmChooseOutlookFolders = Nothing
        Ui.Run(Sub()
                   ' Each selection is posted, since each brings up a message.
                   Ui.Steps(Function() Ready(f) AndAlso Post(Sub() f.TreeView1.SelectedNode = Node(f.TreeView1, "Archive")),
                            Function() Post(Sub() f.TreeView1.SelectedNode = Node(f.TreeView1, "Personal Folders\Outbox")),
                            Function() Post(Sub() f.TreeView1.SelectedNode = Node(f.TreeView1, "Personal Folders\Drafts")),
                            Function() f.TreeView1.SelectedNode.Text = "Drafts" AndAlso Post(Sub() f.cmdOK.PerformClick()))
                   Call New CExtendedMAPIProperties().PickOutlookFolders(m_app, False, list, "Choose a folder")
               End Sub)
        ' Two refusals, one each for Archive and Outbox, then the Drafts warning.
        Assert.Equal({"This folder cannot be selected.  Please choose another folder.",
                      "This folder cannot be selected.  Please choose another folder.",
                      "Warning: This folder can be selected, but it is not recommended.  Are you sure you want to select this folder?"}, Ui.Boxes)
        ' Only Drafts ends up in the list.
        Assert.Equal(Key("Personal Folders\Drafts"), list.Keys.Single())
    End Sub

    ''' <summary>
    ''' New Folder under the selected Projects: the naming dialog's label names the parent, and the
    ''' folder is made, selected and returned on OK.
    ''' </summary>
    <Fact>
    Public Sub NewFolderIsCreatedInTheStoreAndSelected()
        Dim list As New Dictionary(Of String, CFolder)
        Dim f As frmChooseOutlookFolders = Nothing
        Dim label As String = ""
        Ui.Run(Sub()
                   Ui.Steps(Function() Ready(f) AndAlso Post(Sub() f.TreeView1.SelectedNode = Node(f.TreeView1, "Personal Folders\Projects")),
                            Function() f.TreeView1.SelectedNode.Text = "Projects" AndAlso Post(Sub() f.cmdNewFolder.PerformClick()),
                            Function()
                                Dim d As frmNewOutlookFolder = Ui.Open(Of frmNewOutlookFolder)()
                                If d Is Nothing Then Return False
                                ' Read before the name is typed; it must quote the parent folder's
                                ' name.
                                label = d.lblMain.Text
                                d.txtFolderName.Text = "Reports"
                                d.cmdOK.PerformClick()
                                Return True
                            End Function,
                            Function() f.TreeView1.SelectedNode.FullPath = "Personal Folders\Projects\Reports" AndAlso Post(Sub() f.cmdOK.PerformClick()))
                   Call New CExtendedMAPIProperties().PickOutlookFolders(m_app, False, list, "Choose a folder")
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal("Name of the new mail folder in ""Projects"":", label)
        ' Key reads the folder from the store, so this also shows that Reports was created there.
        Assert.Equal(Key("Personal Folders\Projects\Reports"), list.Keys.Single())
    End Sub

    ''' <summary>
    ''' The caller's Beta is shown ticked. After Inbox is ticked and the dialog cancelled,
    ''' PickOutlookFolders returns False and the caller's dictionary is unchanged.
    ''' </summary>
    <Fact>
    Public Sub PreselectedFolderIsShownTickedAndCancelLeavesTheCallersList()
        Dim list As New Dictionary(Of String, CFolder) From {{Key("Personal Folders\Projects\Beta"), Entry("Personal Folders\Projects\Beta")}}
        ' A second reference to the same dictionary, for the Assert.Same below.
        Dim given As Dictionary(Of String, CFolder) = list
        Dim picked As Boolean
        Dim f As frmChooseOutlookFolders = Nothing
        Dim ticked As Boolean
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ticked = Node(f.TreeView1, "Personal Folders\Projects\Beta").Checked
                                Node(f.TreeView1, "Personal Folders\Inbox").Checked = True
                                Return Post(Sub() f.cmdCancel.PerformClick())
                            End Function)
                   picked = New CExtendedMAPIProperties().PickOutlookFolders(m_app, True, list, "Choose folders")
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.True(ticked)
        Assert.False(picked)
        ' The same object, still holding Beta alone: the Inbox tick was not written into it.
        Assert.Same(given, list)
        Assert.Equal(Key("Personal Folders\Projects\Beta"), list.Keys.Single())
    End Sub

    ''' <summary>
    ''' Clear all unticks the preselected 2019 and the ticked Inbox alike, so OK returns an empty
    ''' list.
    ''' </summary>
    <Fact>
    Public Sub ClearAllUnticksEverything()
        Dim list As New Dictionary(Of String, CFolder) From {{Key("Archive\2019"), Entry("Archive\2019")}}
        Dim f As frmChooseOutlookFolders = Nothing
        Dim count As Integer
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                Node(f.TreeView1, "Personal Folders\Inbox").Checked = True
                                f.cmdClear.PerformClick()
                                ' Counted right after the direct click.
                                count = f.TreeView1.Nodes.Cast(Of TreeNode).Sum(Function(n) Ticked(n))
                                Return Post(Sub() f.cmdOK.PerformClick())
                            End Function)
                   Call New CExtendedMAPIProperties().PickOutlookFolders(m_app, True, list, "Choose folders")
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal(0, count)
        ' The caller's 2019 is gone too, since Clear all took it off before OK.
        Assert.Empty(list)
    End Sub

    <Fact>
    Public Sub NativePickerOpensPreselectedRefusesARootAndReturnsTheTickedFolders()
        ' Native picker on; Dispose puts it back to "0".
        SaveSetting(GetAppTitle(), m_section, "UseNativeOutlookPickFolders", "1")
        Dim list As New Dictionary(Of String, CFolder) From {{Key("Personal Folders\Calendar"), Entry("Personal Folders\Calendar")}}
        Dim picked As Boolean
        Dim p As Outlook.FolderPicker = Nothing
        Dim shown As DateTime
        Dim preselected As Boolean
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                p = Ui.Open(Of Outlook.FolderPicker)()
                                ' The time the picker was first found, for the 300 ms wait in the
                                ' next step.
                                shown = DateTime.Now
                                Return p IsNot Nothing
                            End Function,
                            Function() DateTime.Now > shown.AddMilliseconds(300) AndAlso Post(Sub() p.TreeView1.SelectedNode = Node(p.TreeView1, "Archive")),
                            Function()
                                ' Refused: the box was shown and OK is off.
                                If Ui.Boxes.Count = 0 OrElse p.cmdOK.Enabled Then Return False
                                ' Read after the refusal; the caller's Calendar should be ticked
                                ' in the picker.
                                preselected = Node(p.TreeView1, "Personal Folders\Calendar").Checked
                                ' Alpha is ticked and selected, so it can be returned together
                                ' with the preselected Calendar.
                                Node(p.TreeView1, "Personal Folders\Projects\Alpha").Checked = True
                                p.TreeView1.SelectedNode = Node(p.TreeView1, "Personal Folders\Projects\Alpha")
                                Return Post(Sub() p.cmdOK.PerformClick())
                            End Function)
                   picked = New CExtendedMAPIProperties().PickOutlookFolders(m_app, True, list, "Choose folders")
               End Sub)
        ' (The picker may also refuse the store root it selects on taking the focus.)
        Assert.NotEmpty(Ui.Boxes)
        ' Any number of boxes is accepted, as long as every one is the root refusal.
        Assert.All(Ui.Boxes, Sub(b) Assert.Equal("Root mailbox folders cannot be selected.  Please choose another folder.", b))
        Assert.True(preselected)
        Assert.True(picked)
        ' The sort key k <> Calendar's key is False for Calendar and True for Alpha, and False
        ' sorts first. Calendar therefore comes first, whatever order the dictionary keeps.
        Assert.Equal({Key("Personal Folders\Calendar"), Key("Personal Folders\Projects\Alpha")}, list.Keys.OrderBy(Function(k) k <> Key("Personal Folders\Calendar")))
    End Sub

    ' Both choosers with New Folder, left with no folder selected: a tree selects its top node when it
    ' gets the focus, so it is kept from taking it; the caller's folder (a store root, shown as the
    ' Inbox; Calendar) is ticked without being selected.
    <Fact>
    Public Sub NewFolderWithNoFolderSelectedAsksForOne()
        Dim f As frmChooseOutlookFolders = Nothing
        Ui.Run(Sub()
                   ' Built directly and shown with ShowIt rather than through PickOutlookFolders,
                   ' with SingleFolderOnly left unset.
                   f = New frmChooseOutlookFolders With {.Application = m_app, .MainLabel = "Choose"}
                   ' The Archive store root, keyed EntryID:StoreID.
                   f.folderList = New Dictionary(Of String, CFolder) From {{Key("Archive"), Entry("Archive")}}
                   f.TreeView1.TabStop = False
                   ' New Folder is pressed as soon as the dialog is ready.
                   Ui.Steps(Function() Ready(f) AndAlso Post(Sub() f.cmdNewFolder.PerformClick()),
                            Function() Ui.Boxes.Count = 1 AndAlso Post(Sub() f.cmdCancel.PerformClick()))
                   f.ShowIt()
               End Sub)
        ' Only the request for a parent folder.
        Assert.Equal({"Please select the folder that will hold the new folder."}, Ui.Boxes)
        Dim f5 As frmChooseOutlookFolders5 = Nothing
        Ui.Run(Sub()
                   ' Chooser5 with Calendar given, put through the same check.
                   f5 = Chooser5(False, New Collection From {Entry("Personal Folders\Calendar")})
                   f5.TreeView1.TabStop = False
                   Ui.Steps(Function() Ready(f5) AndAlso Post(Sub() f5.cmdNewFolder.PerformClick()),
                            Function() Ui.Boxes.Count = 1 AndAlso Post(Sub() f5.cmdCancel.PerformClick()))
                   f5.ShowIt()
               End Sub)
        Assert.Equal({"Please select the folder that will hold the new folder."}, Ui.Boxes)
    End Sub
    <Fact>
    Public Sub Chooser5PicksOneFolderAfterExpandingAndRefusingARoot()
        Dim f As frmChooseOutlookFolders5 = Nothing
        Dim chosen As Collection = Nothing
        Dim loaded As String = ""
        Ui.Run(Sub()
                   ' Single mode with an empty Collection.
                   f = Chooser5(True, New Collection)
                   AddHandler f.FoldersChosen, Sub(ByRef c As Collection) chosen = c
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' Inbox is selected at load, and Archive's first child is still
                                ' the placeholder.
                                loaded = f.TreeView1.SelectedNode.FullPath & "|" & Node(f.TreeView1, "Archive").FirstNode.Text
                                Node(f.TreeView1, "Archive").Expand()
                                Node(f.TreeView1, "Personal Folders\Projects").Expand()
                                ' Selecting the Archive root is refused with one message; the next
                                ' step waits for it before selecting Beta.
                                Return Post(Sub() f.TreeView1.SelectedNode = Node(f.TreeView1, "Archive"))
                            End Function,
                            Function() Ui.Boxes.Count = 1 AndAlso Post(Sub() f.TreeView1.SelectedNode = Node(f.TreeView1, "Personal Folders\Projects\Beta")),
                            Function() f.TreeView1.SelectedNode.Text = "Beta" AndAlso Post(Sub() f.cmdOK.PerformClick()))
                   f.ShowIt()
               End Sub)
        Assert.Equal({"This folder cannot be selected.  Please choose another folder."}, Ui.Boxes)
        Assert.Equal("Personal Folders\Inbox|Expanding subfolders...", loaded)
        ' The single chosen folder, taken from the event's Collection.
        Assert.Equal(Folder("Personal Folders\Projects\Beta").EntryID, chosen.Cast(Of CFolder).Single().EntryId)
        ' The event passes the dialog's own folderList object.
        Assert.Same(chosen, f.folderList)
        Assert.Equal("\\Personal Folders\Projects\Beta", GetSetting(GetAppTitle(), m_section, "MRUFolder1"))
        ' Shown again with the folder cache flushed and no folder given: the reloaded Inbox is bold and selected.
        Dim inbox As Boolean
        ' The second show runs with the folder cache flushed.
        SaveSetting(GetAppTitle(), m_section, "FlushOutlookFolderCache", "True")
        Ui.Run(Sub()
                   ' A new empty list on the same dialog object.
                   f.folderList = New Collection
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                ' The selected node must be the Inbox node found in the reloaded
                                ' tree, and drawn in a bold font.
                                inbox = f.TreeView1.SelectedNode Is Node(f.TreeView1, "Personal Folders\Inbox") AndAlso f.TreeView1.SelectedNode.NodeFont.Bold
                                Return Post(Sub() f.cmdCancel.PerformClick())
                            End Function)
                   f.ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.True(inbox)
    End Sub

    ''' <summary>
    ''' Preselected Calendar is ticked; then plain ticks on Inbox and Alpha, a Ctrl tick on
    ''' Projects, and a refused Outbox tick.
    ''' </summary>
    <Fact>
    Public Sub Chooser5ShowsThePreselectedFolderTickedAndReturnsTheTickedOnesWithTheSubfoldersWanted()
        Dim f As frmChooseOutlookFolders5 = Nothing
        Dim chosen As Collection = Nothing
        Dim preselected As Boolean
        Ui.Run(Sub()
                   f = Chooser5(False, New Collection From {Entry("Personal Folders\Calendar")})
                   AddHandler f.FoldersChosen, Sub(ByRef c As Collection) chosen = c
                   Ui.Steps(Function()
                                If Not Ready(f) Then Return False
                                preselected = Node(f.TreeView1, "Personal Folders\Calendar").Checked
                                Node(f.TreeView1, "Personal Folders\Inbox").Checked = True
                                Node(f.TreeView1, "Personal Folders\Projects").Expand()
                                Node(f.TreeView1, "Personal Folders\Projects\Alpha").Checked = True
                                HoldCtrl(True)
                                Node(f.TreeView1, "Personal Folders\Projects").Checked = True
                                HoldCtrl(False)
                                Return Post(Sub() Node(f.TreeView1, "Personal Folders\Outbox").Checked = True)
                            End Function,
                            Function() Post(Sub() f.cmdOK.PerformClick()))
                   f.ShowIt()
               End Sub)
        Assert.Equal({"This folder cannot be selected.  Please choose another folder."}, Ui.Boxes)
        Assert.True(preselected)
        ' Calendar and Inbox plus the Projects branch, each name once.
        Assert.Equal("Alpha,Beta,Calendar,Inbox,Old,Projects", Names(chosen))
    End Sub

    ''' <summary>
    ''' New folder Reports under Projects is ticked, cleared with the rest, and then the dialog is
    ''' cancelled.
    ''' </summary>
    <Fact>
    Public Sub Chooser5CreatesANewFolderClearsAllAndCancelChoosesNothing()
        Dim f As frmChooseOutlookFolders5 = Nothing
        Dim chosen As Collection = Nothing
        Dim count As Integer
        Ui.Run(Sub()
                   f = Chooser5(False, New Collection From {Entry("Archive\2019")})
                   AddHandler f.FoldersChosen, Sub(ByRef c As Collection) chosen = c
                   Ui.Steps(Function() Ready(f) AndAlso Post(Sub() f.TreeView1.SelectedNode = Node(f.TreeView1, "Personal Folders\Projects")),
                            Function() f.TreeView1.SelectedNode.Text = "Projects" AndAlso Post(Sub() f.cmdNewFolder.PerformClick()),
                            Function()
                                Dim d As frmNewOutlookFolder = Ui.Open(Of frmNewOutlookFolder)()
                                If d Is Nothing Then Return False
                                d.txtFolderName.Text = "Reports"
                                d.cmdOK.PerformClick()
                                Return True
                            End Function,
                            Function()
                                ' Waits until the new folder is the selected node.
                                If f.TreeView1.SelectedNode.FullPath <> "Personal Folders\Projects\Reports" Then Return False
                                f.TreeView1.SelectedNode.Checked = True
                                ' Clicked directly, so the count below follows Clear all at once.
                                f.cmdClear.PerformClick()
                                count = f.TreeView1.Nodes.Cast(Of TreeNode).Sum(Function(n) Ticked(n))
                                Return Post(Sub() f.cmdCancel.PerformClick())
                            End Function)
                   f.ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal("Reports", Folder("Personal Folders\Projects\Reports").Name)
        Assert.Equal(0, count)
        ' Empty, not Nothing: Assert.Empty fails on Nothing, so Cancel must raise FoldersChosen
        ' with an empty Collection.
        Assert.Empty(chosen)
    End Sub

    ''' <summary>
    ''' Native picker from frmChooseOutlookFolders5 in single mode: it opens on Beta, refuses the
    ''' Archive root and returns 2019.
    ''' </summary>
    <Fact>
    Public Sub Chooser5NativePickerOpensPreselectedRefusesARootAndReturnsTheChosenFolder()
        SaveSetting(GetAppTitle(), m_section, "UseNativeOutlookPickFolders", "1")
        Dim f As frmChooseOutlookFolders5 = Nothing
        Dim p As Outlook.FolderPicker = Nothing
        Dim chosen As Collection = Nothing
        Dim shown As DateTime
        Dim preselected As String = ""
        Dim picked As Boolean
        Ui.Run(Sub()
                   f = Chooser5(True, New Collection From {Entry("Personal Folders\Projects\Beta")})
                   AddHandler f.FoldersChosen, Sub(ByRef c As Collection) chosen = c
                   Ui.Steps(Function()
                                p = Ui.Open(Of Outlook.FolderPicker)()
                                shown = DateTime.Now
                                Return p IsNot Nothing
                            End Function,
                            Function()
                                ' The selection is read only 300 ms after the picker was found.
                                If DateTime.Now < shown.AddMilliseconds(300) Then Return False
                                preselected = p.TreeView1.SelectedNode.FullPath
                                Return Post(Sub() p.TreeView1.SelectedNode = Node(p.TreeView1, "Archive"))
                            End Function,
                            Function() Ui.Boxes.Count > 0 AndAlso Not p.cmdOK.Enabled AndAlso Post(Sub() p.TreeView1.SelectedNode = Node(p.TreeView1, "Archive\2019")),
                            Function() p.cmdOK.Enabled AndAlso Post(Sub() p.cmdOK.PerformClick()))
                   picked = f.ShowIt()
               End Sub)
        ' (The picker may also refuse the store root it selects on taking the focus.)
        Assert.NotEmpty(Ui.Boxes)
        Assert.All(Ui.Boxes, Sub(b) Assert.Equal("Root mailbox folders cannot be selected.  Please choose another folder.", b))
        ' The picker opened with the caller's Beta selected.
        Assert.Equal("Personal Folders\Projects\Beta", preselected)
        Assert.True(picked)
        ' 2019 is the single folder in the event's Collection.
        Assert.Equal(Folder("Archive\2019").EntryID, chosen.Cast(Of CFolder).Single().EntryId)
    End Sub
    ''' <summary>
    ''' frmChooseOutlookFolders2 in single mode picks Alpha\Old after expanding its parents, and
    ''' records the pick in LastFolderChosen.
    ''' </summary>
    <Fact>
    Public Sub Chooser2PicksAFolderLoadedByExpanding()
        Dim f As frmChooseOutlookFolders2 = Nothing
        Dim folders As New Collection
        Dim picked As Boolean
        Ui.Run(Sub()
                   f = Chooser2(True, folders)
                   Ui.Steps(Function()
                                ' No timer check: the step goes ahead as soon as the dialog is
                                ' open.
                                If Ui.Open(Of frmChooseOutlookFolders2)() Is Nothing Then Return False
                                Node(f.TreeView1, "Personal Folders").Expand()
                                Node(f.TreeView1, "Personal Folders\Projects").Expand()
                                ' Old is selected directly, two levels below Projects, and OK is
                                ' then posted.
                                f.TreeView1.SelectedNode = Node(f.TreeView1, "Personal Folders\Projects\Alpha\Old")
                                Return Post(Sub() f.cmdOK.PerformClick())
                            End Function)
                   picked = f.ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.True(picked)
        ' The caller's Collection, passed through Chooser2, holds the one folder.
        Assert.Equal(Folder("Personal Folders\Projects\Alpha\Old").EntryID, folders.Cast(Of CFolder).Single().EntryId)
        ' Stored with a leading "\\", like the MRU settings.
        Assert.Equal("\\Personal Folders\Projects\Alpha\Old", GetSetting(GetAppTitle(), m_section, "LastFolderChosen"))
    End Sub

    ''' <summary>
    ''' Multiple mode with Calendar preselected; checks the result, and that a second, cancelled
    ''' show returns False.
    ''' </summary>
    <Fact>
    Public Sub Chooser2ShowsThePreselectedFolderTickedAndReturnsTheTickedOnesWithTheSubfoldersWanted()
        Dim f As frmChooseOutlookFolders2 = Nothing
        Dim folders As New Collection From {Entry("Personal Folders\Calendar")}
        Dim preselected As Boolean
        ' Starts True, so the Assert.False later shows that ShowIt really returned False.
        Dim again As Boolean = True
        Ui.Run(Sub()
                   f = Chooser2(False, folders)
                   Ui.Steps(Function()
                                If Ui.Open(Of frmChooseOutlookFolders2)() Is Nothing Then Return False
                                preselected = Node(f.TreeView1, "Personal Folders\Calendar").Checked
                                Node(f.TreeView1, "Personal Folders\Inbox").Checked = True
                                Node(f.TreeView1, "Personal Folders").Expand()
                                Node(f.TreeView1, "Personal Folders\Projects\Alpha").Checked = True
                                HoldCtrl(True)
                                Node(f.TreeView1, "Personal Folders\Projects").Checked = True
                                HoldCtrl(False)
                                Return Post(Sub() f.cmdOK.PerformClick())
                            End Function)
                   ' The first show must return True.
                   Assert.True(f.ShowIt())
                   ' Alpha, ticked by itself and under its Ctrl-ticked parent, is listed once, so the
                   ' list is taken again when the dialog is shown again.
                   Ui.Steps(Function() Ui.Open(Of frmChooseOutlookFolders2)() IsNot Nothing AndAlso Post(Sub() f.cmdCancel.PerformClick()))
                   ' Cancelled, so False, and folders keeps the first result.
                   again = f.ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.True(preselected)
        Assert.False(again)
        ' The same six names that Chooser5 gives for these ticks.
        Assert.Equal("Alpha,Beta,Calendar,Inbox,Old,Projects", Names(folders))
    End Sub

    ''' <summary>
    ''' Clear all empties the caller's Collection while the dialog is shown, and Cancel puts
    ''' Calendar back.
    ''' </summary>
    <Fact>
    Public Sub Chooser2ClearAllUnticksAndCancelRestoresTheCallersList()
        Dim f As frmChooseOutlookFolders2 = Nothing
        Dim folders As New Collection From {Entry("Personal Folders\Calendar")}
        Dim count As Integer
        Dim picked As Boolean
        Ui.Run(Sub()
                   f = Chooser2(False, folders)
                   Ui.Steps(Function()
                                If Ui.Open(Of frmChooseOutlookFolders2)() Is Nothing Then Return False
                                Node(f.TreeView1, "Personal Folders\Inbox").Checked = True
                                f.cmdClear.PerformClick()
                                ' folders.Count is part of the sum, so 0 means Clear all emptied
                                ' the caller's Collection itself, not only the tree.
                                count = f.TreeView1.Nodes.Cast(Of TreeNode).Sum(Function(n) Ticked(n)) + folders.Count
                                Return Post(Sub() f.cmdCancel.PerformClick())
                            End Function)
                   picked = f.ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.Equal(0, count)
        Assert.False(picked)
        ' After Cancel, the caller's Collection again holds Calendar alone.
        Assert.Equal("Calendar", Names(folders))
    End Sub

    ' A caller's list holding a folder that is no longer in Outlook: frmChooseOutlookFolders2 reports it
    ' and returns False. No caller's list at all: frmChooseOutlookFolders5 ticks, unticks and returns folders.
    <Fact>
    Public Sub Chooser2FailsOnAGoneFolderAndChooser5WorksWithoutACallersList()
        ' The store id is taken from the real Inbox, so only the entry id of this CFolder can fail
        ' to resolve.
        Dim gone As New CFolder With {.Name = "Gone", .EntryId = "FFFFFFFFFFFFFFFF", .StoreId = Folder("Personal Folders\Inbox").StoreID}
        Dim picked As Boolean = True
        ' No steps are set up: ShowIt is expected to end on the error without the dialog being
        ' driven.
        Ui.Run(Sub() picked = Chooser2(False, New Collection From {gone}).ShowIt())
        ' Assert.Single requires exactly one entry and returns it.
        Assert.StartsWith("Error occurred.", Assert.Single(Ui.Boxes))
        Assert.False(picked)
        Dim f As frmChooseOutlookFolders5 = Nothing
        Dim chosen As Collection = Nothing
        Ui.Run(Sub()
                   ' folderList is never set here.
                   f = New frmChooseOutlookFolders5 With {.Application = m_app, .SingleFolderOnly = False, .MainLabel = "Choose"}
                   AddHandler f.FoldersChosen, Sub(ByRef c As Collection) chosen = c
                   ' Each tick change is posted as its own step, ending with Calendar alone
                   ' ticked.
                   Ui.Steps(Function() Ready(f) AndAlso Post(Sub() Node(f.TreeView1, "Personal Folders\Inbox").Checked = True),
                            Function() Post(Sub() Node(f.TreeView1, "Personal Folders\Inbox").Checked = False),
                            Function() Post(Sub() Node(f.TreeView1, "Personal Folders\Calendar").Checked = True),
                            Function() Post(Sub() f.cmdOK.PerformClick()))
                   f.ShowIt()
               End Sub)
        Assert.Empty(Ui.Boxes)
        ' Only Calendar, because the Inbox tick was undone before OK.
        Assert.Equal("Calendar", Names(chosen))
    End Sub

    ''' <summary>
    ''' frmChooseOutlookFolders2 hands single mode to Outlook's picker when the setting is "1".
    ''' </summary>
    <Fact>
    Public Sub Chooser2UsesOutlooksPickerInSingleModeWhenTheSettingAsks()
        SaveSetting(GetAppTitle(), m_section, "UseNativeOutlookPickFolders", "1")
        Dim folders As New Collection
        Dim picked As Boolean
        Ui.Run(Sub()
                   Dim f As frmChooseOutlookFolders2 = Chooser2(True, folders)
                   Ui.Steps(Function()
                                Dim p As Outlook.FolderPicker = Ui.Open(Of Outlook.FolderPicker)()
                                If p Is Nothing Then Return False
                                ' Selected directly on the picker's tree, then OK is posted.
                                p.TreeView1.SelectedNode = Node(p.TreeView1, "Archive\2019")
                                Return Post(Sub() p.cmdOK.PerformClick())
                            End Function)
                   picked = f.ShowIt()
                   ' The result is read from f.folderList after ShowIt, rather than from the
                   ' Collection passed in.
                   folders = f.folderList
               End Sub)
        Assert.Empty(Ui.Boxes)
        Assert.True(picked)
        Assert.Equal(Folder("Archive\2019").EntryID, folders.Cast(Of CFolder).Single().EntryId)
    End Sub
End Class
