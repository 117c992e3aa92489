' Reads and writes Outlook settings, user identity and extended MAPI properties for late-bound
' Outlook items. Most property readers follow one pattern: they create an SSOutlook.SSMAPIUtils
' object by ProgID, take the item's MAPIObject, and pass it with a numeric property tag to
' HrGetOneProp. Current-user lookups cache their result, either in the instance fields or in saved
' application settings, so later calls skip the COM work. The registry helpers build an Outlook
' options key path from the first two characters of the version string. The folder pickers lend
' the caller's dictionary to a form and take the form's list back only when the pick succeeds.
Option Strict Off
Option Explicit On

Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Redemption
''' <summary>
''' The ProgId attribute registers the class for COM under this name, so callers that are not .NET
''' can reach it through CreateObject.
''' </summary>
<System.Runtime.InteropServices.ProgId("CExtendedMAPIProperties_NET.CExtendedMAPIProperties")> Public Class CExtendedMAPIProperties
    ''' <summary>
    ''' These values are compared against olItem.DownloadState and assigned to MarkForDownload in
    ''' WaitForDownload, where the item is late-bound.
    ''' </summary>
    Const olHeaderOnly As Integer = 0
    Const olFullItem As Integer = 1
    Const olMarkedForDownload As Short = 2

    ''' <summary>
    ''' GetCurrentUser sets this on success and also in its error handler. After the first call,
    ''' every later call on this instance returns the cached name, even an empty one. No code in the
    ''' class ever clears it.
    ''' </summary>
    Private m_currentUserValid As Boolean
    Private m_currentUserName As String


    ''' <summary>
    ''' Picks a safe-item ProgID from the type name that CYSUtil.OutlookTypeName reports and returns
    ''' a new object of that type. olItem is only inspected for its type, and nothing from it is
    ''' assigned to the new object. If CreateObject fails, a message box is shown and the function
    ''' returns Nothing.
    ''' </summary>
    Public Function SafeCreateObject(ByRef olItem As Object) As Object
        On Error GoTo ErrHandler

        ' lastLineNumber records the last step reached, so the handler's message can say where the
        ' failure happened. The values are step labels, not source line numbers.
        Dim lastLineNumber As Integer
        lastLineNumber = 2

        ' Each ElseIf calls OutlookTypeName again, so a TaskItem is tested eight times before it
        ' matches.
        If CYSUtil.OutlookTypeName(olItem) = "MailItem" Then
            lastLineNumber = 6
            SafeCreateObject = CreateObject("SSOutlook.SSSafeMailItem")
            Exit Function
        ElseIf CYSUtil.OutlookTypeName(olItem) = "MeetingItem" Then
            lastLineNumber = 8
            SafeCreateObject = CreateObject("SSOutlook.SSSafeMeetingItem")
            Exit Function
        ElseIf CYSUtil.OutlookTypeName(olItem) = "PostItem" Then
            lastLineNumber = 10
            SafeCreateObject = CreateObject("SSOutlook.SSSafePostItem")
            Exit Function
        ElseIf CYSUtil.OutlookTypeName(olItem) = "AppointmentItem" Then
            lastLineNumber = 12
            SafeCreateObject = CreateObject("SSOutlook.SSSafeAppointmentItem")
            Exit Function
        ElseIf CYSUtil.OutlookTypeName(olItem) = "ContactItem" Then
            lastLineNumber = 14
            SafeCreateObject = CreateObject("SSOutlook.SSSafeContactItem")
            Exit Function
        ElseIf CYSUtil.OutlookTypeName(olItem) = "DistListItem" Then
            lastLineNumber = 16
            SafeCreateObject = CreateObject("SSOutlook.SSSafeDistList")
            Exit Function
        ElseIf CYSUtil.OutlookTypeName(olItem) = "JournalItem" Then
            lastLineNumber = 18
            SafeCreateObject = CreateObject("SSOutlook.SSSafeJournalItem")
            Exit Function
        ElseIf CYSUtil.OutlookTypeName(olItem) = "TaskItem" Then
            lastLineNumber = 20
            SafeCreateObject = CreateObject("SSOutlook.SSSafeTaskItem")
            Exit Function
        Else
            ' Any unmatched type name, such as "ReportItem" or an empty string, falls back to a
            ' safe mail item.
            lastLineNumber = 22
            SafeCreateObject = CreateObject("SSOutlook.SSSafeMailItem")
            Exit Function
        End If

        Exit Function
ErrHandler:
        Dim Msg As String
        Dim reply As MsgBoxResult
        reply = 0

        Msg = "Error occurred at line number " & CStr(lastLineNumber) & "; Reason: " & Err.Description


        Call YSUtil_MsgBox(Msg, reply, "SafeCreateobject")
    End Function


    ''' <summary>
    ''' Prefers Sender.SMTPAddress and falls back to SenderEmailAddress when that is empty. Any
    ''' error, such as an item type with no Sender member, jumps to the empty handler, and the
    ''' function then returns Nothing instead of an empty string.
    ''' </summary>
    Public Function GetSenderEmailAddress(ByRef olItem As Object) As String
        On Error GoTo ErrHandler

        Dim theAddress As String

        theAddress = ""

        If olItem.Sender IsNot Nothing Then
            theAddress = olItem.Sender.SMTPAddress
        End If

        ' This fallback also covers a Sender that exists but reports an empty SMTP address.
        If theAddress = "" Then
            theAddress = olItem.SenderEmailAddress
        End If

        GetSenderEmailAddress = theAddress

        Exit Function
ErrHandler:
    End Function


    ''' <summary>
    ''' Reads one string property from the item's underlying MAPI message through HrGetOneProp.
    ''' Errors land in the empty handler, so the caller gets Nothing whenever the property or the
    ''' MAPI object cannot be read.
    ''' </summary>
    Public Function GetMHSCommonName(ByRef olItem As Object) As String
        On Error GoTo ErrHandler

        Dim propertyTag As Integer
        Dim pItem As Object
        Dim pUtils As Object

        ' A fresh SSMAPIUtils object is created on every call; it is not kept between calls.
        pUtils = CreateObject("SSOutlook.SSMAPIUtils")

        propertyTag = 974061598
        ' MAPIObject is Outlook's handle to the underlying MAPI message. HrGetOneProp takes this
        ' handle, not the Outlook item itself.
        pItem = olItem.MAPIObject
        GetMHSCommonName = pUtils.HrGetOneProp(pItem, propertyTag)

        'cleanup
        pUtils = Nothing

        Exit Function
ErrHandler:
    End Function


    ''' <summary>
    ''' Uses the same HrGetOneProp pattern as GetMHSCommonName. A missing property or any other
    ''' failure yields Nothing.
    ''' </summary>
    Public Function GetLastModifierName(ByRef olItem As Object) As String
        On Error GoTo ErrHandler

        Dim propertyTag As Integer
        Dim pItem As Object
        Dim pUtils As Object

        pUtils = CreateObject("SSOutlook.SSMAPIUtils")

        'PR_LAST_MODIFIER_NAME (PT_TSTRING)
        propertyTag = 1073348638
        pItem = olItem.MAPIObject
        GetLastModifierName = pUtils.HrGetOneProp(pItem, propertyTag)

        'cleanup
        pUtils = Nothing

        Exit Function
ErrHandler:
    End Function

    ''' <summary>
    ''' Returns the raw transport header block, or Nothing if the item carries none or the read
    ''' fails.
    ''' </summary>
    Public Function GetTransportMessageHeaders(ByRef olItem As Object) As String
        On Error GoTo ErrHandler

        Dim propertyTag As Integer
        Dim pItem As Object
        Dim pUtils As Object

        pUtils = CreateObject("SSOutlook.SSMAPIUtils")

        'PR_TRANSPORT_MESSAGE_HEADERS (PT_TSTRING)
        propertyTag = 8192030
        pItem = olItem.MAPIObject
        GetTransportMessageHeaders = pUtils.HrGetOneProp(pItem, propertyTag)

        'cleanup
        pUtils = Nothing

        Exit Function
ErrHandler:
    End Function

    ''' <summary>
    ''' Uses the same HrGetOneProp pattern. Option Strict Off lets the Object result convert to
    ''' String implicitly, and any failure leaves the result as Nothing.
    ''' </summary>
    Public Function GetNormalizedSubject(ByRef olItem As Object) As String
        On Error GoTo ErrHandler
        Dim propertyTag As Integer
        Dim pItem As Object
        Dim pUtils As Object

        pUtils = CreateObject("SSOutlook.SSMAPIUtils")

        ' The N flag means noninheritable. If present, the property is not inherited by copy operations.
        ' The R flag means read-only. If present, the property can only be written to the store when a
        ' message is created through the IMessage::SaveChanges method. This option is not valid for the
        ' ITableData->SetColumns method.
        ' The T property in the tag is the Variant type for the property which is also represented as the
        ' last 2 bytes of the property tag.
        ' PT_TSTRING             0x001E    // The variant value type is <c>LPTSTR</c>.

        propertyTag = 236781598
        pItem = olItem.MAPIObject
        GetNormalizedSubject = pUtils.HrGetOneProp(pItem, propertyTag)

        'cleanup
        pUtils = Nothing

        Exit Function

ErrHandler:

    End Function


    ''' <summary>
    ''' Companion to GetNormalizedSubject. A caller that needs the full subject can join the prefix
    ''' and the normalized subject.
    ''' </summary>
    Public Function GetSubjectPrefix(ByRef olItem As Object) As String
        On Error GoTo ErrHandler
        Dim propertyTag As Integer
        Dim pItem As Object
        Dim pUtils As Object

        pUtils = CreateObject("SSOutlook.SSMAPIUtils")

        ' The N flag means noninheritable. If present, the property is not inherited by copy operations.
        ' The R flag means read-only. If present, the property can only be written to the store when a
        ' message is created through the IMessage::SaveChanges method. This option is not valid for the
        ' ITableData->SetColumns method.
        ' The T property in the tag is the Variant type for the property which is also represented as the
        ' last 2 bytes of the property tag.
        ' PT_TSTRING             0x001E    // The variant value type is <c>LPTSTR</c>.
        propertyTag = 3997726
        pItem = olItem.MAPIObject
        GetSubjectPrefix = pUtils.HrGetOneProp(pItem, propertyTag)

        'cleanup
        pUtils = Nothing

        Exit Function

ErrHandler:

    End Function

    ''' <summary>
    ''' Reads from the namespace's MAPIOBJECT, which is the session rather than a single item. The
    ''' property therefore describes the store or provider, not a message.
    ''' </summary>
    Public Function GetProviderDisplay(ByRef olNamespace As Outlook.NameSpace) As String
        On Error GoTo ErrHandler
        Dim propertyTag As Integer
        Dim pItem As Object
        Dim pUtils As Object

        pUtils = CreateObject("SSOutlook.SSMAPIUtils")
        'PR_PROVIDER_DISPLAY (PT_TSTRING)
        propertyTag = 805699614
        pItem = olNamespace.MAPIOBJECT
        GetProviderDisplay = pUtils.HrGetOneProp(pItem, propertyTag)

        'cleanup
        pUtils = Nothing

        Exit Function

ErrHandler:

    End Function

    ''' <summary>
    ''' The tag is read through the Redemption AddressEntry's Item indexer. On Error Resume Next
    ''' means a failed read leaves the result as Nothing without any message.
    ''' </summary>
    Public Function GetSMTPAddress(ByRef safeAddressEntry As Redemption.AddressEntry) As String
        On Error Resume Next
        Dim propertyTag As Integer
        Dim pItem As Object
        Dim pUtils As Object

        GetSMTPAddress = safeAddressEntry.Item(972947486)
        'cleanup
        pUtils = Nothing

    End Function

    ''' <summary>
    ''' Returns the SMTP address cached in the saved settings when one exists. Otherwise it queries
    ''' SSSafeCurrentUser and saves the answer, so later calls and later sessions reuse it. An empty
    ''' answer is saved as empty, so the next call queries again. On error a message box is shown,
    ''' nothing is saved, and Nothing is returned.
    ''' </summary>
    Public Function GetCurrentUserSMTPAddress(ByRef olApp As Outlook.Application) As String
        On Error GoTo ErrHandler

        Const svcName As String = "ElnetoSystems.CExtendedMAPIProperties"
        Dim lastLineNumber As Integer
        Dim userAddress As String
        Dim theSafeCurrentUser As Redemption.SafeCurrentUser

        lastLineNumber = 2
        ' GetSetting reads VB/VBA program settings in the current user's registry, so this cache
        ' outlives the process and is not refreshed when the profile changes.
        userAddress = GetSetting(GetAppTitle, m_section, "UserSMTPAddress", "")
        If userAddress = "" Then

            theSafeCurrentUser = CreateObject("SSOutlook.SSSafeCurrentUser")
            lastLineNumber = 4
            ' For Exchange ("EX") entries, Address holds an Exchange distinguished name rather
            ' than an SMTP address, so the address is read from a property instead.
            If theSafeCurrentUser.Type = "EX" Then

                lastLineNumber = 6
                userAddress = theSafeCurrentUser.Item(972947486)
            Else
                lastLineNumber = 8
                userAddress = theSafeCurrentUser.Address
            End If
            SaveSetting(GetAppTitle, m_section, "UserSMTPAddress", userAddress)
        End If

        GetCurrentUserSMTPAddress = userAddress

        Exit Function
ErrHandler:
        Dim Msg As String
        Dim reply As MsgBoxResult
        reply = 0

        Msg = "Error occurred retrieving current user name. " & _
            " LastLineNumber: " & CStr(lastLineNumber) & "; Reason: " & Err.Description & vbCrLf & _
            "Continuing..."

        Call YSUtil_MsgBox(Msg, reply, m_section & ".GetCurrentUserSMTPAddress")

        theSafeCurrentUser = Nothing

    End Function



    ''' <summary>
    ''' Reads the DWORD "Check" from the version's Spelling options key. Any nonzero value gives
    ''' True; a missing key, a zero value or an error gives False. Errors are only written to the
    ''' log and are never shown to the user.
    ''' </summary>
    Private Function FetchSpellCheckSetting(ByRef outlookVersion As String) As Boolean
        On Error GoTo ErrHandler
        Dim openSts As Integer
        Dim rootLocation As String
        Dim spellCheckSetting As Boolean
        Dim spellCheckValue As Integer
        Dim ySReg As CRegistry
        Dim versionNumber As String

        spellCheckSetting = False
        ySReg = New CRegistry

        ' Only the first two characters of the version are used. For example, "16.0.0.1234"
        ' becomes "16", and the key becomes
        ' Software\Microsoft\Office\16.0\Outlook\Options\Spelling.
        versionNumber = Left(outlookVersion, 2)
        rootLocation = "Software\Microsoft\Office\" & versionNumber & ".0\Outlook\Options\Spelling"
        openSts = CInt(ySReg.OpenKey(rootLocation, Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree))

        If openSts <> 0 Then
            spellCheckValue = ySReg.GetLong("Check", 0)
            ' Under Option Strict Off the Integer is tested as a Boolean, so any nonzero value,
            ' not just 1, counts as enabled.
            If spellCheckValue Then
                spellCheckSetting = True
            End If
        End If

        ' CloseKey runs whether or not OpenKey succeeded.
        ySReg.CloseKey()

        'cleanup
        ySReg = Nothing

        FetchSpellCheckSetting = spellCheckSetting


        Exit Function

ErrHandler:

        WriteToLog("ExtendedMAPIProperties", "FetchSpellCheckSetting", "Error occurred: " & Err.Description)

        FetchSpellCheckSetting = False

    End Function

    ''' <summary>
    ''' Ignores outlookVersion and answers True on every call.
    ''' </summary>
    Public Function UsingWordAsEditor(ByRef outlookVersion As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Reads the DWORD EditorPreference from the version's Mail options key and maps bits 16 and 17
    ''' to a format name. The low bits are ignored, so the result is the same with or without Word
    ''' as editor. A missing key, a missing value or an error all give "NONE".
    ''' </summary>
    Public Function FetchDefaultMailFormat(ByRef outlookVersion As String) As String

        On Error GoTo ErrHandler
        Dim openSts As Integer
        Dim rootLocation As String
        Dim mailFormat As Integer
        Dim lastLineNumber As Integer
        Dim ySReg As CRegistry
        Dim versionNumber As String

        lastLineNumber = 2
        ' This default is what the caller gets when the key cannot be opened.
        FetchDefaultMailFormat = "NONE"
        lastLineNumber = 4
        ySReg = New CRegistry

        lastLineNumber = 6
        versionNumber = Left(outlookVersion, 2)
        rootLocation = "Software\Microsoft\Office\" & versionNumber & ".0\Outlook\Options\Mail"
        openSts = CInt(ySReg.OpenKey(rootLocation, Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree))
        lastLineNumber = 12

        ' OpenKey answers True (-1) when the key opens. Otherwise the result stays "NONE".
        If openSts <> 0 Then
            lastLineNumber = 14
            mailFormat = ySReg.GetLong("EditorPreference", 0)
            lastLineNumber = 16
            ' Only bits 16 and 17 survive the mask. For example, &H20001 And &H30000 = &H20000,
            ' giving "HTML", and &H30002 becomes &H30000, giving "RTF". A value of 0 gives "NONE".
            mailFormat = mailFormat And &H30000
            lastLineNumber = 18
            If mailFormat = &H10000 Then
                FetchDefaultMailFormat = "TEXT"
            ElseIf mailFormat = &H30000 Then
                FetchDefaultMailFormat = "RTF"
            ElseIf mailFormat = &H20000 Then
                FetchDefaultMailFormat = "HTML"
            Else
                FetchDefaultMailFormat = "NONE"
            End If
        End If
        lastLineNumber = 20
        ySReg.CloseKey()

        'cleanup
        ySReg = Nothing

        Exit Function

ErrHandler:
        Dim errDesc As String
        errDesc = Err.Description

        ' The error is both shown and logged, and the result is reset to "NONE".
        Call YSUtil_MsgBox("Error occurred.  Failed to fetch mail format.  " & _
            "LastLineNumber: " & CStr(lastLineNumber) & "; Reason: " & errDesc, 0, _
            "FetchDefaultMailFormat")

        Call WriteToLog("ExtendedMAPIProperties", "FetchDefaultMailFormat", "Failed to fetch mail format.  " & _
            "LastLineNumber: " & CStr(lastLineNumber) & "; Reason: " & errDesc)

        Err.Clear()

        FetchDefaultMailFormat = "NONE"
    End Function

    ''' <summary>
    ''' Builds the inverse of FetchDefaultMailFormat's mapping. The high half selects TEXT
    ''' (&amp;H1), HTML (&amp;H2) or RTF (&amp;H3). The low bits are 1 with Word as editor, and 0 or
    ''' 2 without Word (2 only for RTF). Matching is case-insensitive through UCase, so "html"
    ''' works.
    ''' </summary>
    Private Function SetDefaultMailFormat(ByRef outlookVersion As String, ByRef editorFormat As String, ByRef useWord As Boolean) As Boolean
        On Error GoTo ErrHandler
        Dim openSts As Integer
        Dim rootLocation As String
        Dim lastLineNumber As Integer
        Dim prefValue As Integer
        Dim ySReg As CRegistry
        Dim versionNumber As String

        lastLineNumber = 2

        SetDefaultMailFormat = False
        lastLineNumber = 4
        ySReg = New CRegistry

        lastLineNumber = 6
        versionNumber = Left(outlookVersion, 2)
        rootLocation = "Software\Microsoft\Office\" & versionNumber & ".0\Outlook\Options\Mail"
        openSts = CInt(ySReg.OpenKey(rootLocation, Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree))
        lastLineNumber = 12

        ' Writing only happens after the key opens. Otherwise the function returns False without
        ' changing anything.
        If openSts <> 0 Then
            lastLineNumber = 14
            If useWord Then
                If UCase(editorFormat) = "TEXT" Then
                    prefValue = &H10001
                ElseIf UCase(editorFormat) = "RTF" Then
                    prefValue = &H30001
                ElseIf UCase(editorFormat) = "HTML" Then
                    prefValue = &H20001
                End If
            Else
                If UCase(editorFormat) = "TEXT" Then
                    prefValue = &H10000
                ElseIf UCase(editorFormat) = "RTF" Then
                    prefValue = &H30002
                ElseIf UCase(editorFormat) = "HTML" Then
                    prefValue = &H20000
                End If
            End If
            lastLineNumber = 16
            ' prefValue stays 0 for an unrecognized format such as "DOC". Nothing is written in
            ' that case, and the function returns False.
            If prefValue Then
                openSts = CInt(ySReg.PutLong("EditorPreference", prefValue))
                ' The function reports True only when PutLong's result converts to 0.
                If openSts = 0 Then
                    SetDefaultMailFormat = True
                End If
            End If
        End If
        lastLineNumber = 20
        ySReg.CloseKey()

        'cleanup
        ySReg = Nothing

        Exit Function

ErrHandler:

        Call YSUtil_MsgBox("Error occurred.  Failed to set mail format.  " & _
            "LastLineNumber: " & CStr(lastLineNumber) & "; Reason: " & Err.Description, 0, _
            m_section & ".SetDefaultMailFormat")

        ' The result was already set to False before any step that can fail, so an error always
        ' returns False.
        Err.Clear()

    End Function


    ''' <summary>
    ''' Returns False when the connection mode is olNoExchange or olOffline, and True for every
    ''' other mode, such as online or cached modes. If the namespace cannot be obtained, the result
    ''' stays False.
    ''' </summary>
    Public Function IsOutlookConnectedToExchange(ByRef olApp As Outlook.Application) As Boolean
        On Error Resume Next

        Dim olNs As Outlook.NameSpace

        Err.Clear()

        IsOutlookConnectedToExchange = False

        olNs = olApp.GetNamespace("MAPI")
        If Not (olNs Is Nothing) Then
            If olNs.ExchangeConnectionMode = Outlook.OlExchangeConnectionMode.olNoExchange Or olNs.ExchangeConnectionMode = Outlook.OlExchangeConnectionMode.olOffline Then
                IsOutlookConnectedToExchange = False
            Else
                IsOutlookConnectedToExchange = True
            End If
        End If

        'cleanup
        olNs = Nothing

    End Function


    ''' <summary>
    ''' Shows frmChooseOutlookFolders through ShowIt. The form is handed the caller's dictionary
    ''' object itself, not a copy. The ByRef argument is replaced by the form's folderList only when
    ''' ShowIt returns True. There is no error handler, so an exception propagates to the caller and
    ''' Terminate is never called.
    ''' </summary>
    Public Function PickOutlookFolders(ByRef olApp As Outlook.Application, ByRef allowMultiFolder As Boolean, ByRef ioFoldersCollection As Dictionary(Of String, CFolder), ByRef inTitle As String, Optional ByRef theLastFolderChosen As String = "") As Boolean

        Dim chooseFolders As frmChooseOutlookFolders

        chooseFolders = New frmChooseOutlookFolders

        chooseFolders.Application = olApp
        chooseFolders.SingleFolderOnly = (Not allowMultiFolder)
        chooseFolders.folderList = ioFoldersCollection
        chooseFolders.MainLabel = inTitle

        ' An empty string means no folder is preselected.
        If theLastFolderChosen <> "" Then
            chooseFolders.LastFolderChosen = theLastFolderChosen
        End If

        PickOutlookFolders = chooseFolders.ShowIt()


        If PickOutlookFolders = True Then
            ioFoldersCollection = chooseFolders.folderList
        End If

        ' Terminate runs only after folderList has been read back from the form.
        chooseFolders.Terminate()

        'cleanup
        chooseFolders = Nothing

    End Function

    ''' <summary>
    ''' Reads the "UseNativeOutlookPickFolders" setting, default 0, to choose between the form's
    ''' native picker and its dialog. On the dialog path, only DialogResult.OK counts as success.
    ''' Either way, the dictionary is replaced only on success. Any error, including a stored
    ''' setting that will not convert to Integer, shows a message box and returns False.
    ''' </summary>
    Public Function PickOutlookFolders1(ByRef olApp As Outlook.Application, ByRef allowMultiFolder As Boolean, ByRef ioFoldersCollection As Dictionary(Of String, CFolder), ByRef inTitle As String, Optional ByRef theLastFolderChosen As String = "") As Boolean
        On Error GoTo ErrHandler

        Dim chooseFolders As frmChooseOutlookFolders3
        Dim dlgResult As DialogResult
        Dim theSts As Boolean
        Dim useNativePicker As Integer
        Dim theSection As String
        Dim theFunction As String
        Dim theMsg As String

        theSts = False

        chooseFolders = New frmChooseOutlookFolders3

        chooseFolders.Application = olApp
        chooseFolders.SingleFolderOnly = (Not allowMultiFolder)
        chooseFolders.folderList = ioFoldersCollection
        chooseFolders.MainLabel = inTitle

        If theLastFolderChosen <> "" Then
            chooseFolders.LastFolderChosen = theLastFolderChosen
        End If

        useNativePicker = GetSetting(GetAppTitle, "ElnetoSoftware", "UseNativeOutlookPickFolders", 0)
        If useNativePicker Then
            theSts = chooseFolders.NativePickFolder()
            If theSts Then
                ioFoldersCollection = chooseFolders.folderList
            End If
        Else
            dlgResult = chooseFolders.ShowDialog()

            ' The dialog result is logged by its enum name, for example "Cancel", which helps
            ' trace why no folders came back.
            Call WriteToLog("PickOutlookFolders1", "CExtendedMAPI", "dlgResult: " & dlgResult.ToString)

            If dlgResult = DialogResult.OK Then
                ioFoldersCollection = chooseFolders.folderList
                theSts = True
            End If
        End If

        PickOutlookFolders1 = theSts

        'cleanup
        chooseFolders = Nothing

        Exit Function
ErrHandler:
        theSection = m_section

        theMsg = "Error occurred.  Reason: " & Err.Description

        Call YSUtil_MsgBox(theMsg, 0, theSection & ".PickOutlookFolders1")

    End Function

    ''' <summary>
    ''' Returns the cached name once m_currentUserValid is set. Otherwise it asks SSSafeCurrentUser
    ''' and falls back to the Outlook namespace's CurrentUser when the safe object reports an empty
    ''' name. The result has the form "Name" or "Name; Address", and it is cached in both the
    ''' success path and the error path.
    ''' </summary>
    Public Function GetCurrentUser(ByRef olApp As Outlook.Application) As String
        On Error GoTo ErrHandler

        Const svcName As String = "ElnetoSystems.CExtendedMAPIProperties"
        Dim lastLineNumber As Integer
        Dim userName As String
        Dim toNs As Outlook.NameSpace
        Dim cUser As Outlook.Recipient
        Dim theSafeCurrentUser As Object
        Dim theSafeUserAddress As String

        lastLineNumber = 2
        If m_currentUserValid Then

            GetCurrentUser = m_currentUserName
            Exit Function
        End If

        theSafeCurrentUser = CreateObject("SSOutlook.SSSafeCurrentUser")

        lastLineNumber = 4
        If theSafeCurrentUser.name = "" Then

            lastLineNumber = 6
            toNs = olApp.GetNamespace("MAPI")

            lastLineNumber = 8
            cUser = toNs.CurrentUser

            lastLineNumber = 10
            userName = cUser.Name


            lastLineNumber = 12
            ' The address is appended only when cUser.Type is 1. For any other type the result is
            ' the bare name.
            If cUser.Type = 1 Then

                lastLineNumber = 14
                userName = userName & "; " & cUser.Address
            End If
            'cleanup
            cUser = Nothing
            toNs = Nothing
        Else
            lastLineNumber = 16
            userName = theSafeCurrentUser.name
            lastLineNumber = 18
            ' On this path the address is appended only for SMTP entries, giving, for example,
            ' "Name; address". Exchange users get the name alone.
            If theSafeCurrentUser.Type = "SMTP" Then
                lastLineNumber = 20
                userName = userName & "; " & theSafeCurrentUser.Address
            End If
            lastLineNumber = 22
            ' Cleanup is called only on this branch, because only here is the safe object used
            ' past the name check.
            theSafeCurrentUser.Cleanup()
        End If

        m_currentUserValid = True
        m_currentUserName = userName

        GetCurrentUser = userName

        'cleanup
        theSafeCurrentUser = Nothing

        Exit Function
ErrHandler:
        Dim Msg As String
        Dim reply As MsgBoxResult
        reply = 0

        Msg = "Error occurred retrieving current user name. " & _
            " LastLineNumber: " & CStr(lastLineNumber) & "; Reason: " & Err.Description & vbCrLf & _
            "Continuing..."

        Call YSUtil_MsgBox(Msg, reply, m_section & ".GetCurrentUser")

        'cleanup
        theSafeCurrentUser = Nothing

        ' A failure still marks the cache as valid. The error message therefore appears once, and
        ' later calls return "" without retrying.
        m_currentUserValid = True
        m_currentUserName = ""

        GetCurrentUser = ""

    End Function

    ''' <summary>
    ''' Acts only when the version string starts with "1", for example "16.0"; other versions return
    ''' True at once. A header-only item is marked for download, and DownloadState is then polled
    ''' until it changes or more than 3 seconds pass. The function returns True only when the item
    ''' ends up fully downloaded.
    ''' </summary>
    Public Function WaitForDownload(ByRef outlookVersion As String, ByRef olItem As Object, Optional ByRef sectionAndFunctionName As String = "") As Boolean
        On Error GoTo ErrHandler

        Dim loopWait As Boolean
        Dim waitSec As Integer
        Dim waitStartTime As Date

        Call WriteToLog("DraneLor", "WaitForDownload", "Entering")

        WaitForDownload = True

        If Left(outlookVersion, 1) = "1" Then
            If olItem.DownloadState = olHeaderOnly Then
                WaitForDownload = False
                olItem.MarkForDownload = olMarkedForDownload

                'wait for the message to actually be marked for download
                loopWait = True

                waitStartTime = Now()
                Call WriteToLog("JalverexShared", "WaitForDownload", "Waiting for download to occur")
                While loopWait
                    If olItem.DownloadState = olHeaderOnly Then
                        ' DateDiff counts whole seconds, and Abs keeps the count positive if the
                        ' clock moves backward. The loop stops at the first check where the count
                        ' reaches 4, which is about 4 seconds after marking.
                        waitSec = Math.Abs(DateDiff(DateInterval.Second, waitStartTime, Now()))

                        If (waitSec > 3) Then
                            loopWait = False
                        End If
                    Else
                        Call WriteToLog("DraneLor", "WaitForDownload", "Item downloaded normally")
                        loopWait = False
                    End If

                    ' DoEvents pumps pending window messages on each pass. The loop never sleeps,
                    ' so it keeps the thread busy until it exits.
                    Application.DoEvents()
                End While

                ' Any state other than olFullItem counts as failure, including a state that is
                ' still only marked for download. The result stays False in that case.
                If (olItem.DownloadState = olFullItem) Then
                    WaitForDownload = True
                Else
                    Call YSUtil_MsgBox("Error occurred: Item not downloaded within allocated time for " _
                    & sectionAndFunctionName, MsgBoxResult.Ok, m_section & ".WaitForDownload")
                End If
            End If
        End If

        Call WriteToLog("DraneLor", "WaitForDownload", "Leaving: " & CStr(WaitForDownload))

        Exit Function
' The return value is whatever was last assigned. An item without DownloadState fails at the first
' check, before anything is set to False, so the function shows this message yet still returns
' True.
ErrHandler:
        Call YSUtil_MsgBox("Error occurred: Item not downloaded within allocated time for item from " _
             & sectionAndFunctionName, MsgBoxResult.Ok, m_section & ".WaitForDownload")
        Err.Clear()

    End Function

    ''' <summary>
    ''' Inserts the text at character position pos of the email's body (0 = the start) through
    ''' its inspector's Word editor, then saves the item. On an error a message box is shown and
    ''' the function returns False.
    ''' </summary>
    Public Function InsertIntoRTFEmail(ByRef email As Object, ByRef textToInsert As String, ByRef sectionAndFunctionName As String, Optional ByRef pos As Integer = 0) As Boolean
        On Error GoTo ErrHandler

        Dim lastLineNumber As Integer
        Dim wdDoc As Microsoft.Office.Interop.Word.Document

        lastLineNumber = 2
        ' Label 2 covers getting the editor, 4 covers the insertion and 6 covers the save, so the
        ' error message tells which step failed.
        wdDoc = CType(email.GetInspector.WordEditor, Microsoft.Office.Interop.Word.Document)
        lastLineNumber = 4
        ' Setting Text on the empty range at pos inserts there without replacing anything.
        wdDoc.Range(pos, pos).Text = textToInsert
        lastLineNumber = 6
        ' If Save fails, the text has already been inserted into the open editor but is not saved.
        ' The handler then reports step 6, and the function returns False.
        email.Save()

        InsertIntoRTFEmail = True
        wdDoc = Nothing

        Exit Function
ErrHandler:
        Call YSUtil_MsgBox("Error occurred at line number " & CStr(lastLineNumber) & " inserting text for " _
            & sectionAndFunctionName & "; Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".InsertIntoRTFEmail")

    End Function
End Class
