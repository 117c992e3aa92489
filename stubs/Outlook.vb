' Stand-in for Outlook itself (Microsoft.Office.Interop.Outlook), the host program the add-ins run in.
' Plain and in memory: a new Application holds one default store with the standard default
' folders; more stores come from NameSpace.AddStore, folders from Folders.Add, items from
' Items.Add. Redemption's stand-in works over the same objects (NameSpace.MAPIOBJECT).

Namespace Microsoft.Office.Interop.Outlook
    Public Enum OlItemType
        olMailItem = 0
        olAppointmentItem = 1
        olContactItem = 2
        olTaskItem = 3
        olJournalItem = 4
        olNoteItem = 5
        olPostItem = 6
        olDistributionListItem = 7
    End Enum

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderCalendar = 9
        olFolderContacts = 10
        olFolderJournal = 11
        olFolderNotes = 12
        olFolderTasks = 13
        olFolderDrafts = 16
        olFolderConflicts = 19
        olFolderSyncIssues = 20
        olFolderJunk = 23
    End Enum

    Public Enum OlBodyFormat
        olFormatUnspecified = 0
        olFormatPlain = 1
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum

    Public Enum OlEditorType
        olEditorText = 1
        olEditorHTML = 2
        olEditorRTF = 3
        olEditorWord = 4
    End Enum

    Public Enum OlExchangeConnectionMode
        olNoExchange = 0
        olOffline = 100
        olCachedOffline = 200
        olDisconnected = 300
        olCachedDisconnected = 400
        olCachedConnectedHeaders = 500
        olCachedConnectedDrizzle = 600
        olCachedConnectedFull = 700
        olOnline = 800
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
        olPromptForSave = 2
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
        olByReference = 4
        olEmbeddeditem = 5
        olOLE = 6
    End Enum

    Public Enum OlObjectClass
        olAppointment = 26
        olContact = 40
        olDistributionList = 69
        olJournal = 42
        olMail = 43
        olNote = 44
        olPost = 45
        olTask = 48
        olMeetingRequest = 53
    End Enum

    Public Class Application
        Private m_nameSpace As [NameSpace]
        Friend m_activeInspector As Inspector
        ' The Outlook last started: the session Redemption's Safe objects log on to.
        Friend Shared m_running As Application

        Public Sub New()
            m_nameSpace = New [NameSpace](Me)
            m_running = Me
        End Sub

        Public ReadOnly Property Version As String
            Get
                ' This is a fixed value here, while Outlook reports its installed version and
                ' build. So the registry key that EditorType builds from it always uses 16.0.
                Return "16.0.0.0"
            End Get
        End Property

        ''' <summary>
        ''' The type argument is ignored and any string returns the namespace, while Outlook accepts
        ''' only "MAPI".
        ''' </summary>
        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            Return m_nameSpace
        End Function

        Public Function ActiveInspector() As Inspector
            Return m_activeInspector
        End Function
    End Class

    Public Class _NameSpace
        Friend m_application As Application
        Friend m_stores As New List(Of Folder)

        Public Property Offline As Boolean
        Public Property ExchangeConnectionMode As OlExchangeConnectionMode = OlExchangeConnectionMode.olNoExchange
        ''' <summary>
        ''' This is a fixed user here, while in Outlook it is the recipient logged on to the
        ''' session.
        ''' </summary>
        Public Property CurrentUser As New Recipient("Outlook User", "user@example.com")
        ' The session's own MAPI properties, read by MAPIUtils.HrGetOneProp through MAPIOBJECT.
        Friend m_properties As New Dictionary(Of Integer, Object)

        Public Sub SetProperty(ByVal propTag As Integer, ByVal value As Object)
            m_properties(propTag) = value
        End Sub

        ' The MAPI session behind the namespace: the stand-in's own data, which Redemption shares.
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return Me
            End Get
        End Property

        ' One root folder per store, the default store first.
        Public ReadOnly Property Folders As Folders
            Get
                Return New Folders(m_stores)
            End Get
        End Property

        Public Function GetDefaultFolder(ByVal folderType As OlDefaultFolders) As MAPIFolder
            Return m_stores(0).FindDefault(folderType)
        End Function

        Public Function GetFolderFromID(ByVal entryIDFolder As String, Optional ByVal entryIDStore As Object = Nothing) As MAPIFolder
            Dim found As Folder
            For Each store As Folder In m_stores
                If entryIDStore Is Nothing OrElse CStr(entryIDStore) = "" OrElse CStr(entryIDStore) = store.StoreID Then
                    found = store.FindById(entryIDFolder)
                    If found IsNot Nothing Then Return found
                End If
            Next
            Throw New System.Runtime.InteropServices.COMException("The folder " & entryIDFolder & " could not be found.")
        End Function

        ' Outlook's own folder picker: the stand-in's folder dialog in single mode; Nothing on Cancel.
        Public Function PickFolder() As MAPIFolder
            Dim picker As New FolderPicker(m_stores, False)
            If picker.ShowDialog() <> DialogResult.OK Then Return Nothing
            Return picker.Chosen(0)
        End Function

        ' Adds a store whose name is the file's name without its extension.
        Public Sub AddStore(ByVal store As Object)
            ' No file is opened or created here, while Outlook's AddStore opens the .pst at that
            ' path and creates it when it does not exist.
            Dim name As String = System.IO.Path.GetFileNameWithoutExtension(CStr(store).Replace("\", "/"))
            m_stores.Add(Folder.NewStore(CType(Me, [NameSpace]), name, False))
        End Sub
    End Class

    Public Class [NameSpace]
        Inherits _NameSpace

        Friend Sub New(ByVal app As Application)
            m_application = app
            m_stores.Add(Folder.NewStore(Me, "Personal Folders", True))
        End Sub
    End Class

    Public Class MAPIFolder
        Private Shared m_nextId As Integer

        Friend m_nameSpace As [NameSpace]
        Friend m_parent As Folder
        Friend m_store As Folder
        Friend m_children As New List(Of Folder)
        Friend m_items As New List(Of Object)
        Friend m_defaultKind As Integer
        Friend m_isSearch As Boolean
        Friend m_isDefaultStore As Boolean

        Public Property Name As String
        Public ReadOnly Property EntryID As String
        Public Property DefaultItemType As OlItemType
        Public Property IsSharePointFolder As Boolean

        Friend Sub New()
            ' A store keeps its folders' ids: folders made in the same order get the same ids each run.
            m_nextId += 1
            EntryID = "00000000" & m_nextId.ToString("X8")
        End Sub

        Public ReadOnly Property StoreID As String
            Get
                ' The root folder's EntryID serves as the store id here, while in Outlook a
                ' store's id and its root folder's entry id are different values.
                Return m_store.EntryID
            End Get
        End Property

        ' \\Store\Folder\Sub; a store's root is \\Store.
        Public ReadOnly Property FolderPath As String
            Get
                If m_parent Is Nothing Then Return "\\" & Name
                Return m_parent.FolderPath & "\" & Name
            End Get
        End Property

        Public ReadOnly Property Folders As Folders
            Get
                Return New Folders(m_children, CType(Me, Folder))
            End Get
        End Property

        Public ReadOnly Property Items As Items
            Get
                Return New Items(CType(Me, Folder))
            End Get
        End Property

        Friend Function FindById(ByVal id As String) As Folder
            If EntryID = id Then Return CType(Me, Folder)
            For Each child As Folder In m_children
                Dim found As Folder = child.FindById(id)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Friend Function FindDefault(ByVal kind As Integer) As Folder
            If m_defaultKind = kind And m_parent IsNot Nothing Then Return CType(Me, Folder)
            For Each child As Folder In m_children
                Dim found As Folder = child.FindDefault(kind)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Friend Function AddChild(ByVal folderName As String, ByVal itemType As OlItemType) As Folder
            Dim child As New Folder
            child.Name = folderName
            child.DefaultItemType = itemType
            child.m_nameSpace = m_nameSpace
            child.m_parent = CType(Me, Folder)
            child.m_store = m_store
            m_children.Add(child)
            Return child
        End Function

        Friend Shared Function NewStore(ByVal ns As [NameSpace], ByVal storeName As String, ByVal isDefault As Boolean) As Folder
            Dim root As New Folder
            root.Name = storeName
            root.m_nameSpace = ns
            root.m_store = root
            root.m_isDefaultStore = isDefault
            Dim mail As OlItemType = OlItemType.olMailItem
            root.AddChild("Inbox", mail).m_defaultKind = OlDefaultFolders.olFolderInbox
            root.AddChild("Outbox", mail).m_defaultKind = OlDefaultFolders.olFolderOutbox
            root.AddChild("Drafts", mail).m_defaultKind = OlDefaultFolders.olFolderDrafts
            root.AddChild("Sent Items", mail).m_defaultKind = OlDefaultFolders.olFolderSentMail
            root.AddChild("Deleted Items", mail).m_defaultKind = OlDefaultFolders.olFolderDeletedItems
            root.AddChild("Calendar", OlItemType.olAppointmentItem).m_defaultKind = OlDefaultFolders.olFolderCalendar
            root.AddChild("Contacts", OlItemType.olContactItem).m_defaultKind = OlDefaultFolders.olFolderContacts
            root.AddChild("Journal", OlItemType.olJournalItem).m_defaultKind = OlDefaultFolders.olFolderJournal
            root.AddChild("Notes", OlItemType.olNoteItem).m_defaultKind = OlDefaultFolders.olFolderNotes
            root.AddChild("Tasks", OlItemType.olTaskItem).m_defaultKind = OlDefaultFolders.olFolderTasks
            root.AddChild("Junk E-mail", mail).m_defaultKind = OlDefaultFolders.olFolderJunk
            root.AddChild("Conflicts", mail).m_defaultKind = OlDefaultFolders.olFolderConflicts
            root.AddChild("Sync Issues", mail).m_defaultKind = OlDefaultFolders.olFolderSyncIssues
            Return root
        End Function
    End Class

    Public Class Folder
        Inherits MAPIFolder
    End Class

    Public Class Folders
        Private m_list As List(Of Folder)
        Private m_owner As Folder

        Friend Sub New(ByVal list As List(Of Folder), Optional ByVal owner As Folder = Nothing)
            m_list = list
            m_owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        ' A number counts from 1; anything else is a folder's name.
        Default Public ReadOnly Property Item(ByVal index As Object) As MAPIFolder
            Get
                If TypeOf index Is String Then
                    For Each f As Folder In m_list
                        If String.Compare(f.Name, CStr(index), True) = 0 Then Return f
                    Next
                    Throw New System.Runtime.InteropServices.COMException("The folder " & CStr(index) & " does not exist.")
                End If
                ' An index outside 1 to Count throws ArgumentOutOfRangeException here, rather than
                ' the COM error Outlook raises.
                Return m_list(CInt(index) - 1)
            End Get
        End Property

        ''' <summary>
        ''' Outlook's Add takes an optional folder type, but none can be passed here. So the new
        ''' folder takes its parent's item type, or mail when it sits directly under a store's root.
        ''' </summary>
        Public Function Add(ByVal name As String) As MAPIFolder
            Dim itemType As OlItemType = m_owner.DefaultItemType
            If m_owner.m_parent Is Nothing Then itemType = OlItemType.olMailItem
            For Each f As Folder In m_list
                If String.Compare(f.Name, name, True) = 0 Then Throw New System.Runtime.InteropServices.COMException("A folder named " & name & " already exists.")
            Next
            Return m_owner.AddChild(name, itemType)
        End Function
    End Class

    Public Class Items
        Private m_folder As Folder

        Friend Sub New(ByVal folder As Folder)
            m_folder = folder
        End Sub

        ''' <summary>
        ''' With no type this gives a mail item whatever the folder holds, where Outlook takes the
        ''' folder's default item type. The item also joins the folder at once, while Outlook stores
        ''' it only when Save is called.
        ''' </summary>
        Public Function Add(Optional ByVal type As Object = OlItemType.olMailItem) As Object
            Dim newItem As OutlookItem
            Select Case CType(type, OlItemType)
                Case OlItemType.olAppointmentItem : newItem = New AppointmentItem
                Case OlItemType.olContactItem : newItem = New ContactItem
                Case OlItemType.olTaskItem : newItem = New TaskItem
                Case OlItemType.olJournalItem : newItem = New JournalItem
                Case OlItemType.olNoteItem : newItem = New NoteItem
                Case OlItemType.olPostItem : newItem = New PostItem
                Case OlItemType.olDistributionListItem : newItem = New DistListItem
                Case Else : newItem = New MailItem
            End Select
            newItem.m_application = m_folder.m_nameSpace.m_application
            newItem.m_folder = m_folder
            m_folder.m_items.Add(newItem)
            Return newItem
        End Function
    End Class

    ' What every item kind has: its text, format, attachments, MAPI properties and inspector.
    Public MustInherit Class OutlookItem
        Friend m_application As Application
        Friend m_folder As Folder
        Friend m_inspector As Inspector
        ' The item's MAPI properties by tag, read by MAPIUtils.HrGetOneProp.
        Friend m_properties As New Dictionary(Of Integer, Object)

        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public Property BodyFormat As OlBodyFormat = OlBodyFormat.olFormatUnspecified
        Public Property Sender As AddressEntry
        Public Property SenderEmailAddress As String = ""
        ' olFullItem (1), or olHeaderOnly (0) for a header that came without its item.
        Public Property DownloadState As Integer = 1
        Private m_markForDownload As Integer
        Public ReadOnly Property Attachments As New Attachments

        Public MustOverride ReadOnly Property [Class] As OlObjectClass

        Public ReadOnly Property Application As Application
            Get
                Return m_application
            End Get
        End Property

        ' The item itself stands for its MAPI message.
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return Me
            End Get
        End Property

        ' Sets one of the item's MAPI properties, as a transport or the store would.
        Public Sub SetProperty(ByVal propTag As Integer, ByVal value As Object)
            m_properties(propTag) = value
        End Sub

        Public Function GetInspector() As Inspector
            If m_inspector Is Nothing Then m_inspector = New Inspector(Me)
            Return m_inspector
        End Function

        ' Marking a header for download (olMarkedForDownload, 2) fetches the item unless Outlook is offline.
        Public Property MarkForDownload As Integer
            Get
                Return m_markForDownload
            End Get
            Set(ByVal value As Integer)
                m_markForDownload = value
                If value = 2 AndAlso Not m_application.GetNamespace("MAPI").Offline Then DownloadState = 1
            End Set
        End Property

        ' A MAPI property: the subject's prefix ("RE: ") and the rest (PR_SUBJECT_PREFIX,
        ' PR_NORMALIZED_SUBJECT) come from Subject, the others from what was set or saved.
        Friend Function TryGetProperty(ByVal propTag As Integer, ByRef value As Object) As Boolean
            Dim parts As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(Subject, "^([^\s:]{1,3}: )?(.*)$", System.Text.RegularExpressions.RegexOptions.Singleline)
            Select Case propTag
                Case &H3D001E : value = parts.Groups(1).Value
                Case &HE1D001E : value = parts.Groups(2).Value
                Case Else : Return m_properties.TryGetValue(propTag, value)
            End Select
            Return True
        End Function

        ' Saving records the session's current user as the last modifier (PR_LAST_MODIFIER_NAME).
        Public Sub Save()
            m_properties(&H3FFA001E) = m_application.GetNamespace("MAPI").CurrentUser.Name
        End Sub
    End Class

    Public Class MailItem
        Inherits OutlookItem
        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olMail
            End Get
        End Property
    End Class

    Public Class PostItem
        Inherits OutlookItem
        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olPost
            End Get
        End Property
    End Class

    Public Class MeetingItem
        Inherits OutlookItem
        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olMeetingRequest
            End Get
        End Property
    End Class

    Public Class AppointmentItem
        Inherits OutlookItem
        Public Property Start As Date
        Public Property [End] As Date
        Public Property Location As String = ""
        Public Property AllDayEvent As Boolean
        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olAppointment
            End Get
        End Property
    End Class

    Public Class ContactItem
        Inherits OutlookItem
        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olContact
            End Get
        End Property
    End Class

    Public Class DistListItem
        Inherits OutlookItem
        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olDistributionList
            End Get
        End Property
    End Class

    Public Class JournalItem
        Inherits OutlookItem
        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olJournal
            End Get
        End Property
    End Class

    Public Class NoteItem
        Inherits OutlookItem
        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olNote
            End Get
        End Property
    End Class

    Public Class TaskItem
        Inherits OutlookItem
        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olTask
            End Get
        End Property
    End Class

    Public Class _Inspector
        Friend m_item As OutlookItem
        Friend m_document As Microsoft.Office.Interop.Word.Document

        ' The editor follows the item's body format; an unspecified format takes the one chosen in
        ' Outlook's mail options (EditorPreference, bits 16-17), else HTML.
        Public ReadOnly Property EditorType As OlEditorType
            Get
                Dim format As OlBodyFormat = m_item.BodyFormat
                If format = OlBodyFormat.olFormatUnspecified Then
                    Dim key As String = "HKEY_CURRENT_USER\Software\Microsoft\Office\" & Left(m_item.m_application.Version, 2) & ".0\Outlook\Options\Mail"
                    format = CType((CInt(Microsoft.Win32.Registry.GetValue(key, "EditorPreference", 0)) >> 16) And 3, OlBodyFormat)
                End If
                Select Case format
                    Case OlBodyFormat.olFormatPlain : Return OlEditorType.olEditorText
                    Case OlBodyFormat.olFormatHTML : Return OlEditorType.olEditorHTML
                    Case OlBodyFormat.olFormatRichText : Return OlEditorType.olEditorRTF
                End Select
                Return OlEditorType.olEditorHTML
            End Get
        End Property

        ' The Word document over the item's body.
        Public ReadOnly Property WordEditor As Object
            Get
                If m_document Is Nothing Then m_document = New Microsoft.Office.Interop.Word.Document(m_item)
                Return m_document
            End Get
        End Property

        Public Sub Activate()
            ' Only makes this the active inspector, while Outlook also brings its window to the
            ' front.
            m_item.m_application.m_activeInspector = CType(Me, Inspector)
        End Sub

        Public Sub Close(ByVal saveMode As OlInspectorClose)
            ' olPromptForSave asks nothing here and is treated like olDiscard, while Outlook asks
            ' the user whether to save.
            If saveMode = OlInspectorClose.olSave Then m_item.Save()
            If m_item.m_application IsNot Nothing AndAlso m_item.m_application.m_activeInspector Is Me Then m_item.m_application.m_activeInspector = Nothing
            m_item.m_inspector = Nothing
            CType(Me, Inspector).OnClose()
        End Sub
    End Class

    Public Class Inspector
        Inherits _Inspector

        Public Shadows Event Close()

        Friend Sub New(ByVal item As OutlookItem)
            m_item = item
        End Sub

        Friend Sub OnClose()
            RaiseEvent Close()
        End Sub
    End Class

    Public Class Attachments
        Private m_list As New List(Of Attachment)

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Attachment
            Get
                Return m_list(index - 1)
            End Get
        End Property

        ' A file (by value), or an OLE object shown under displayName; hidden marks an inline image.
        Public Function Add(ByVal source As Object, Optional ByVal type As Object = OlAttachmentType.olByValue, Optional ByVal position As Object = Nothing, Optional ByVal displayName As Object = Nothing) As Attachment
            ' Only the file's name is kept: the file is never read, so a missing file is accepted,
            ' and position is ignored. Outlook copies the file's contents and raises an error when
            ' the file is not found.
            Dim newAttachment As New Attachment
            newAttachment.FileName = System.IO.Path.GetFileName(CStr(source).Replace("\", "/"))
            newAttachment.Type = CType(type, OlAttachmentType)
            newAttachment.DisplayName = If(displayName Is Nothing, newAttachment.FileName, CStr(displayName))
            m_list.Add(newAttachment)
            Return newAttachment
        End Function
    End Class

    Public Class Attachment
        Public Property FileName As String
        Public Property DisplayName As String
        Public Property Type As OlAttachmentType
        ' An inline image that the message body shows (PR_ATTACHMENT_HIDDEN).
        Public Property Hidden As Boolean
    End Class

    Public Class Recipient
        Public ReadOnly Property AddressEntry As AddressEntry
        Public Property Type As Integer = 1

        Public Sub New(ByVal name As String, ByVal address As String, Optional ByVal addressType As String = "SMTP")
            AddressEntry = New AddressEntry(name, address, addressType)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return AddressEntry.Name
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return AddressEntry.Address
            End Get
        End Property
    End Class

    ' An address book entry: type SMTP for an Internet address, EX for an Exchange user, whose
    ' SMTP address is its MAPI property PR_SMTP_ADDRESS (0x39FE001E).
    Public Class AddressEntry
        Friend m_properties As New Dictionary(Of Integer, Object)

        Public Property Name As String
        Public Property Address As String
        Public Property Type As String

        Public Sub New(ByVal name As String, ByVal address As String, Optional ByVal addressType As String = "SMTP")
            Me.Name = name
            Me.Address = address
            Type = addressType
        End Sub

        Public Sub SetProperty(ByVal propTag As Integer, ByVal value As Object)
            m_properties(propTag) = value
        End Sub
    End Class

    ' The folder picker the NameSpace and Redemption's dialog show: the stores' folder tree,
    ' one folder or several (check boxes), OK and Cancel.
    Public Class FolderPicker
        Inherits Form

        Public ReadOnly TreeView1 As New TreeView
        Public ReadOnly cmdOK As New Button
        Public ReadOnly cmdCancel As New Button
        Public ReadOnly Chosen As New List(Of Folder)
        Public Event FolderSelected(ByVal folder As Folder, ByRef enableOk As Boolean)
        Public Event BeforeClose(ByRef cancel As Boolean)

        Friend Sub New(ByVal stores As List(Of Folder), ByVal multiple As Boolean)
            Text = "Select Folder"
            ClientSize = New System.Drawing.Size(320, 360)
            TreeView1.SetBounds(8, 8, 304, 308)
            TreeView1.CheckBoxes = multiple
            TreeView1.HideSelection = False
            cmdOK.SetBounds(156, 326, 75, 25)
            cmdOK.Text = "OK"
            cmdCancel.SetBounds(237, 326, 75, 25)
            cmdCancel.Text = "Cancel"
            cmdCancel.DialogResult = DialogResult.Cancel
            CancelButton = cmdCancel
            Controls.AddRange(New Control() {TreeView1, cmdOK, cmdCancel})
            For Each store As Folder In stores
                AddNode(TreeView1.Nodes, store)
            Next
            TreeView1.ExpandAll()
            AddHandler TreeView1.AfterSelect, AddressOf OnAfterSelect
            AddHandler cmdOK.Click, AddressOf OnOK
        End Sub

        Private Sub AddNode(ByVal nodes As TreeNodeCollection, ByVal f As Folder)
            Dim node As TreeNode = nodes.Add(f.EntryID, f.Name)
            node.Tag = f
            For Each child As Folder In f.m_children
                AddNode(node.Nodes, child)
            Next
        End Sub

        Public Function FindNode(ByVal entryId As String) As TreeNode
            Dim found() As TreeNode = TreeView1.Nodes.Find(entryId, True)
            If found.Length = 0 Then Return Nothing
            Return found(0)
        End Function

        Private Sub OnAfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs)
            Dim enableOk As Boolean = True
            RaiseEvent FolderSelected(CType(e.Node.Tag, Folder), enableOk)
            cmdOK.Enabled = enableOk
        End Sub

        Private Sub OnOK(ByVal sender As Object, ByVal e As EventArgs)
            Chosen.Clear()
            If TreeView1.CheckBoxes Then
                CollectChecked(TreeView1.Nodes)
            ElseIf TreeView1.SelectedNode IsNot Nothing Then
                Chosen.Add(CType(TreeView1.SelectedNode.Tag, Folder))
            End If
            If Chosen.Count = 0 Then Exit Sub
            DialogResult = DialogResult.OK
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            Dim cancel As Boolean = False
            RaiseEvent BeforeClose(cancel)
            e.Cancel = cancel
            MyBase.OnFormClosing(e)
        End Sub

        Private Sub CollectChecked(ByVal nodes As TreeNodeCollection)
            For Each node As TreeNode In nodes
                If node.Checked Then Chosen.Add(CType(node.Tag, Folder))
                CollectChecked(node.Nodes)
            Next
        End Sub
    End Class
End Namespace
