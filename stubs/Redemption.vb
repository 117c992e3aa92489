' Stand-in for Redemption (the extended MAPI library behind the ProgIds SSOutlook.SS...).
' It works over the Outlook stand-in's own stores, folders and items, reached through
' NameSpace.MAPIOBJECT: an RDO folder is a view of an Outlook folder, so a folder added on
' either side is seen on both.

Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Redemption
    Public Enum rdoDefaultFolders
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

    Public Enum rdoFolderKind
        fkRoot = 0
        fkGeneric = 1
        fkSearch = 2
    End Enum

    Public Enum rdoDefaultItemType
        olMailItem = 0
        olAppointmentItem = 1
        olContactItem = 2
        olTaskItem = 3
        olJournalItem = 4
        olNoteItem = 5
        olPostItem = 6
        olDistributionListItem = 7
    End Enum

    Public Enum rdoDefaultItemTypes
        olMailItem = 0
        olAppointmentItem = 1
        olContactItem = 2
        olTaskItem = 3
        olJournalItem = 4
        olNoteItem = 5
        olPostItem = 6
        olDistributionListItem = 7
    End Enum

    <System.Runtime.InteropServices.ProgId("SSOutlook.SSRDOSession")>
    Public Class RDOSession
        Private m_nameSpace As Outlook._NameSpace

        ' The Outlook namespace's MAPI session, which this session shares.
        Public Property MAPIOBJECT As Object
            Get
                Return m_nameSpace
            End Get
            Set(ByVal value As Object)
                m_nameSpace = CType(value, Outlook._NameSpace)
            End Set
        End Property

        Public ReadOnly Property Stores As RDOStores
            Get
                Return New RDOStores(Me)
            End Get
        End Property

        Public Function GetDefaultFolder(ByVal folderType As rdoDefaultFolders) As RDOFolder
            ' Takes the default folder from whichever store is first in the namespace's list,
            ' without checking which store is marked default, whereas Redemption opens it in the
            ' session's default store.
            Return Wrap(m_nameSpace.m_stores(0).FindDefault(folderType))
        End Function

        ''' <summary>
        ''' The flags argument is ignored in this stub, while Redemption passes it on as the MAPI
        ''' open flags for the folder.
        ''' </summary>
        Public Function GetFolderFromID(ByVal entryIDFolder As String, Optional ByVal entryIDStore As Object = Nothing, Optional ByVal flags As Object = Nothing) As RDOFolder
            Return Wrap(CType(m_nameSpace.GetFolderFromID(entryIDFolder, entryIDStore), Outlook.Folder))
        End Function

        ' A path of the form \\Store\Folder\Sub.
        Public Function GetFolderFromPath(ByVal path As String) As RDOFolder
            Dim parts() As String = path.TrimStart("\"c).Split("\"c)
            Dim current As Outlook.Folder = Nothing
            For Each store As Outlook.Folder In m_nameSpace.m_stores
                If String.Compare(store.Name, parts(0), True) = 0 Then current = store
            Next
            If current Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Could not open the store " & parts(0))
            For i As Integer = 1 To parts.Length - 1
                current = CType(current.Folders.Item(parts(i)), Outlook.Folder)
            Next
            Return Wrap(current)
        End Function

        ''' <summary>
        ''' Only a case-insensitive string comparison in this stub; Redemption asks MAPI, which can
        ''' match two different entry ids that name the same object.
        ''' </summary>
        Public Function CompareEntryIDs(ByVal entryID1 As String, ByVal entryID2 As String) As Boolean
            Return String.Compare(entryID1, entryID2, True) = 0
        End Function

        Public Function GetSelectFoldersDialog() As RDOSelectFoldersDialog
            Return New RDOSelectFoldersDialog(Me)
        End Function

        Public Function GetRDOObjectFromOutlookObject(ByVal outlookObject As Object) As Object
            If TypeOf outlookObject Is Outlook.MAPIFolder Then Return Wrap(CType(outlookObject, Outlook.Folder))
            ' An item (or a Safe item over one) is reached through its MAPIOBJECT.
            Return New RDOMail(CType(outlookObject.MAPIOBJECT, Outlook.OutlookItem))
        End Function

        Friend ReadOnly Property [NameSpace] As Outlook._NameSpace
            Get
                Return m_nameSpace
            End Get
        End Property

        Friend Function Wrap(ByVal folder As Outlook.Folder) As RDOFolder2
            If folder Is Nothing Then Return Nothing
            Return New RDOFolder2(Me, folder)
        End Function
    End Class

    Public Class RDOStores

        Private m_session As RDOSession

        Friend Sub New(ByVal session As RDOSession)
            m_session = session
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_session.NameSpace.m_stores.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As RDOStore
            Get
                Return New RDOStore(m_session, m_session.NameSpace.m_stores(CInt(index) - 1))
            End Get
        End Property
    End Class

    Public Class RDOStore
        Private m_session As RDOSession
        Private m_root As Outlook.Folder

        Friend Sub New(ByVal session As RDOSession, ByVal root As Outlook.Folder)
            m_session = session
            m_root = root
        End Sub

        Public Property Name As String
            Get
                Return m_root.Name
            End Get
            Set(ByVal value As String)
                m_root.Name = value
            End Set
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return m_root.EntryID
            End Get
        End Property

        Public ReadOnly Property [Default] As Boolean
            Get
                Return m_root.m_isDefaultStore
            End Get
        End Property

        Public ReadOnly Property IPMRootFolder As RDOFolder
            Get
                Return m_session.Wrap(m_root)
            End Get
        End Property
    End Class

    Public Class RDOFolder
        Friend m_session As RDOSession
        Friend m_folder As Outlook.Folder

        Friend Sub New(ByVal session As RDOSession, ByVal folder As Outlook.Folder)
            m_session = session
            m_folder = folder
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_folder.Name
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return m_folder.EntryID
            End Get
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return m_folder.StoreID
            End Get
        End Property

        Public ReadOnly Property FolderPath As String
            Get
                Return m_folder.FolderPath
            End Get
        End Property

        Public ReadOnly Property FolderKind As rdoFolderKind
            Get
                If m_folder.m_parent Is Nothing Then Return rdoFolderKind.fkRoot
                If m_folder.m_isSearch Then Return rdoFolderKind.fkSearch
                Return rdoFolderKind.fkGeneric
            End Get
        End Property

        Public ReadOnly Property DefaultItemType As rdoDefaultItemTypes
            Get
                Return CType(m_folder.DefaultItemType, rdoDefaultItemTypes)
            End Get
        End Property

        Public ReadOnly Property Store As RDOStore
            Get
                Return New RDOStore(m_session, m_folder.m_store)
            End Get
        End Property

        Public ReadOnly Property Session As RDOSession
            Get
                Return m_session
            End Get
        End Property

        Public ReadOnly Property Folders As RDOFolders
            Get
                Return New RDOFolders(Me)
            End Get
        End Property
    End Class

    Public Class RDOFolder2
        Inherits RDOFolder

        Friend Sub New(ByVal session As RDOSession, ByVal folder As Outlook.Folder)
            MyBase.New(session, folder)
        End Sub
    End Class

    Public Class RDOFolders

        Private m_parent As RDOFolder

        Friend Sub New(ByVal parent As RDOFolder)
            m_parent = parent
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_parent.m_folder.m_children.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As RDOFolder
            Get
                Return m_parent.m_session.Wrap(CType(m_parent.m_folder.Folders.Item(index), Outlook.Folder))
            End Get
        End Property

        ' A new folder; the kind fkSearch makes a search folder.
        Public Function Add(ByVal name As String, Optional ByVal type As Object = Nothing) As RDOFolder
            Dim newFolder As Outlook.Folder = CType(m_parent.m_folder.Folders.Add(name), Outlook.Folder)
            If type IsNot Nothing AndAlso CInt(type) = rdoFolderKind.fkSearch Then newFolder.m_isSearch = True
            Return m_parent.m_session.Wrap(newFolder)
        End Function

        ' The table of the subfolders.
        Public ReadOnly Property MAPITable As MAPITable
            Get
                Return New MAPITable(m_parent)
            End Get
        End Property
    End Class

    ' The subfolders of one folder as rows, queried with the SQL SELECT the folder dialogs send.
    Public Class MAPITable
        Private m_parent As RDOFolder

        Friend Sub New(ByVal parent As RDOFolder)
            m_parent = parent
        End Sub

        ' SELECT col [As alias], ... FROM Folders [ORDER BY col [ASC|DESC]]: a column is a property
        ' name (FullName, EntryID, FolderPath) or a quoted property tag URL.
        Public Function ExecSQL(ByVal sql As String) As ADODB.Recordset
            ' Only this one SELECT shape over Folders is accepted in this stub and anything else,
            ' such as a WHERE clause, throws, while Redemption's ExecSQL also filters rows with
            ' WHERE; the ORDER BY here compares every value as text.
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(sql, "^\s*SELECT\s+(.+?)\s+FROM\s+Folders(?:\s+ORDER\s+BY\s+(\S+)(?:\s+(ASC|DESC))?)?\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            If Not m.Success Then Throw New System.Runtime.InteropServices.COMException("Unsupported SQL: " & sql)
            Dim names As New List(Of String)
            Dim sources As New List(Of String)
            For Each column As String In m.Groups(1).Value.Split(","c)
                Dim parts() As String = System.Text.RegularExpressions.Regex.Split(column.Trim(), "\s+As\s+", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Dim source As String = parts(0).Trim().Trim(""""c)
                sources.Add(source)
                names.Add(If(parts.Length > 1, parts(1).Trim(), source))
            Next
            Dim rows As New List(Of Object())
            For Each child As Outlook.Folder In m_parent.m_folder.m_children
                Dim row(sources.Count - 1) As Object
                For i As Integer = 0 To sources.Count - 1
                    row(i) = ColumnValue(child, sources(i))
                Next
                rows.Add(row)
            Next
            If m.Groups(2).Success Then
                Dim key As Integer = names.FindIndex(Function(n) String.Compare(n, m.Groups(2).Value, True) = 0)
                If key < 0 Then key = sources.FindIndex(Function(n) String.Compare(n, m.Groups(2).Value, True) = 0)
                rows.Sort(Function(a, b) String.Compare(CStr(a(key)), CStr(b(key)), StringComparison.OrdinalIgnoreCase))
                If String.Compare(m.Groups(3).Value, "DESC", True) = 0 Then rows.Reverse()
            End If
            Return New ADODB.Recordset(names.ToArray(), rows)
        End Function

        Private Shared Function ColumnValue(ByVal folder As Outlook.Folder, ByVal source As String) As Object
            Select Case source.Substring(source.LastIndexOf("/"c) + 1).ToUpper()
                Case "FULLNAME", "NAME", "0X3001001E", "0X3001001F"
                    Return folder.Name
                Case "ENTRYID", "0X0FFF0102"
                    Return folder.EntryID
                Case "STOREID", "0X0FFB0102"
                    Return folder.StoreID
                Case "FOLDERPATH"
                    Return folder.FolderPath
                Case "0X360A000B"
                    Return folder.m_children.Count > 0
                Case "0X3613001E", "0X3613001F"
                    Return ContainerClass(folder.DefaultItemType)
            End Select
            ' Any column outside the handful listed above throws in this stub, whereas Redemption
            ' reads whatever property tag the query names.
            Throw New System.Runtime.InteropServices.COMException("Unknown column " & source)
        End Function

        Private Shared Function ContainerClass(ByVal itemType As Outlook.OlItemType) As String
            Select Case itemType
                Case Outlook.OlItemType.olAppointmentItem : Return "IPF.Appointment"
                Case Outlook.OlItemType.olContactItem : Return "IPF.Contact"
                Case Outlook.OlItemType.olTaskItem : Return "IPF.Task"
                Case Outlook.OlItemType.olJournalItem : Return "IPF.Journal"
                Case Outlook.OlItemType.olNoteItem : Return "IPF.StickyNote"
            End Select
            Return "IPF.Note"
        End Function
    End Class

    ' The folder picker dialog: the folder tree, one folder or several (check boxes), raising
    ' OnSelectFolder as the selection moves and OnBeforeClose as it closes.
    Public Class RDOSelectFoldersDialog
        Private m_session As RDOSession

        Public Event OnBeforeClose(ByRef Cancel As Boolean)
        Public Event OnSelectFolder(ByVal Folder As RDOFolder, ByRef EnableOkButton As Boolean)

        Public Property AllowSizing As Boolean
        Public Property AllowMultipleSelection As Boolean
        Public Property Caption As String = "Select Folder"
        Public Property LabelCaption As String = ""
        Public Property NewCaption As String = "New..."
        Public Property ShowNewButton As Boolean
        Public Property ShowParentFolders As Boolean
        Public Property ShowPublicFolders As Boolean
        Public Property Top As Integer
        Public Property Left As Integer
        Public Property Height As Integer = 400
        Public Property Width As Integer = 330
        Public Property SelectedFolder As RDOFolder
        Public ReadOnly Property SelectedEntryIds As New EntryIds

        Friend Sub New(ByVal session As RDOSession)
            m_session = session
        End Sub

        ' Modal; True on OK, with SelectedFolder or SelectedEntryIds holding the choice.
        Public Function Display() As Boolean
            ' Of the settings above, only Caption, Top, Left, AllowMultipleSelection and the
            ' preselected folders reach the picker in this stub; AllowSizing, LabelCaption,
            ' NewCaption, ShowNewButton, ShowParentFolders, ShowPublicFolders, Height and Width
            ' change nothing when it opens, though Redemption's dialog honours them, and Height
            ' and Width are only written back as it closes.
            Dim picker As New Outlook.FolderPicker(m_session.NameSpace.m_stores, AllowMultipleSelection)
            picker.Text = Caption
            If Top <> 0 Or Left <> 0 Then
                picker.StartPosition = FormStartPosition.Manual
                picker.Location = New System.Drawing.Point(Left, Top)
            End If
            AddHandler picker.FolderSelected, Sub(f As Outlook.Folder, ByRef enableOk As Boolean) RaiseEvent OnSelectFolder(m_session.Wrap(f), enableOk)
            AddHandler picker.BeforeClose, Sub(ByRef cancel As Boolean)
                                               Top = picker.Top
                                               Left = picker.Left
                                               Height = picker.Height
                                               Width = picker.Width
                                               RaiseEvent OnBeforeClose(cancel)
                                           End Sub
            Dim node As TreeNode
            If AllowMultipleSelection Then
                For Each id As String In SelectedEntryIds
                    node = picker.FindNode(id)
                    If node IsNot Nothing Then node.Checked = True
                Next
            ElseIf SelectedFolder IsNot Nothing Then
                picker.TreeView1.SelectedNode = picker.FindNode(SelectedFolder.EntryID)
            End If
            If picker.ShowDialog() <> DialogResult.OK Then Return False
            If AllowMultipleSelection Then
                SelectedEntryIds.Clear()
                For Each f As Outlook.Folder In picker.Chosen
                    SelectedEntryIds.Add(f.EntryID)
                Next
            Else
                SelectedFolder = m_session.Wrap(picker.Chosen(0))
            End If
            Return True
        End Function
    End Class

    ' The entry ids a multiple selection starts with and ends with, counted from 1.
    Public Class EntryIds
        Inherits System.Collections.ObjectModel.Collection(Of String)

        Default Public Shadows ReadOnly Property Item(ByVal index As Integer) As String
            Get
                Return MyBase.Item(index - 1)
            End Get
        End Property
    End Class

    Public Class RDOMail
        Private m_item As Outlook.OutlookItem

        Friend Sub New(ByVal item As Outlook.OutlookItem)
            m_item = item
        End Sub

        Public ReadOnly Property BodyFormat As Integer
            Get
                Return m_item.BodyFormat
            End Get
        End Property

        Public ReadOnly Property Attachments As RDOAttachments
            Get
                Return New RDOAttachments(m_item.Attachments)
            End Get
        End Property
    End Class

    Public Class RDOAttachments
        Private m_attachments As Outlook.Attachments

        Friend Sub New(ByVal attachments As Outlook.Attachments)
            m_attachments = attachments
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_attachments.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As RDOAttachment
            Get
                Return New RDOAttachment(m_attachments.Item(index))
            End Get
        End Property
    End Class

    Public Class RDOAttachment
        Private m_attachment As Outlook.Attachment

        Friend Sub New(ByVal attachment As Outlook.Attachment)
            m_attachment = attachment
        End Sub

        ' The name of the file attached; for an OLE object, of the file it was made from.
        Public ReadOnly Property FileName As String
            Get
                Return m_attachment.FileName
            End Get
        End Property

        Public ReadOnly Property Hidden As Boolean
            Get
                Return m_attachment.Hidden
            End Get
        End Property

        Public ReadOnly Property Type As Integer
            Get
                Return m_attachment.Type
            End Get
        End Property
    End Class

    ' One MAPI property of an item (its MAPIOBJECT) or of the session (NameSpace.MAPIOBJECT).
    <System.Runtime.InteropServices.ProgId("SSOutlook.SSMAPIUtils")>
    Public Class MAPIUtils
        ' MAPI_E_NOT_FOUND when the object has no such property.
        Public Function HrGetOneProp(ByVal MAPIProp As Object, ByVal PropTag As Integer) As Object
            Dim value As Object = Nothing
            ' Only an Outlook item or the namespace is read here; any other object, such as a
            ' folder's MAPIOBJECT, fails on the cast below, where Redemption reads the property of
            ' any MAPI property object.
            Dim item As Outlook.OutlookItem = TryCast(MAPIProp, Outlook.OutlookItem)
            If item IsNot Nothing Then
                If item.TryGetProperty(PropTag, value) Then Return value
            ElseIf CType(MAPIProp, Outlook._NameSpace).m_properties.TryGetValue(PropTag, value) Then
                Return value
            End If
            Throw NotFound(PropTag)
        End Function

        Friend Shared Function NotFound(ByVal propTag As Integer) As Exception
            Return New System.Runtime.InteropServices.COMException("MAPI_E_NOT_FOUND: no property 0x" & Hex(propTag), &H8004010F)
        End Function
    End Class

    ' A view of an Outlook address entry; an Exchange (EX) entry's SMTP address is its PR_SMTP_ADDRESS.
    Public Class AddressEntry
        Private m_entry As Outlook.AddressEntry

        Friend Sub New(ByVal entry As Outlook.AddressEntry)
            m_entry = entry
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_entry.Name
            End Get
        End Property

        Public ReadOnly Property Type As String
            Get
                Return m_entry.Type
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return m_entry.Address
            End Get
        End Property

        Public ReadOnly Property SMTPAddress As String
            Get
                If m_entry.Type <> "EX" Then Return m_entry.Address
                If Not m_entry.m_properties.ContainsKey(&H39FE001E) Then Return ""
                Return CStr(Item(&H39FE001E))
            End Get
        End Property

        ' A MAPI property of the entry; MAPI_E_NOT_FOUND when it has none.
        Default Public ReadOnly Property Item(ByVal propTag As Integer) As Object
            Get
                If Not m_entry.m_properties.ContainsKey(propTag) Then Throw MAPIUtils.NotFound(propTag)
                Return m_entry.m_properties(propTag)
            End Get
        End Property
    End Class

    ' The current user of the running Outlook's session; empty when no Outlook runs.
    <System.Runtime.InteropServices.ProgId("SSOutlook.SSSafeCurrentUser")>
    Public Class SafeCurrentUser
        Inherits AddressEntry

        Public Sub New()
            MyBase.New(If(Outlook.Application.m_running Is Nothing, New Outlook.AddressEntry("", "", ""), Outlook.Application.m_running.GetNamespace("MAPI").CurrentUser.AddressEntry))
        End Sub

        ' Nothing to release: the entry is a view of Outlook's own data.
        Public Sub Cleanup()
        End Sub
    End Class

    ' What the Safe item kinds share: made empty (SafeCreateObject), they read the Outlook item
    ' the caller gives them in Item, its sender as an address entry with its SMTP address.
    Public MustInherit Class SafeItem
        Private m_item As Outlook.OutlookItem

        Public Property Item As Object
            Get
                Return m_item
            End Get
            Set(ByVal value As Object)
                m_item = CType(value, Outlook.OutlookItem)
            End Set
        End Property

        Public ReadOnly Property Sender As AddressEntry
            Get
                If m_item.Sender Is Nothing Then Return Nothing
                Return New AddressEntry(m_item.Sender)
            End Get
        End Property

        ' What the Outlook item answers itself.
        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return m_item.SenderEmailAddress
            End Get
        End Property

        Public ReadOnly Property [Class] As Outlook.OlObjectClass
            Get
                Return m_item.Class
            End Get
        End Property

        Public ReadOnly Property BodyFormat As Outlook.OlBodyFormat
            Get
                Return m_item.BodyFormat
            End Get
        End Property

        Public ReadOnly Property Application As Outlook.Application
            Get
                Return m_item.Application
            End Get
        End Property

        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return m_item.MAPIOBJECT
            End Get
        End Property

        Public Function GetInspector() As Outlook.Inspector
            Return m_item.GetInspector()
        End Function
    End Class

    <System.Runtime.InteropServices.ProgId("SSOutlook.SSSafeMailItem")> Public Class SafeMailItem : Inherits SafeItem : End Class
    <System.Runtime.InteropServices.ProgId("SSOutlook.SSSafePostItem")> Public Class SafePostItem : Inherits SafeItem : End Class
    <System.Runtime.InteropServices.ProgId("SSOutlook.SSSafeMeetingItem")> Public Class SafeMeetingItem : Inherits SafeItem : End Class
    <System.Runtime.InteropServices.ProgId("SSOutlook.SSSafeAppointmentItem")> Public Class SafeAppointmentItem : Inherits SafeItem : End Class
    <System.Runtime.InteropServices.ProgId("SSOutlook.SSSafeContactItem")> Public Class SafeContactItem : Inherits SafeItem : End Class
    <System.Runtime.InteropServices.ProgId("SSOutlook.SSSafeDistList")> Public Class SafeDistList : Inherits SafeItem : End Class
    <System.Runtime.InteropServices.ProgId("SSOutlook.SSSafeJournalItem")> Public Class SafeJournalItem : Inherits SafeItem : End Class
    <System.Runtime.InteropServices.ProgId("SSOutlook.SSSafeTaskItem")> Public Class SafeTaskItem : Inherits SafeItem : End Class
End Namespace
