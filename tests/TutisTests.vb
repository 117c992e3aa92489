Imports XDMessaging
Imports ElnetoRegistration

' Tutis's frmMain as the program starts it, with this test in the Outlook add-in's place.
Public Class TutisTests
    ''' <summary>
    ''' Registry application name under which every setting these tests write or read is kept;
    ''' GetSetting, SaveSetting and DeleteSetting all take it as their first argument.
    ''' </summary>
    Private Const App As String = "ElnetoSoftware"
    ''' <summary>
    ''' Shared by all the tests in the class, so the form and what it remembers carry over from one
    ''' test to the next.
    ''' </summary>
    Private Shared m_form As Tutis.frmMain
    ''' <summary>
    ''' The reply that marks the end of a command's replies: "0" followed by the form's window
    ''' handle, so a handle of 1234 gives "01234".
    ''' </summary>
    Private Shared m_ready As String
    Private Shared m_startReplies As New List(Of String)
    ''' <summary>
    ''' Fed by the listener's handler on the listener's own thread and drained on the test or UI
    ''' thread, so it needs a thread-safe queue; replies are taken in the order they were added.
    ''' </summary>
    Private Shared m_replies As Concurrent.BlockingCollection(Of String)
    ''' <summary>
    ''' Sends commands on the channels the form listens on, in the add-in's place.
    ''' </summary>
    Private Shared m_engine As IXDBroadcaster

    ' Listens on OutlookCommand as the add-in does, once for all the tests here.
    Private Shared Sub Listen()
        ' The listener and broadcaster are made once; later calls only reuse them.
        If m_replies IsNot Nothing Then Exit Sub
        m_replies = New Concurrent.BlockingCollection(Of String)
        Dim client As New XDMessagingClient
        ' Made off the test's thread, whose context would not keep the replies in order.
        Dim listener As IXDListener = Threading.Tasks.Task.Run(Function() client.Listeners.GetListenerForMode(XDTransportMode.Compatibility)).Result
        listener.RegisterChannel("OutlookCommand")
        ' Only the message text is kept, and the sender and channel are dropped, so replies from
        ' every channel land in one queue.
        AddHandler listener.MessageReceived, Sub(sender, e) m_replies.Add(e.DataGram.Message)
        m_engine = client.Broadcasters.GetBroadcasterForMode(XDTransportMode.Compatibility, False)
    End Sub

    ' Starts frmMain once for all the tests here and keeps what it sent on start.
    Private Shared Sub StartTutis()
        If m_form IsNot Nothing Then Exit Sub
        ' The listener must exist before the form starts, or the replies sent during startup would
        ' be lost.
        Listen()
        Ui.Run(Sub()
                   m_form = New Tutis.frmMain
                   m_form.Show()
                   ' Handle is read inside the UI-thread action, on the thread that owns the form.
                   m_ready = "0" & m_form.Handle.ToString()
               End Sub)
        ' Ui.Run clears Boxes before the action, so any box found here came from the form's
        ' startup.
        Assert.Empty(Ui.Boxes)
        ' Exactly two startup replies are taken. On a 10 s timeout, Nothing is stored instead,
        ' which makes the first test's comparison fail.
        m_startReplies.Add(NextReply())
        m_startReplies.Add(NextReply())
    End Sub

    Private Shared Function NextReply() As String
        Dim reply As String = Nothing
        ' TryTake leaves reply as Nothing when nothing arrives within 10 s, so callers see Nothing
        ' rather than an exception.
        m_replies.TryTake(reply, 10000)
        Return reply
    End Function

    ' Sends command, then "0", on the UI thread while steps run; returns the replies before the ready one.
    Private Shared Function Send(ByVal command As String, ByVal ParamArray steps() As Func(Of Boolean)) As List(Of String)
        StartTutis()
        Dim replies As New List(Of String)
        Ui.Run(Sub()
                   ' Steps are queued inside the action because Ui.Run empties the step queue
                   ' before it runs the action. Steps queued before Run would be discarded.
                   Ui.Steps(steps)
                   m_engine.SendToChannel("TutisCommand", command)
                   ' The "0" goes after the command, and the listener keeps arrival order, so the
                   ' ready reply follows every reply the command produced.
                   m_engine.SendToChannel("TutisCommand", "0")
                   ' 40 s is longer than the 30 s step deadline Ui.Run sets, so a stuck dialog is
                   ' cancelled and reported before this loop gives up.
                   Dim deadline As DateTime = DateTime.Now.AddSeconds(40)
                   Dim reply As String = Nothing
                   Dim ready As Boolean = False
                   Do Until ready Or DateTime.Now > deadline
                       ' The form lives on this same UI thread. Without pumping, it could not
                       ' receive the command or show dialogs, and Ui's timer could not run steps
                       ' or answer boxes.
                       Application.DoEvents()
                       ' The short 20 ms wait keeps the message pump turning between takes.
                       If m_replies.TryTake(reply, 20) Then
                           If reply = m_ready Then ready = True Else replies.Add(reply)
                       End If
                   Loop
                   ' The marker string becomes one of the returned replies, so any assertion on
                   ' the list fails and shows why.
                   If Not ready Then replies.Add("no ready reply")
               End Sub)
        Return replies
    End Function

    ' The form's title and the texts of its visible controls.
    Private Shared Function Describe(ByVal c As Control) As String
        ' Depth-first, in Controls order. Hidden controls and everything under them are skipped,
        ' and empty texts are dropped. A form "Upgrade" with a label "Hi" and buttons "No" and
        ' "Yes" gives "Upgrade Hi No Yes".
        Dim parts As New List(Of String) From {c.Text}
        For Each child As Control In c.Controls
            If child.Visible Then parts.Add(Describe(child))
        Next
        Return String.Join(" ", parts.Where(Function(p) p <> ""))
    End Function

    ' A step that describes the shown form of type T into shown and presses its button named name.
    Private Shared Function Press(Of T As Form)(ByVal name As String, ByVal shown As List(Of String)) As Func(Of Boolean)
        ' Ui retries the returned step every 100 ms until it returns True.
        Return Function()
                   Dim f As T = Ui.Open(Of T)()
                   ' False means the dialog is not shown yet, so the step stays at the head of the
                   ' queue.
                   If f Is Nothing Then Return False
                   shown.Add(Describe(f))
                   ' Find searches nested controls, and Single throws on zero or several matches.
                   ' Ui records such a throw as a "Step failed" entry in Boxes, which the tests
                   ' then see.
                   DirectCast(f.Controls.Find(name, True).Single(), Button).PerformClick()
                   Return True
               End Function
    End Function

    ' The descriptions of the shown forms of type T, which are then closed.
    Private Shared Function CloseAll(Of T As Form)() As List(Of String)
        Dim shown As New List(Of String)
        Ui.Run(Sub()
                   ' The list is copied first because Close removes forms from OpenForms during
                   ' the loop. This runs on the UI thread, which owns the forms.
                   For Each f As T In Application.OpenForms.OfType(Of T)().ToList()
                       shown.Add(Describe(f))
                       f.Close()
                   Next
               End Sub)
        Return shown
    End Function

    <Fact>
    Public Sub StartGivesFocusBackThenReportsReadyOnBothChannels()
        StartTutis()
        ' Startup is expected to send "7" and then the ready reply, in that order.
        Assert.Equal({"7", m_ready}, m_startReplies)
        m_engine.SendToChannel("TutisCommand", "0")
        Assert.Equal(m_ready, NextReply())
        ' The ready reply is expected on the second channel too.
        m_engine.SendToChannel("BinaryChannel1", "0")
        Assert.Equal(m_ready, NextReply())
    End Sub

    <Fact>
    Public Sub CheckModulesDisablesThoseWhoseTrialRanOut()
        ' Exactly TrialDays before today, written in the yyyy-MM-dd form the settings use.
        Dim expired As String = Today.AddDays(-CActivation.TrialDays).ToString("yyyy-MM-dd")
        SaveSetting(App, "Free", "AddInId", "40")
        SaveSetting(App, "Internal", "AddInId", "-1")
        SaveSetting(App, "Old", "AddInId", "52")
        SaveSetting(App, "Old", "TrialStartDate", expired)
        SaveSetting(App, "Fresh", "AddInId", "53")
        SaveSetting(App, "OldTrial", "AddInId", "54")
        SaveSetting(App, "OldTrial", "TrialStartDate", expired)
        ' This value is stored in the App section itself, not in the module's own section.
        SaveSetting(App, App, "OldTrial", "False")
        SaveSetting(App, "Bundle", "AddInId", "32")
        ' DuplicateNotes gets a trial date but no AddInId; its id is expected to come from its
        ' licence file below.
        SaveSetting(App, "DuplicateNotes", "TrialStartDate", expired)
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        ' Licence files are read from the test's base directory and removed in Finally.
        IO.File.WriteAllText(IO.Path.Combine(folder, "DuplicateContacts.lic"), "Duplicate Contacts Eliminator")
        IO.File.WriteAllText(IO.Path.Combine(folder, "DuplicateNotes.lic"), "Duplicate Notes Eliminator")
        Dim replies As List(Of String)
        Dim boxes, security, trial As List(Of String)
        Try
            replies = Send("3ElnetoSoftwareEngine; Engine; 1.0; Free; Free module; 1.0; Internal; Internal module; 1.0; " &
                           "Old; Old module; 1.0; Fresh; Fresh module; 1.0; OldTrial; Trial module; 1.0; Bundle; Eliminator Bundle; 1.0")
        Finally
            ' Boxes is copied before the cleanup because CloseAll calls Ui.Run, which clears
            ' Boxes.
            boxes = Ui.Boxes.ToList()
            IO.File.Delete(IO.Path.Combine(folder, "DuplicateContacts.lic"))
            IO.File.Delete(IO.Path.Combine(folder, "DuplicateNotes.lic"))
            DeleteSetting(App, App, "OldTrial")
            ' Dialogs the command left open are closed here so later tests start without them;
            ' their descriptions are checked below.
            security = CloseAll(Of frmSecurity)()
            trial = CloseAll(Of frmTrialMode)()
        End Try
        Assert.Empty(boxes)
        ' Only the expired modules reply, in this order. Free, Internal, Fresh, Bundle and
        ' DuplicateContacts send nothing.
        Assert.Equal({"6Old", "6OldTrial", "6DuplicateNotes"}, replies)
        Assert.Equal("9", GetSetting(App, "DuplicateContacts", "AddInId"))
        Assert.Equal("13", GetSetting(App, "DuplicateNotes", "AddInId"))
        Assert.Equal(2, security.Count)
        ' The security dialogs are compared in OpenForms order, the order in which they were
        ' opened.
        Assert.Contains("Old module", security(0))
        Assert.Contains("Duplicate Notes Eliminator", security(1))
        Assert.Contains("Trial module", Assert.Single(trial))
    End Sub

    ' A trial start date that cannot be read counts as run out.
    <Fact>
    Public Sub CheckModulesDisablesOneWhoseTrialDateIsUnreadable()
        SaveSetting(App, "Bad", "AddInId", "53")
        SaveSetting(App, "Bad", "TrialStartDate", "notadate")
        ' The Send result holds only non-ready replies, so this also proves the ready reply came.
        Assert.Equal({"6Bad"}, Send("3Bad; Bad module; 1.0"))
        Assert.Empty(Ui.Boxes)
        Assert.Contains("Bad module", Assert.Single(CloseAll(Of frmSecurity)()))
    End Sub

    ' Writes the versions file for the engine: latest version, needs a licence.
    Private Shared Function Versions(ByVal latest As String, ByVal needsLicence As String) As String
        ' The fake download holds "new engine", which the first upgrade test reads back from the
        ' downloads folder.
        Dim download As String = IO.Path.Combine(IO.Path.GetTempPath(), "Engine-" & latest & ".zip")
        IO.File.WriteAllText(download, "new engine")
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "versions.txt")
        ' Fields are separated by "|": id, version, title, download path, licence flag, message.
        ' "~" in the message becomes a line break in the dialog, as the expected text in the first
        ' upgrade test shows. The Other line has a higher version but another id.
        IO.File.WriteAllText(file, "Other|9.0|Other module|x|No|Other~module" & vbLf &
                             "ElnetoSoftwareEngine|" & latest & "|Elneto Engine|" & download & "|" & needsLicence & "|Version " & latest & " is out.~Upgrade now?")
        SaveSetting(App, App, "UpgradeVersionsFile", file)
        ' The path where the download is expected to be copied: a Downloads folder under the temp
        ' folder, keeping the download's file name.
        Return IO.Path.Combine(IO.Path.GetTempPath(), "ElnetoSoftware", "Downloads", IO.Path.GetFileName(download))
    End Function

    <Fact>
    Public Sub CheckForUpgradesOffersNewerVersionsOnly()
        Dim shown As New List(Of String)
        Dim downloaded As String = Versions("2.1.0", "No")
        ' Pressing Yes on the offer leads to the download checked two lines below; no reply is
        ' expected.
        Assert.Empty(Send("1AddInVersion1=2.0.5", Press(Of frmUpgradeAvailableEx)("Yes", shown)))
        Assert.Empty(Ui.Boxes)
        Assert.Equal("Upgrade Version 2.1.0 is out." & vbNewLine & "Upgrade now? No Yes", Assert.Single(shown))
        Assert.Equal("new engine", IO.File.ReadAllText(downloaded))

        ' At the latest version, the command starting "1" leaves no completion dialog, while the
        ' one starting "2" leaves one.
        Assert.Empty(Send("1AddInVersion1=2.1.0"))
        Assert.Empty(Ui.Boxes)
        Assert.Empty(CloseAll(Of frmUpgradeCheckComplete)())
        Assert.Empty(Send("2AddInVersion1=2.1.0"))
        Assert.Empty(Ui.Boxes)
        Assert.Equal({"Upgrade Check You have the latest version. No upgrade is available. OK"}, CloseAll(Of frmUpgradeCheckComplete)())

        shown.Clear()
        Versions("3.0.0", "Yes")
        ' With a licence required and none registered, the dialog offers only OK, and the step
        ' presses it.
        Assert.Empty(Send("1AddInVersion1=2.1.0", Press(Of frmUpgradeAvailableEx)("OK", shown)))
        Assert.Equal("Upgrade Elneto Engine 3.0.0 needs a licence, and none is registered. OK", Assert.Single(shown))
        Assert.Empty(Ui.Boxes)
    End Sub

    <Fact>
    Public Sub CheckBothChecksModulesThenUpgrades()
        Dim shown As New List(Of String)
        Versions("2.1.0", "No")
        SaveSetting(App, "Lapsed", "AddInId", "55")
        SaveSetting(App, "Lapsed", "TrialStartDate", Today.AddDays(-100).ToString("yyyy-MM-dd"))
        ' One command gives both results: a reply for the lapsed module and an upgrade offer,
        ' answered No.
        Assert.Equal({"6Lapsed"}, Send("4Lapsed; Lapsed module; AddInVersion1=2.0", Press(Of frmUpgradeAvailableEx)("No", shown)))
        Assert.Empty(Ui.Boxes)
        Assert.Single(shown)
        Assert.Single(CloseAll(Of frmSecurity)())
    End Sub

    <Fact>
    Public Sub UnknownCommandIsLoggedAndEmptyOneReportedThenTutisGoesOn()
        Dim log As String = IO.Path.Combine(IO.Path.GetTempPath(), "unknown.log")
        ' The log goes to a temp file so its contents can be read back.
        SaveSetting(App, App, "LogFilePathName", log)
        SaveSetting(App, App, "LogFileWanted", "1")
        Try
            Assert.Empty(Send("X"))
        Finally
            ' Logging is turned off even when Send fails, so other tests do not write to this log.
            SaveSetting(App, App, "LogFileWanted", "0")
            DeleteSetting(App, App, "LogFilePathName")
        End Try
        Assert.Empty(Ui.Boxes)
        ' The log line is tab-separated, with the program and method names before the message.
        Assert.Contains(vbTab & "Tutis" & vbTab & "MessageReceived" & vbTab & "Unknown command", IO.File.ReadAllText(log))
        Assert.Empty(Send(""))
        ' The empty command's error comes up as a box. Send still got the ready reply, so the form
        ' kept running.
        Assert.StartsWith("Error occurred.", Assert.Single(Ui.Boxes))
    End Sub

    <Fact>
    Public Sub ExitCommandEndsTheProgram()
        ' Tutis and the Engine run on their own channels folder, away from this process's frmMain.
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        ' Output is redirected so the child's text can be read. UseShellExecute must be False for
        ' redirection.
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(here, "Engine.exe") & """ --start """ & IO.Path.Combine(here, "Tutis.exe") & """ 5") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' TMPDIR is set only in the child's environment, so the child's temp folder is the "exit"
        ' folder.
        start.EnvironmentVariables("TMPDIR") = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "exit")).FullName
        Dim engine As Process = Process.Start(start)
        ' The output is read to its end before waiting, so the child never blocks on a full output
        ' pipe.
        Dim output As String = engine.StandardOutput.ReadToEnd()
        Assert.True(engine.WaitForExit(30000))
        Assert.Contains("Tutis ended, exit code 0", output)
    End Sub
End Class
