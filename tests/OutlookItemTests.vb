Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Word = Microsoft.Office.Interop.Word

' The Outlook item helpers (D18-D21) as an add-in calls them, over the stand-ins' data.
Public Class OutlookItemTests
    Private Const MailOptions As String = "HKEY_CURRENT_USER\Software\Microsoft\Office\16.0\Outlook\Options\Mail"
    ''' <summary>
    ''' MAPI tag for a recipient's SMTP address, set on Exchange address entries so the code can
    ''' find an SMTP address where the entry's own address is not one.
    ''' </summary>
    Private Const PR_SMTP_ADDRESS As Integer = &H39FE001E

    ''' <summary>
    ''' Each call adds a new item to the Inbox's Items of the given application, so two calls give
    ''' two distinct mails (EditorFormat relies on this for its second item).
    ''' </summary>
    Private Shared Function NewMail(ByVal app As Outlook.Application) As Outlook.MailItem
        Return CType(app.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Items.Add(Outlook.OlItemType.olMailItem), Outlook.MailItem)
    End Function

    ' Unspecified asks the inspector, whose editor follows the mail options (RTF here); RDO answers HTML.
    <Theory>
    <InlineData(Outlook.OlBodyFormat.olFormatHTML, "HTML", "HTML")>
    <InlineData(Outlook.OlBodyFormat.olFormatPlain, "TEXT", "TEXT")>
    <InlineData(Outlook.OlBodyFormat.olFormatRichText, "RTF", "RTF")>
    <InlineData(Outlook.OlBodyFormat.olFormatUnspecified, "RTF", "HTML")>
    Public Sub EditorFormat(ByVal format As Outlook.OlBodyFormat, ByVal expected As String, ByVal expectedRdo As String)
        ' &H30000 is the preference under which an unspecified body format is expected to come
        ' back as RTF from the inspector path.
        Microsoft.Win32.Registry.SetValue(MailOptions, "EditorPreference", &H30000)
        Ui.Run(Sub()
                   Dim app As New Outlook.Application
                   Dim mail As Outlook.MailItem = NewMail(app)
                   mail.BodyFormat = format
                   Dim session As Redemption.RDOSession = CreateObject("SSOutlook.SSRDOSession")
                   ' Sharing Outlook's MAPI session lets GetRDOObjectFromOutlookObject resolve the
                   ' same mail, so both paths judge one item; only the Unspecified row expects
                   ' them to differ.
                   session.MAPIOBJECT = app.GetNamespace("MAPI").MAPIOBJECT
                   Dim editor As New DraneLor.CEditorFormat
                   Assert.Equal(expected, editor.GetEditorFormat(mail))
                   Assert.Equal(expectedRdo, editor.GetEditorFormatRDO(session.GetRDOObjectFromOutlookObject(mail)))
                   ' The item the user has open stays open while other items are checked.
                   Dim open As Outlook.Inspector = mail.GetInspector()
                   open.Activate()
                   Dim other As Outlook.MailItem = NewMail(app)
                   other.BodyFormat = format
                   Assert.Equal(expected, editor.GetEditorFormat(other))
                   Assert.Equal(expected, editor.GetEditorFormat(other))
                   Assert.Same(open, app.ActiveInspector())
               End Sub)
        Assert.Empty(Ui.Boxes)
    End Sub

    ' "|" stands for a line break of the body; the caret stands after "Hi".
    <Theory>
    <InlineData("InsertTextAtStart", "Hi|there", "NEWHi|there")>
    <InlineData("InsertTextAtEnd", "Hi|there", "Hi|thereNEW")>
    <InlineData("InsertTextAtCurrentPosition", "Hi|there", "HiNEW|there")>
    <InlineData("InsertTextBeforeNextEmailHeader", "Hi|there||From: Ann|old", "Hi|there|||NEW||From: Ann|old")>
    <InlineData("InsertTextBeforeNextEmailHeader", "|-----Original Message-----|old", "NEW|||-----Original Message-----|old")>
    <InlineData("InsertTextBeforeNextEmailHeader", "Hi|there", "Hi|thereNEW")>
    Public Sub InspectorText(ByVal method As String, ByVal body As String, ByVal expected As String)
        ' The header rows show three placements: before a "From:" line that follows a blank line
        ' the text lands between added line breaks; with "-----Original Message-----" as the first
        ' non-empty line it goes at the very start followed by two breaks; with no header it
        ' behaves like InsertTextAtEnd.
        Ui.Run(Sub()
                   Dim mail As Outlook.MailItem = NewMail(New Outlook.Application)
                   mail.Body = body.Replace("|", vbCrLf)
                   ' Position 2 counts "H" and "i" as 0 and 1, so the selection sits just after
                   ' "Hi", which is where InsertTextAtCurrentPosition is expected to put "NEW".
                   CType(mail.GetInspector().WordEditor, Word.Document).Application.Selection.Start = 2
                   ' CallByName picks the method from the row's name; each must return True as
                   ' well as change the body.
                   Assert.True(CallByName(New DraneLor.CInspectorText, method, CallType.Method, mail, "NEW"))
                   Assert.Equal(expected.Replace("|", vbCrLf), mail.Body)
               End Sub)
        Assert.Empty(Ui.Boxes)
    End Sub

    ' A hidden inline image is left out; the file and the OLE object pair with their Outlook attachments.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub RealAttachments(ByVal throughSafeItem As Boolean)
        Ui.Run(Sub()
                   Dim app As New Outlook.Application
                   Dim mail As Outlook.MailItem = NewMail(app)
                   ' Of the three attachments only this hidden one is left out, so Count is 2 and
                   ' the remaining two keep their order.
                   mail.Attachments.Add("C:\pics\logo.png").Hidden = True
                   mail.Attachments.Add("C:\docs\Budget 2024.xlsx")
                   mail.Attachments.Add("C:\docs\Report.doc", Outlook.OlAttachmentType.olOLE, 1, "Report")
                   Dim item As Object = mail
                   ' Wrapping the mail in SafeMailItem must give the same count and pairing as
                   ' passing the mail itself.
                   If throughSafeItem Then item = New Redemption.SafeMailItem With {.Item = mail}
                   Dim real As New DraneLor.CRealAttachments With {.olApp = app}
                   Assert.Equal(2, real.Count(item))
                   Assert.Equal("Budget 2024.xlsx", real.Item(0).FileName)
                   ' Outlook's Attachments is 1-based while the real list is 0-based: real index 0
                   ' pairs with Outlook index 2 because the hidden image holds index 1.
                   Assert.Same(mail.Attachments(2), real.OutlookAttachment(0))
                   Assert.Equal("Report.doc", real.Item(1).FileName)
                   Assert.Same(mail.Attachments(3), real.OutlookAttachment(1))
               End Sub)
        Assert.Empty(Ui.Boxes)
    End Sub

    ' An OLE object shown under another name has no Outlook partner: it keeps Nothing in its place,
    ' so the attachment after it keeps its own.
    <Fact>
    Public Sub RealAttachmentsWithoutOutlookPartner()
        Ui.Run(Sub()
                   Dim app As New Outlook.Application
                   Dim mail As Outlook.MailItem = NewMail(app)
                   ' The display name "Quarterly figures" does not match the file "Report.doc"
                   ' (the other test used "Report"), so this OLE object finds no Outlook partner.
                   mail.Attachments.Add("C:\docs\Report.doc", Outlook.OlAttachmentType.olOLE, 1, "Quarterly figures")
                   mail.Attachments.Add("C:\docs\Budget 2024.xlsx")
                   Dim real As New DraneLor.CRealAttachments With {.olApp = app}
                   Assert.Equal(2, real.Count(mail))
                   Assert.Null(real.OutlookAttachment(0))
                   ' Nothing in slot 0 keeps the slots aligned: the workbook still pairs with
                   ' Outlook index 2 instead of shifting into slot 0.
                   Assert.Same(mail.Attachments(2), real.OutlookAttachment(1))
               End Sub)
        ' Exactly one entry is expected, and it must start with the not-found error text.
        Assert.StartsWith("Error occurred.  Real RDO attachment indicated but not found", Assert.Single(Ui.Boxes))
    End Sub

    ''' <summary>
    ''' Item before any Count returns Nothing, and Count without olApp returns 0; each adds one
    ''' entry, in call order, as the expected array shows.
    ''' </summary>
    <Fact>
    Public Sub RealAttachmentsWithoutOutlookOrCountReport()
        Ui.Run(Sub()
                   Dim real As New DraneLor.CRealAttachments
                   Assert.Null(real.Item(0))
                   Assert.Equal(0, real.Count(NewMail(New Outlook.Application)))
               End Sub)
        Assert.Equal({"Error occurred.  CRealAttachments.Count was not called first.", "Error occurred: Outlook application object not set"}, Ui.Boxes)
    End Sub

    ' Each reads its own MAPI property: the subject's parts, the saver, what the transport set, the session's provider.
    <Theory>
    <InlineData("GetSubjectPrefix", "RE: ")>
    <InlineData("GetNormalizedSubject", "Budget: Q3")>
    <InlineData("GetLastModifierName", "Ann Lee")>
    <InlineData("GetTransportMessageHeaders", "Received: from mx")>
    <InlineData("GetMHSCommonName", "ann")>
    <InlineData("GetProviderDisplay", "Microsoft Exchange")>
    Public Sub ItemProperties(ByVal method As String, ByVal expected As String)
        Dim app As New Outlook.Application
        Dim ns As Outlook.NameSpace = app.GetNamespace("MAPI")
        ns.CurrentUser = New Outlook.Recipient("Ann Lee", "ann@example.com")
        ' The value set under this tag on the namespace is what GetProviderDisplay is expected to
        ' return, which is why that method alone receives ns instead of the mail.
        ns.SetProperty(&H3006001E, "Microsoft Exchange")
        Dim mail As Outlook.MailItem = NewMail(app)
        ' Only the leading "RE: " is split off as the prefix; the colon inside "Budget: Q3" stays
        ' in the normalized subject.
        mail.Subject = "RE: Budget: Q3"
        mail.SetProperty(&H7D001E, "Received: from mx")
        mail.SetProperty(&H3A0F001E, "ann")
        ' The save is what gives the item a last modifier, taken from CurrentUser "Ann Lee";
        ' MissingPropertyGivesNothing reads an unsaved mail.
        mail.Save()
        Assert.Equal(expected, CallByName(New DraneLor.CExtendedMAPIProperties, method, CallType.Method, If(method = "GetProviderDisplay", ns, mail)))
    End Sub

    ''' <summary>
    ''' An unsaved new mail has no last-modifier value, and the getter must return Nothing for it
    ''' rather than fail.
    ''' </summary>
    <Fact>
    Public Sub MissingPropertyGivesNothing()
        Assert.Null(New DraneLor.CExtendedMAPIProperties().GetLastModifierName(NewMail(New Outlook.Application)))
    End Sub

    ' An Exchange sender gives its SMTP address, else the item's SenderEmailAddress.
    <Theory>
    <InlineData(True, "ann@example.com")>
    <InlineData(False, "/o=Org/cn=ann")>
    Public Sub SenderAddressThroughSafeItem(ByVal hasSmtp As Boolean, ByVal expected As String)
        Dim mail As Outlook.MailItem = NewMail(New Outlook.Application)
        mail.Sender = New Outlook.AddressEntry("Ann Lee", "/o=Org/cn=ann", "EX")
        mail.SenderEmailAddress = "/o=Org/cn=ann"
        ' Only with this property does the Exchange sender resolve to an SMTP address; without it
        ' the result falls back to the "/o=Org/cn=ann" string in SenderEmailAddress.
        If hasSmtp Then mail.Sender.SetProperty(PR_SMTP_ADDRESS, "ann@example.com")
        Dim ext As New DraneLor.CExtendedMAPIProperties
        Dim safe As Object = ext.SafeCreateObject(mail)
        ' The object from SafeCreateObject is bound to the mail here before GetSenderEmailAddress
        ' reads it.
        safe.Item = mail
        Assert.Equal(expected, ext.GetSenderEmailAddress(safe))
    End Sub

    ''' <summary>
    ''' Each Outlook kind maps to its own safe wrapper type name; DistListItem maps to SafeDistList,
    ''' and NoteItem, having no row of its own, falls back to SafeMailItem.
    ''' </summary>
    <Theory>
    <InlineData("MailItem", "SafeMailItem")>
    <InlineData("MeetingItem", "SafeMeetingItem")>
    <InlineData("PostItem", "SafePostItem")>
    <InlineData("AppointmentItem", "SafeAppointmentItem")>
    <InlineData("ContactItem", "SafeContactItem")>
    <InlineData("DistListItem", "SafeDistList")>
    <InlineData("JournalItem", "SafeJournalItem")>
    <InlineData("TaskItem", "SafeTaskItem")>
    <InlineData("NoteItem", "SafeMailItem")>
    Public Sub SafeCreateObjectMatchesTheKind(ByVal kind As String, ByVal expected As String)
        ' The item is built by reflection from the assembly that holds MailItem, so the row's kind
        ' name must match a type there exactly.
        Dim item As Object = Activator.CreateInstance(GetType(Outlook.MailItem).Assembly.GetType("Microsoft.Office.Interop.Outlook." & kind))
        Ui.Run(Sub() Assert.Equal(expected, TypeName(New DraneLor.CExtendedMAPIProperties().SafeCreateObject(item))))
        Assert.Empty(Ui.Boxes)
    End Sub

    ' The user's SMTP address is looked up once and then read from the setting.
    <Theory>
    <InlineData("SMTP", "ann@example.com", "Ann Lee; ann@example.com")>
    <InlineData("EX", "/o=Org/cn=ann", "Ann Lee")>
    Public Sub CurrentUserAndSmtpAddress(ByVal type As String, ByVal address As String, ByVal expectedUser As String)
        SaveSetting(DraneLor.GetAppTitle(), DraneLor.m_section, "UserSMTPAddress", "")
        Ui.Run(Sub()
                   Dim app As New Outlook.Application
                   Dim ns As Outlook.NameSpace = app.GetNamespace("MAPI")
                   ns.CurrentUser = New Outlook.Recipient("Ann Lee", address, type)
                   ' An Exchange user's SMTP address comes from PR_SMTP_ADDRESS on the address
                   ' entry; per the rows, GetCurrentUser appends the address only for an SMTP
                   ' user.
                   If type = "EX" Then ns.CurrentUser.AddressEntry.SetProperty(PR_SMTP_ADDRESS, "ann@example.com")
                   Dim ext As New DraneLor.CExtendedMAPIProperties
                   Assert.Equal(expectedUser, ext.GetCurrentUser(app))
                   Assert.Equal("ann@example.com", ext.GetCurrentUserSMTPAddress(app))
                   ns.CurrentUser = New Outlook.Recipient("Bob", "bob@example.com")
                   ' Still Ann's address after switching to Bob, so after the first lookup the
                   ' value is read from the stored setting rather than from Outlook.
                   Assert.Equal("ann@example.com", ext.GetCurrentUserSMTPAddress(app))
               End Sub)
        Assert.Empty(Ui.Boxes)
        SaveSetting(DraneLor.GetAppTitle(), DraneLor.m_section, "UserSMTPAddress", "")
    End Sub

    ''' <summary>
    ''' Of these modes only the cached, fully connected one counts as connected; offline and no
    ''' Exchange both give False.
    ''' </summary>
    <Theory>
    <InlineData(Outlook.OlExchangeConnectionMode.olNoExchange, False)>
    <InlineData(Outlook.OlExchangeConnectionMode.olOffline, False)>
    <InlineData(Outlook.OlExchangeConnectionMode.olCachedConnectedFull, True)>
    Public Sub ConnectedToExchange(ByVal mode As Outlook.OlExchangeConnectionMode, ByVal expected As Boolean)
        Dim app As New Outlook.Application
        app.GetNamespace("MAPI").ExchangeConnectionMode = mode
        Assert.Equal(expected, New DraneLor.CExtendedMAPIProperties().IsOutlookConnectedToExchange(app))
    End Sub

    ' A header is downloaded when marked, unless Outlook is offline: then the wait ends in a message.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub WaitForDownload(ByVal offline As Boolean)
        Ui.Run(Sub()
                   Dim app As New Outlook.Application
                   app.GetNamespace("MAPI").Offline = offline
                   Dim mail As Outlook.MailItem = NewMail(app)
                   mail.DownloadState = 0
                   Assert.Equal(Not offline, New DraneLor.CExtendedMAPIProperties().WaitForDownload(app.Version, mail, "Test"))
                   ' MarkForDownload ends at 2 in both rows, so the item is marked before the
                   ' offline case gives up with False and one entry.
                   Assert.Equal(2, mail.MarkForDownload)
               End Sub)
        Assert.Equal(If(offline, 1, 0), Ui.Boxes.Count)
    End Sub

    ' The text goes in at the position given and the item is saved; no email gives the message.
    <Fact>
    Public Sub InsertIntoRTFEmail()
        Ui.Run(Sub()
                   Dim mail As Outlook.MailItem = NewMail(New Outlook.Application)
                   mail.BodyFormat = Outlook.OlBodyFormat.olFormatRichText
                   mail.Body = "Hello world"
                   Dim ext As New DraneLor.CExtendedMAPIProperties
                   ' Position 6 counts the six characters of "Hello ", so "INSERTED " goes in just
                   ' before "world".
                   Assert.True(ext.InsertIntoRTFEmail(mail, "INSERTED ", "Test.Insert", 6))
                   Assert.Equal("Hello INSERTED world", mail.Body)
                   ' A last modifier now exists, which shows the insert saved the item.
                   Assert.Equal("Outlook User", ext.GetLastModifierName(mail))
                   ' Without a position the text goes at the start of the body.
                   Assert.True(ext.InsertIntoRTFEmail(mail, "Re: ", "Test.Insert"))
                   Assert.Equal("Re: Hello INSERTED world", mail.Body)
                   Assert.False(ext.InsertIntoRTFEmail(Nothing, "x", "Test.Insert"))
               End Sub)
        ' The Nothing call is the one that adds an entry, and that entry carries the caller name
        ' passed as the third argument.
        Assert.Contains("Test.Insert", Assert.Single(Ui.Boxes))
    End Sub

    <Theory>
    <InlineData(&H20001, "HTML")>
    <InlineData(&H10000, "TEXT")>
    <InlineData(&H30002, "RTF")>
    <InlineData(&H1, "NONE")>
    Public Sub DefaultMailFormat(ByVal preference As Integer, ByVal expected As String)
        ' Across these rows the result tracks the part of the value above &HFFFF (2, 1, 3 and 0
        ' give HTML, TEXT, RTF and NONE), while the low part varies.
        Microsoft.Win32.Registry.SetValue(MailOptions, "EditorPreference", preference)
        Assert.Equal(expected, New DraneLor.CExtendedMAPIProperties().FetchDefaultMailFormat("16.0.0.0"))
    End Sub
End Class
