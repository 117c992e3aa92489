Option Explicit On

Imports ElnetoRegistration
Imports DraneLor
Imports XDMessaging
Imports XDMessaging.Entities.Listeners

Public Class frmMain
    ''' <summary>
    ''' Add-in ids compared with each module's stored AddInId in CheckForSecurity. The first two
    ''' skip the licence check entirely. The third sends the module to CheckDuplicateEliminators
    ''' instead of AllowedToRun.
    ''' </summary>
    Private Const m_addInIdContactsSortOrder As Integer = 40
    Private Const m_addInIdInternal As Integer = -1
    Private Const m_addInIdDuplicateEliminators As Integer = 32

    ''' <summary>
    ''' The first character of every channel message selects an action and the rest is its payload,
    ''' as ProcessChannelMessage splits it. Only some codes are acted on when received; others only
    ''' prefix messages this form sends.
    ''' </summary>
    Private Const m_commandReady As String = "0"
    Private Const m_commandCheckForUpdates As String = "1"
    Private Const m_commandCheckForUpdatesShowProgress As String = "2"
    Private Const m_commandCheckSecurity As String = "3"
    Private Const m_commandCheckForSecurityThenUpdates As String = "4"
    Private Const m_commandExit As String = "5"
    Private Const m_commandOutlookDisableOneModule As String = "6"
    Private Const m_commandOutlookTakeFocusBack As String = "7"
    Private Const m_commandOutlookSendMessageToModule As String = "8"
    Private Const m_commandOutlookSendEmail As String = "9"

    Private Const m_commandCheckSecurityOneModule As String = "A"

    Private m_command As Integer
    Private m_commandData As String
    ''' <summary>
    ''' Re-entrancy guard for m_timer_Tick. DoEvents in CheckForSecurity and the modal dialogs in
    ''' CheckForUpgrades let further Tick events run while one message is still being handled.
    ''' </summary>
    Private m_currentlyProcessing As Boolean
    ''' <summary>
    ''' Holds raw channel strings in arrival order. OnMessageReceived fills it and the timer drains
    ''' it, so commands run from the timer rather than inside the listener's event.
    ''' </summary>
    Private m_queue As Queue
    ''' <summary>
    ''' Its 1000 ms interval means a queued message can wait about a second before it is processed.
    ''' </summary>
    Private WithEvents m_timer As Timer

    Private m_broadcast As IXDBroadcaster
    Private m_client As XDMessagingClient
    Private WithEvents m_listener As IXDListener
    Private m_uniqueInstanceName As String

    ''' <summary>
    ''' Filled only in CheckForUpgrades, and only when no upgrade was found and progress was
    ''' requested.
    ''' </summary>
    Private m_langStrings As Dictionary(Of String, String)

    ''' <summary>
    ''' Sets up the queue, the polling timer and the messaging channels, announces readiness, then
    ''' hides so the form acts as an invisible message pump.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo Error_Handler
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        YSUtil_Initialize("", "ElnetoSoftware")

        WriteToLog("Load", "Entering with " & Me.Handle.ToString)

        ' The queue must exist before InitializeMode registers the listener, because
        ' OnMessageReceived enqueues without checking for Nothing.
        m_currentlyProcessing = False
        m_queue = New Queue

        m_timer = New Timer
        m_timer.Interval = 1000
        m_timer.Start()

        ' Must run before GiveFocusBack and the ready broadcast below, since both send through the
        ' m_broadcast it creates.
        InitializeMode(XDTransportMode.Compatibility)
        GiveFocusBack()

        ' The ready message is code "0" followed by this window's handle, e.g. handle 1234 gives
        ' "01234". The same reply is sent whenever a ready command arrives.
        Me.m_broadcast.SendToChannel("OutlookCommand", (m_commandReady & Me.Handle.ToString))

        ' Hidden once Show has finished: a form hidden inside its own Load event is shown all the same.
        Me.BeginInvoke(New MethodInvoker(AddressOf Me.Hide))
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Exit Sub
' A failure skips the remaining Load steps, so the channels, the ready message or the hide may not
' happen. The cursor is still restored.
Error_Handler:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "Tutis.Load")
    End Sub

    ''' <summary>
    ''' Disposes any previous listener before creating a new client, so a second call does not leave
    ''' two listeners raising MessageReceived.
    ''' </summary>
    Private Sub InitializeMode(ByVal mode As XDTransportMode)
        m_uniqueInstanceName = My.Application.Info.ProductName & ":" & Me.Handle.ToString()

        If Not m_listener Is Nothing Then
            m_listener.Dispose()
            m_listener = Nothing
        End If

        m_client = New XDMessagingClient()
        ' Because m_listener is declared WithEvents, this assignment attaches OnMessageReceived to
        ' the new listener automatically.
        m_listener = m_client.Listeners.GetListenerForMode(mode)
        ' Only messages on these two channels reach OnMessageReceived, and both are treated alike
        ' as command strings.
        m_listener.RegisterChannel("TutisCommand")
        m_listener.RegisterChannel("BinaryChannel1")

        m_broadcast = Me.m_client.Broadcasters.GetBroadcasterForMode(mode, False)
    End Sub

    ''' <summary>
    ''' Only queues the message text. Parsing, dialogs and upgrade work happen later on timer ticks.
    ''' </summary>
    Private Sub OnMessageReceived(ByVal sender As Object, ByVal e As XDMessageEventArgs) Handles m_listener.MessageReceived
        On Error GoTo Error_Handler
        Dim channelMessage As String

        channelMessage = e.DataGram.Message
        m_queue.Enqueue(channelMessage)

        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "Tutis.OnMessageReceived")
    End Sub

    ''' <summary>
    ''' Takes at most one message per tick, so a burst of five messages takes about five seconds to
    ''' drain.
    ''' </summary>
    Private Sub m_timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_timer.Tick
        On Error GoTo Error_Handler
        Dim channelMessage As String

        ' The flag is set before processing and cleared after. A tick raised while
        ' ProcessChannelMessage pumps messages therefore returns at once instead of starting a
        ' second message.
        If Not m_currentlyProcessing Then
            m_currentlyProcessing = True
            If m_queue.Count > 0 Then
                WriteToLog("TimerTick", "Processing message")
                channelMessage = CStr(m_queue.Dequeue)
                ProcessChannelMessage(channelMessage)
            End If
            m_currentlyProcessing = False
        End If
        Exit Sub
' Errors raised by the logging or dequeue steps land here. Clearing the flag stops one failure
' from blocking every later tick.
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "ElnetoSoftware.TimerTick")
        m_currentlyProcessing = False
    End Sub

    ''' <summary>
    ''' Splits the message into a one-character code and its payload, e.g. "4a; b; c" gives code "4"
    ''' and payload "a; b; c". An empty message makes Substring(0, 1) raise, which the handler below
    ''' reports.
    ''' </summary>
    Private Sub ProcessChannelMessage(ByVal channelMessage As String)
        On Error GoTo Error_Handler
        Dim command As String
        Dim commandData As String

        command = channelMessage.Substring(0, 1)
        commandData = channelMessage.Substring(1)

        ' Only codes "0" to "5" are dispatched. Any other code, including those this form uses for
        ' outgoing messages, is just logged as unknown.
        Select Case command
            Case m_commandCheckSecurity
                CheckForSecurity(commandData)
            ' The security pass runs first, so any disable messages go out before an upgrade
            ' prompt appears.
            Case m_commandCheckForSecurityThenUpdates
                CheckForSecurity(commandData)
                CheckForUpgrades(commandData, False)
            Case m_commandCheckForUpdates
                CheckForUpgrades(commandData, False)
            Case m_commandCheckForUpdatesShowProgress
                CheckForUpgrades(commandData, True)
            Case m_commandReady
                Me.m_broadcast.SendToChannel("OutlookCommand", (m_commandReady & Me.Handle.ToString))
            Case m_commandExit
                ' Application.Exit ends the message loop, so the timer stops along with the form.
                Me.Close()
                System.Windows.Forms.Application.Exit()
            Case Else
                WriteToLog("MessageReceived", "Unknown command")
        End Select
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "Tutis.ProcessChannelMessage")
    End Sub

    ''' <summary>
    ''' Reads the payload as triples of section, friendly name and module details, e.g. "S1; Name
    ''' One; d1; S2; Name Two; d2" gives two modules. Each section's stored AddInId decides how it
    ''' is checked. A refused module is disabled by sending code "6" plus its section name. Returns
    ''' True once every triple is handled, False if an error stops it.
    ''' </summary>
    Private Function CheckForSecurity(ByVal commandData As String) As Boolean
        Dim canRun As Boolean
        Dim friendlyName As String
        Dim moduleDetails As String
        Dim addInId As Integer
        Dim section As String
        Dim delimiters(0) As String
        Dim splitNames() As String
        Dim line As Integer

        ' The separator is the two-character "; ", so entries joined by ";" alone stay together.
        ' RemoveEmptyEntries drops blanks from doubled separators, which shifts the triples.
        delimiters(0) = "; "
        On Error GoTo Error_Handler

        WriteToLog("Tick", "Entering")
        CheckForSecurity = False
        ' line records progress; the error message shows it to tell which step failed.
        line = 10
        line = 12
        splitNames = commandData.Split(delimiters, System.StringSplitOptions.RemoveEmptyEntries)

        WriteToLog("Tick", "Names: " & commandData)

        For i As Integer = 0 To (splitNames.Length - 1) Step 3
            section = splitNames(i)

            ' The engine section is skipped, but Step 3 still consumes its name and details slots.
            If section <> "ElnetoSoftwareEngine" Then
                friendlyName = splitNames(i + 1)
                moduleDetails = splitNames(i + 2)
                ' A section with no stored AddInId reads as 0. AllowedToRun then logs a warning
                ' and allows it.
                addInId = CInt(GetSetting(YSUtil_GetAppTitle(), section, "AddInId", CStr(0)))
                If addInId = m_addInIdContactsSortOrder Or addInId = m_addInIdInternal Then
                    canRun = True
                ElseIf addInId = m_addInIdDuplicateEliminators Then
                    'This is the parent module for all of the duplicate eliminators
                    line = 14
                    Call CheckDuplicateEliminators(friendlyName, section)
                Else
                    line = 16
                    ' Only the disable message acts on a refusal; canRun is not used after the
                    ' loop.
                    canRun = AllowedToRun(friendlyName, section, addInId)
                    If Not canRun Then
                        line = 18
                        m_broadcast.SendToChannel("OutlookCommand", (m_commandOutlookDisableOneModule & section))
                    End If
                End If
                ' DoEvents keeps windows responsive between modules. Any ticks it raises are
                ' turned away by m_currentlyProcessing.
                My.Application.DoEvents()
            End If
        Next i
        CheckForSecurity = True
        WriteToLog("Tick", "Leaving")

        Exit Function
Error_Handler:
        YSUtil_MsgBox("Error occurred at line " & CStr(line) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "Tutis.CheckForTutis")
    End Function

    ''' <summary>
    ''' Sends the bare code "7" with no payload. The return value was set to False first, so an
    ''' error returns False and success returns True.
    ''' </summary>
    Private Function GiveFocusBack() As Boolean
        On Error GoTo Error_Handler
        GiveFocusBack = False

        m_broadcast.SendToChannel("OutlookCommand", m_commandOutlookTakeFocusBack)

        Return True
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "Tutis.GiveFocusBack")
    End Function

    ''' <summary>
    ''' Allows by default: an empty section or zero id is logged and allowed. Otherwise a
    ''' per-section flag under the engine key picks one of two checks. If the flag is set,
    ''' frmSecurity decides. If not, the activation object denies only a trial with zero days left.
    ''' </summary>
    Private Function AllowedToRun(ByVal friendlyName As String, ByVal section As String, ByVal addInId As Integer) As Boolean
        On Error GoTo Error_Handler
        Dim objActivation As CActivation

        AllowedToRun = True

        If section = "" Then
            WriteToLog("CheckSecurity", "Warning: No valid section name")
            Return AllowedToRun
        ElseIf addInId = 0 Then
            WriteToLog("CheckSecurity", "Warning: No valid addInId for " & section)
            Return AllowedToRun
        End If

        WriteToLog("CheckSecurity", "Checking " & section)
        ' GetSetting returns a string. A section never written reads as the default True, which VB
        ' converts to Boolean for this test.
        If GetSetting(YSUtil_GetAppTitle(), "ElnetoSoftware", section, True) Then
            Dim alreadyLoaded As Boolean
            Dim loadedForm As Form
            Dim windowTitle As String

            alreadyLoaded = False
            ' OpenForms is zero-based, hence i - 1. If any open window title contains the friendly
            ' name, the module counts as already shown: no second security form opens and True is
            ' returned.
            For i As Integer = 1 To My.Application.OpenForms.Count
                loadedForm = My.Application.OpenForms.Item(i - 1)
                windowTitle = loadedForm.Text
                If (windowTitle.Contains(friendlyName)) Then
                    WriteToLog("CheckSecurity", "Found already displayed: " & windowTitle)
                    alreadyLoaded = True
                    loadedForm = Nothing
                    Exit For
                End If
                loadedForm = Nothing
            Next

            If Not alreadyLoaded Then
                Dim securityForm As frmSecurity
                securityForm = New frmSecurity
                securityForm.AddInId = addInId
                ' frmSecurity gets the broadcaster so it can send its own channel messages.
                Return securityForm.ModuleCanRun(m_broadcast, friendlyName, section)
            End If
        Else
            If addInId <> 0 Then
                objActivation = New CActivation(section, addInId)
                ' When not in trial mode, or when trial days remain, AllowedToRun stays True.
                If objActivation.IsInTrialMode() Then
                    If objActivation.DaysLeftInTrial() = 0 Then
                        Dim objTrialMode As ElnetoRegistration.frmTrialMode
                        objTrialMode = New ElnetoRegistration.frmTrialMode

                        objTrialMode.AddInId = addInId
                        objTrialMode.friendlyName = friendlyName
                        objTrialMode.AppTitle = YSUtil_GetAppTitle()
                        objTrialMode.Section = section
                        objTrialMode.Engine = Me.m_broadcast
                        objTrialMode.Activation = objActivation

                        ' The trial dialog is modeless, so False is returned at once while it
                        ' stays open. It holds the broadcaster and activation object so it can act
                        ' on its own.
                        objTrialMode.Show()
                        objTrialMode.TopLevel = True
                        objTrialMode.BringToFront()
                        objTrialMode.Refresh()
                        objTrialMode.Activate()

                        AllowedToRun = False
                    End If
                End If
            Else
                WriteToLog("CheckSecurity", "Warning: Invalid addInId found")
                AllowedToRun = False
            End If
            objActivation = Nothing
        End If

        Exit Function
' An error returns whatever AllowedToRun held at that point, True unless it was already set to
' False.
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "Tutis.AllowedToRun")
    End Function

    ''' <summary>
    ''' Scans the program folder for "Duplicate*.lic" files. Each file's text names a product, which
    ''' is mapped to an id and saved as AddInId under the file name minus its extension. For
    ''' example, "DuplicateNotes.lic" holding "Duplicate Notes Eliminator" saves 13 under
    ''' "DuplicateNotes". Each file is then checked with AllowedToRun, and a refused one is disabled
    ''' with code "6".
    ''' </summary>
    Private Function CheckDuplicateEliminators(ByVal originalFriendlyName As String, ByVal section As String) As Boolean
        'Initializes some other settings that eliminator add-ins need.
        'Should be called before the add-in is enabled.
        Dim addInId As Integer
        On Error GoTo Error_Handler
        CheckDuplicateEliminators = False
        Dim line As Integer

        Dim fileList As CFileList
        Dim contents As String
        Dim variantFileName As String

        line = 4
        fileList = New CFileList
        fileList.FileNameMask = "Duplicate*.lic"
        fileList.FolderName = My.Application.Info.DirectoryPath
        line = 20
        WriteToLog("CheckDuplicateEliminators", "Looking for " & My.Application.Info.DirectoryPath & "\*.lic")
        WriteToLog("CheckDuplicateEliminators", "Found " & CStr(fileList.FileCount()) & " candidates")
        For i As Integer = 0 To fileList.FileCount() - 1
            WriteToLog("CheckDuplicateEliminators", "Checking " & fileList.FileName(i))
            line = 22
            ' Removes the last four characters, the ".lic" extension, to get the section name.
            variantFileName = fileList.FileName(i).Substring(0, Len(fileList.FileName(i)) - 4)
            line = 24
            contents = ReadContents(My.Application.Info.DirectoryPath & "\" & fileList.FileName(i))
            line = 26
            ' Matching is exact and case-sensitive on the whole file text. ReadContents has
            ' already removed one trailing newline.
            If contents = "Duplicate Appointments Eliminator" Then
                addInId = 8
            ElseIf contents = "Duplicate Contacts Eliminator" Then
                addInId = 9
            ElseIf contents = "Duplicate Email Eliminator" Then
                addInId = 10
            ElseIf contents = "Duplicate Email Eliminator Across Folders" Then
                addInId = 11
            ElseIf contents = "Duplicate Journals Eliminator" Then
                addInId = 12
            ElseIf contents = "Duplicate Notes Eliminator" Then
                addInId = 13
            ElseIf contents = "Duplicate Posts Eliminator" Then
                addInId = 14
            ElseIf contents = "Duplicate Tasks Eliminator" Then
                addInId = 15
            ElseIf contents = "Duplicate Eliminator Bundle" Or contents = "Eliminator Bundle" Then
                addInId = m_addInIdDuplicateEliminators
            End If
            line = 28
            ' Saved before the check, so a later CheckForSecurity pass finds this id for the
            ' section.
            Call SaveSetting(YSUtil_GetAppTitle(), variantFileName, "AddInId", CStr(addInId))

            line = 30
            If Not AllowedToRun(contents, variantFileName, addInId) Then
                m_broadcast.SendToChannel("OutlookCommand", (m_commandOutlookDisableOneModule & variantFileName))
            End If
        Next
        Exit Function
Error_Handler:
        YSUtil_MsgBox("Error occurred at line " & CStr(line) & ". Reason: " & Err.Description, MsgBoxResult.Ok, "ElnetoSoftware.CheckDuplicateEliminators")
    End Function

    ''' <summary>
    ''' Reads the whole file and strips one trailing CR-LF pair, e.g. "Duplicate Posts Eliminator"
    ''' &amp; vbNewLine becomes the bare name. Only a single pair is removed. On error it returns
    ''' Nothing, which VB's = compares as an empty string, so no product matches.
    ''' </summary>
    Private Function ReadContents(ByRef filePath As String) As String
        On Error GoTo Error_Handler
        Dim reader As System.IO.StreamReader
        Dim contents As String

        reader = My.Computer.FileSystem.OpenTextFileReader(filePath)
        contents = reader.ReadToEnd()
        If contents.EndsWith(vbNewLine) Then
            'Chop off newline character at end of line that appears when relying on VB to create the file 
            ReadContents = contents.Substring(0, Len(contents) - 2)
        Else
            ReadContents = contents
        End If
        reader.Close()
        reader.Dispose()
        reader = Nothing
        Exit Function
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "ElnetoSoftware.ReadContacts (" & filePath & ")")
    End Function

    ''' <summary>
    ''' Parses the payload as ";"-separated key=value pairs and passes AddInVersion1 plus the full
    ''' payload to CUpgrade.IsUpgradeAvailable. A reply of "No" means nothing to offer. Any other
    ''' reply is parsed as "|"-separated pairs and shown either as the reason no upgrade exists or
    ''' as an offer that installs on Yes. The form is hidden again in every path.
    ''' </summary>
    Private Sub CheckForUpgrades(ByVal myCommandData As String, Optional ByVal showProgress As Boolean = False)
        'Compare last date checked for upgrade in Windows Registry with today's date
        Dim myUpgrade As ElnetoRegistration.CUpgrade
        Dim response As String
        Dim enginePartOfCommandData As String
        Dim line As Integer
        Dim delimiters(0) As String

        delimiters(0) = "; "
        On Error GoTo Error_Handler

        line = 2
        ' When progress is requested, the hidden form is shown and brought forward with a busy
        ' cursor. This gives the later dialogs a visible owner.
        If showProgress Then
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Me.TopLevel = True
            Me.BringToFront()
            Me.Refresh()
            Me.Activate()
            Me.Visible = True
            My.Application.DoEvents()
        End If

        line = 6
        Dim userAllowsUpgrade As Boolean
        Dim upgradeableAddInName As String
        Dim upgradeableAddInFriendlyName As String
        Dim upgradeableURL As String
        Dim upgradeResponse As MsgBoxResult
        Dim upgradeDetailsDict As System.Collections.Generic.Dictionary(Of String, String)
        Dim userMessage As String

        userAllowsUpgrade = True
        ' The check date is stored before the check runs, so it is recorded even if the check
        ' fails.
        SaveSetting(YSUtil_GetAppTitle(), "ElnetoSoftware", "LastUpdateCheck", Today)

        myUpgrade = New ElnetoRegistration.CUpgrade
        line = 8
        enginePartOfCommandData = "Unknown"
        upgradeDetailsDict = New System.Collections.Generic.Dictionary(Of String, String)

        Dim commandDataSplit() As String
        Dim commandDataKeyValueSplit() As String
        Dim keyValue As String
        Dim i As Long

        'Assign the values passed in the command.data
        commandDataSplit = myCommandData.Split(";"c)
        line = 810
        For i = commandDataSplit.GetLowerBound(0) To commandDataSplit.GetUpperBound(0)
            line = 820
            keyValue = commandDataSplit(i)
            commandDataKeyValueSplit = keyValue.Split("="c)
            WriteToLog("CheckForUpgrades", "KeyValueElement: " & commandDataKeyValueSplit(0))
            line = 830
            WriteToLog("CheckForUpgrades", "KeyValueElement.Length: " & CStr(commandDataKeyValueSplit.Length))
            If commandDataKeyValueSplit.Length > 1 Then
                upgradeDetailsDict.Add(Trim(commandDataKeyValueSplit(0)), Trim(commandDataKeyValueSplit(1)))
            End If
            line = 840
        Next i

        line = 850
        ' A missing AddInVersion1 key makes Item raise, shown with marker 850. Its value is
        ' appended after the fixed engine prefix and "-v".
        enginePartOfCommandData = "ElnetoSoftwareEngine-v" & upgradeDetailsDict.Item("AddInVersion1")
        line = 860
        response = myUpgrade.IsUpgradeAvailable(enginePartOfCommandData, myCommandData, showProgress)
        upgradeDetailsDict = Nothing

        ' Any reply other than exactly "No" is treated as key=value data.
        If Not response = "No" Then
            WriteToLog("CheckForUpgrades", "Response: " & response)
            upgradeDetailsDict = New Dictionary(Of String, String)
            commandDataSplit = response.Split("|"c)
            line = 91
            For i = commandDataSplit.GetLowerBound(0) To commandDataSplit.GetUpperBound(0)
                WriteToLog("CheckForUpgrades", "keyValue " & CStr(i) & ": " & commandDataSplit(i))
                line = 92
                keyValue = commandDataSplit(i)
                commandDataKeyValueSplit = keyValue.Split("="c)
                line = 93
                If commandDataKeyValueSplit.Length > 1 Then
                    line = 94
                    upgradeDetailsDict.Add(Trim(commandDataKeyValueSplit(0)), Trim(commandDataKeyValueSplit(1)))
                End If
            Next i

            ' This reply carries only a UserMessage, in which "~" marks a line break.
            If response.StartsWith("UpgradeAvailable=No") Then
                userMessage = upgradeDetailsDict.Item("UserMessage")
                userMessage = userMessage.Replace("~", vbNewLine)
                line = 950
                WriteToLog("CheckForUpgrades", "Informing user why no upgrade is available: " & userMessage)
                Dim theFormEx As frmUpgradeAvailableEx
                theFormEx = New frmUpgradeAvailableEx
                theFormEx.txtMessage.Text = userMessage
                theFormEx.UpgradeAvailable = False
                upgradeResponse = CType(theFormEx.ShowDialog(), MsgBoxResult)
            Else
                line = 960
                ' All four keys are required; a missing one raises, and the line marker shows
                ' which.
                upgradeableAddInName = upgradeDetailsDict.Item("UpgradeableAddInName")
                line = 962
                upgradeableAddInFriendlyName = upgradeDetailsDict.Item("UpgradeableAddInFriendlyName")
                line = 964
                upgradeableURL = upgradeDetailsDict.Item("UpgradeableURL")
                line = 966
                userMessage = upgradeDetailsDict.Item("UserMessage")
                userMessage = userMessage.Replace("~", vbNewLine)
                line = 98
                WriteToLog("CheckForUpgrades", "Asking to upgrade: " & userMessage)
                Dim theFormEx As frmUpgradeAvailableEx
                theFormEx = New frmUpgradeAvailableEx
                theFormEx.UpgradeAvailable = True
                theFormEx.txtMessage.Text = userMessage
                ' Comparing the dialog result with MsgBoxResult.Yes works because DialogResult.Yes
                ' and MsgBoxResult.Yes share the value 6.
                upgradeResponse = CType(theFormEx.ShowDialog(Me), MsgBoxResult)
                WriteToLog("CheckForUpgrades", "User Response: " & upgradeResponse.ToString)
                If upgradeResponse = MsgBoxResult.Yes Then
                    WriteToLog("CheckForUpgrades", "URL: " & upgradeableURL & "; showProgress: " & CStr(showProgress))
                    myUpgrade.InstallUpdate(m_broadcast, upgradeableURL, showProgress)
                End If
            End If
        Else
            line = 20
            ' Without a progress request, a "No" reply ends silently.
            If showProgress Then
                Dim upgradeBox As frmUpgradeCheckComplete
                Dim message As String
                Dim title As String

                YSUtil_LoadLanguageStrings(m_langStrings, "ElnetoSoftware")
                ' Title and text are entries 208 and 209 of the loaded language strings.
                title = YSUtil_GetHelpForControl(m_langStrings, CStr(208))
                message = YSUtil_GetHelpForControl(m_langStrings, CStr(209))

                upgradeBox = New frmUpgradeCheckComplete

                upgradeBox.lblInstructions.Text = message
                upgradeBox.Text = title

                ' Shown modelessly, so this method finishes while the box stays open.
                upgradeBox.Show()
                upgradeBox.TopLevel = True
                upgradeBox.BringToFront()
                upgradeBox.Refresh()
                upgradeBox.Activate()
            End If
        End If

        ' The error handler does the same, so the form goes back to being invisible however the
        ' check ends.
        Me.Visible = False
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        myUpgrade = Nothing

        Exit Sub
Error_Handler:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Me.Visible = False
        ' Err.LastDllError is added to the message alongside the line marker.
        YSUtil_MsgBox("Error occurred at line " & CStr(line) & _
                      "(" & CStr(Err.LastDllError) & ").  Reason: " & Err.Description, , "Tutis.CheckForUpgrades")
    End Sub

    ''' <summary>
    ''' Shows the trial dialog with fixed values. Unlike AllowedToRun, it sets no Activation object.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim objTrialMode As ElnetoRegistration.frmTrialMode
        objTrialMode = New ElnetoRegistration.frmTrialMode

        objTrialMode.AddInId = 52
        objTrialMode.friendlyName = "Delete Stale Emails"
        objTrialMode.AppTitle = YSUtil_GetAppTitle()
        objTrialMode.Section = "ElnetoSoftware"
        objTrialMode.Engine = Me.m_broadcast

        objTrialMode.Show()

    End Sub

    ''' <summary>
    ''' A new CLog is created for each call, and every entry is tagged with "Tutis" and the caller's
    ''' title.
    ''' </summary>
    Private Sub WriteToLog(ByVal title As String, ByVal msg As String)
        Dim logObject As New CLog()
        logObject.SaveMessage("Tutis", title, msg)
        logObject = Nothing
    End Sub
End Class
