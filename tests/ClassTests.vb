Imports System.IO
Imports DraneLor

' D8-D17: DraneLor's utility classes, as their callers use them.
Public Class ClassTests
    ' D3: plain files that fit the mask, without hidden ones and folders; a missing folder is reported.
    <Fact>
    Public Sub FileListListsMatchingPlainFiles()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' A folder named "sub.txt" fits the mask, so a count of 2 shows that folders are left out
        ' as well as the dot-named hidden file.
        Directory.CreateDirectory(Path.Combine(folder, "sub.txt"))
        For Each name As String In {"b.txt", "a.txt", "c.log", ".hidden.txt"}
            File.WriteAllText(Path.Combine(folder, name), "x")
        Next
        Dim files As New CFileList
        files.FileNameMask = "*.txt"
        files.FolderName = folder
        ' The folder is stored with a trailing "/" added.
        Assert.Equal(folder & "/", files.FolderName)
        Assert.Equal(2, files.FileCount())
        ' The order of the two names is not part of the contract, so they are sorted before the
        ' comparison.
        Assert.Equal({"a.txt", "b.txt"}, {files.FileName(0), files.FileName(1)}.OrderBy(Function(n) n))
        Assert.Equal("", files.FileName(5))
        ' Setting the same folder again must rebuild the list, not append to it, so the count
        ' stays 2.
        files.FolderName = folder
        Assert.Equal(2, files.FileCount())
        Dim missing As New CFileList
        ' A folder that does not exist leaves the list empty and produces exactly one error report
        ' starting "Error occurred.".
        Ui.Run(Sub() missing.FolderName = folder & "/missing")
        Assert.Equal(0, missing.FileCount())
        Assert.StartsWith("Error occurred.", Assert.Single(Ui.Boxes))
    End Sub

    ' D8: an empty key name opens DefaultKey.
    <Fact>
    Public Sub RegistryKeyKeepsStringsAndNumbers()
        Dim reg As New CRegistry
        Assert.True(reg.OpenKey("Software\SuiteTest\Reg"))
        Assert.True(reg.PutString("Name", "Value"))
        Assert.True(reg.PutLong("Count", 42))
        reg.CloseKey()
        ' A second CloseKey on an already closed key is tolerated.
        reg.CloseKey()
        Assert.True(reg.OpenKey("Software\SuiteTest\Reg"))
        Assert.Equal("Value", reg.GetString("Name"))
        Assert.Equal(42, reg.GetLong("Count"))
        ' A missing string value reads as the literal "not found", while a missing number gives
        ' back the default passed in, here 7.
        Assert.Equal("not found", reg.GetString("Missing"))
        Assert.Equal(7, reg.GetLong("Missing", 7))
        reg.DefaultKey = "Software\SuiteTest\Default"
        Assert.True(reg.OpenKey(""))
        reg.PutString("Colour", "Blue")
        reg.CloseKey()
        ' The value is read back through the current user's hive directly, which proves that
        ' CRegistry writes under HKEY_CURRENT_USER.
        Assert.Equal("Blue", My.Computer.Registry.CurrentUser.OpenSubKey("Software\SuiteTest\Default").GetValue("Colour"))
    End Sub

    ' D9: a process of our own, under a name no other process has.
    <Fact>
    Public Sub ProcessListFindsAndEndsAProcessByName()
        ' Adding the test's own process id keeps the name unique, so only the child started below
        ' can match it.
        Dim name As String = "dlsleep" & Process.GetCurrentProcess().Id
        Dim exe As String = Path.Combine(Path.GetTempPath(), name)
        ' The copy makes the process run under the file's name, which is the name the list
        ' searches for.
        File.Copy("/bin/sleep", exe)
        Process.Start("chmod", "+x " & exe).WaitForExit()
        Dim child As Process = Process.Start(exe, "60")
        Try
            Dim list As New CProcessList
            ' At least this test process and the child are running, so the count must exceed 1.
            Assert.True(list.ProcessCount > 1)
            Assert.True(list.IsProcessRunning(name))
            Assert.True(list.ForceProcessTermination(name))
            ' Termination completes asynchronously, so the test waits up to ten seconds before
            ' checking that the name is gone.
            Assert.True(child.WaitForExit(10000))
            Assert.False(list.IsProcessRunning(name))
            ' Terminating a name that no longer runs still returns True.
            Assert.True(list.ForceProcessTermination(name))
            Assert.Equal(My.Computer.Info.OSVersion, list.GetVersionNumber())
        Finally
            ' If an assertion fails before termination, the child would otherwise sleep on for 60
            ' seconds and keep the copied file in use.
            If Not child.HasExited Then child.Kill()
            File.Delete(exe)
        End Try
    End Sub

    ' D10
    <Fact>
    Public Sub StringSetKeepsEachStringOnce()
        Dim strings As New CStringSet
        Assert.True(strings.Add("alpha"))
        Assert.True(strings.Add("beta"))
        ' Adding a string that is already present still returns True, but the size below stays 2.
        Assert.True(strings.Add("alpha"))
        Assert.Equal(2, strings.Size())
        Assert.True(strings.Contains("beta"))
        Assert.False(strings.Contains("gamma"))
    End Sub

    ' D11: each value is read whole, also from the last line without a line break.
    <Theory>
    <InlineData("When: tomorrow at 8:00pm|Location: Room 5|Subject: Lunch", 7, "Lunch", "Room 5", False)>
    <InlineData("Subject: Lunch|Location: Room 5|When: 8:00pm", 6, "Lunch", "Room 5", False)>
    <InlineData("When: Friday 8:00pm|All day event: true|Message: Team lunch", 8, "Team lunch", "", True)>
    <InlineData("When: Sat 8:00pm|Subject: Lunch", 9, "Lunch", "", False)>
    Public Sub AppointmentIsReadFromTheMessage(ByVal text As String, ByVal day As Integer, ByVal subject As String, ByVal location As String, ByVal allDay As Boolean)
        Dim appointment As New Microsoft.Office.Interop.Outlook.AppointmentItem
        Dim reply As String = ""
        ' The received time, Wednesday 6 March 2024 at 09:00, is passed as text in the current
        ' culture. So "tomorrow" gives the 7th, a bare 8:00pm gives the 6th, Friday gives the 8th
        ' and Sat gives the 9th.
        Dim received As String = CStr(New Date(2024, 3, 6, 9, 0, 0))
        ' Lines are joined with CR LF. In the first case Subject is the last line and has no break
        ' after it.
        Assert.Equal(0, New CParse().ParseAppointment(text.Replace("|", vbCrLf), appointment, reply, received))
        Assert.Equal("", reply)
        ' 8:00pm gives hour 20, and the End below is one hour later, because none of the messages
        ' names an ending.
        Assert.Equal(New Date(2024, 3, day, 20, 0, 0), appointment.Start)
        Assert.Equal(New Date(2024, 3, day, 21, 0, 0), appointment.End)
        ' In the third case no Subject line is given, and the "Message:" value becomes the
        ' subject.
        Assert.Equal(subject, appointment.Subject)
        Assert.Equal(location, appointment.Location)
        Assert.Equal(allDay, appointment.AllDayEvent)
        ' The same date where the week starts on Monday.
        Dim mondayFirst As Globalization.CultureInfo = CType(Globalization.CultureInfo.CurrentCulture.Clone(), Globalization.CultureInfo)
        mondayFirst.DateTimeFormat.FirstDayOfWeek = DayOfWeek.Monday
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' A culture that starts the week on Monday must not shift weekday names, so "Friday" must
        ' still give the 8th.
        Threading.Thread.CurrentThread.CurrentCulture = mondayFirst
        Try
            Dim again As New Microsoft.Office.Interop.Outlook.AppointmentItem
            Assert.Equal(0, New CParse().ParseAppointment(text.Replace("|", vbCrLf), again, reply, received))
            Assert.Equal(appointment.Start, again.Start)
        Finally
            ' The thread culture is restored even when an assertion fails, so later tests run
            ' unaffected.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub AppointmentEndingAndNoteAreRead()
        Dim appointment As New Microsoft.Office.Interop.Outlook.AppointmentItem
        Dim text As String = "When: 3/6/2024 8:00am" & vbCrLf & "Ending: 3/6/2024 9:30am" & vbCrLf & "Note: Bring" & vbCrLf & "the slides"
        Assert.Equal(0, New CParse().ParseAppointment(text, appointment, "", CStr(New Date(2024, 3, 6))))
        ' "Ending:" replaces the default one-hour end, so 8:00am to 9:30am.
        Assert.Equal(New Date(2024, 3, 6, 9, 30, 0), appointment.End)
        ' The Note value goes on over the following line and is kept with its CR LF.
        Assert.Equal("Bring" & vbCrLf & "the slides", appointment.Body)
    End Sub

    ' D11: a message without a usable "When:" is refused with the accepted formats; a failing appointment is reported.
    <Theory>
    <InlineData("Subject: Lunch", "There is no time and/or date")>
    <InlineData("When: someday soon", "The date and time specified for this appointment are not recognized.")>
    Public Sub AppointmentWithoutUsableDateIsRefused(ByVal text As String, ByVal replyStart As String)
        Dim reply As String = ""
        ' Refusal returns -1, and the reply both names the problem and lists the accepted formats.
        Assert.Equal(-1, New CParse().ParseAppointment(text, New Microsoft.Office.Interop.Outlook.AppointmentItem, reply))
        Assert.StartsWith(replyStart, reply)
        Assert.Contains("When: Tomorrow at 8:00pm", reply)
    End Sub

    <Fact>
    Public Sub AppointmentThatCannotBeFilledIsReported()
        Dim reply As String = ""
        ' A plain Object instead of an AppointmentItem makes filling fail. That returns -1, sets
        ' the internal-error reply and gives one error report.
        Ui.Run(Sub() Assert.Equal(-1, New CParse().ParseAppointment("When: 8:00pm", New Object, reply)))
        Assert.Equal("Internal Error.  Appointment not added.", reply)
        Assert.StartsWith("Error occurred.", Assert.Single(Ui.Boxes))
    End Sub

    <Fact>
    Public Sub WordsNamesAndNumbersAreRecognised()
        Dim parse As New CParse
        Dim words As New Collection
        ' Words are lowercased, and a single-quoted phrase stays one word without its quotes.
        parse.BreakDown(words, "Find 'New York' PIZZA")
        Assert.Equal({"find", "new york", "pizza"}, words.Cast(Of String)())
        ' A trailing comma is tolerated and November gives 11, but "Novel" is refused, so matching
        ' is not by prefix alone.
        Assert.Equal(11, parse.IsMonthName("Nov,"))
        Assert.Equal(-1, parse.IsMonthName("Novel"))
        ' Monday gives 2, so the week is numbered from Sunday as 1.
        Assert.Equal(2, parse.IsDayOfWeek("monday"))
        ' Only the digits of the phone number are kept.
        Assert.Equal("12025550100", parse.StripPhoneNumber("+1 (202) 555-0100"))
    End Sub

    ' D12: text outside the code page comes back whole; a seed that makes a character fail (not a
    ' number, too large, or the wrong one) gives an empty text.
    <Fact>
    Public Sub EncryptionRoundTrips()
        Dim crypt As New CEncryption
        Dim secret As String = crypt.Encrypt("Licence: Jo Bloggs, 2024!", 3)
        Assert.DoesNotContain("Jo Bloggs", secret)
        ' The seed changes the encrypted text, and the same seed, 3, reverses it.
        Assert.NotEqual(secret, crypt.Encrypt("Licence: Jo Bloggs, 2024!", 5))
        Assert.Equal("Licence: Jo Bloggs, 2024!", crypt.Decrypt(secret, 3))
        ' A seed that is not a number gives "".
        Assert.Equal("", crypt.Encrypt("abc", "seed"))
        ' A character outside the code page must survive the round trip.
        Assert.Equal(ChrW(937) & "mega", crypt.Decrypt(crypt.Encrypt(ChrW(937) & "mega", 3), 3))
        ' Seed 200 is too large and gives "", as does decrypting with the wrong seed, 53.
        Assert.Equal("", crypt.Encrypt("Licence", 200))
        Assert.Equal("", crypt.Decrypt(crypt.Encrypt("abc", 3), 53))
    End Sub

    ' D13
    <Theory>
    <InlineData(True, "Thank U 4 the note, R U in?" & vbCrLf)>
    <InlineData(False, "Thank U 4 the note, R U in?" & vbCrLf & "-----Original Message-----" & vbCrLf & "old text")>
    Public Sub ShrinkTextCutsQuoteAndAbbreviates(ByVal cutQuote As Boolean, ByVal expected As String)
        ' "you", "for" and "are" become U, 4 and R. Runs of spaces shrink to one, leading spaces
        ' and the blank line go, and with TakeOutOriginalMessage the quote from its marker line on
        ' is removed, leaving a final CR LF.
        Dim shrink As New CShrinkText With {.TakeOutOriginalMessage = cutQuote, .BasicIMTranslationsWanted = True, .TakeOutBasicWhiteSpace = True}
        ' Without cutting, the quoted "old  text " is still shrunk to "old text" with no trailing
        ' space.
        Assert.Equal(expected, shrink.Execute("  Thank you for   the note, are you in?" & vbCrLf & vbCrLf & "-----Original Message-----" & vbCrLf & "old  text "))
    End Sub

    <Fact>
    Public Sub ShrinkTextDropsVowelsOfLongWordsAndSpaces()
        Dim shrink As New CShrinkText With {.TakeOutVowels = True, .TakeOutWhiteSpace = True}
        ' "remember" and "meeting" lose their vowels, but the three-letter "the" keeps them. With
        ' spaces removed, each word after the first starts in upper case, so "the" becomes "The".
        Assert.Equal("rmmbrTheMtng", shrink.Execute("remember the meeting"))
    End Sub

    ' D14: phrases are trimmed, lowercased and unquoted; a line break before the delimiter goes too.
    <Fact>
    Public Sub KeywordsSplitIntoPhrases()
        Dim keywords As New CKeywords
        ' Under the default line-break delimiter the blank line gives no phrase, so five lines
        ' give 4 phrases, with single and double quotes both stripped.
        keywords.KeywordList = "Red" & vbCrLf & "  'Big Cat'  " & vbCrLf & vbCrLf & """Dog""" & vbCrLf & "X"
        Assert.Equal(4, keywords.PhraseCount())
        Assert.Equal("red", keywords.PhraseItem(0))
        Assert.Equal("big cat", keywords.PhraseItem(1))
        Assert.Equal("dog", keywords.PhraseItem(2))
        Assert.Equal("x", keywords.PhraseItem(3))
        Assert.Equal("", keywords.PhraseItem(9))
        Dim listed As New CKeywords
        listed.KeywordListDelimiter = ","
        ' The line break just before the comma is dropped, so the first phrase is "cat", not "cat"
        ' followed by CR LF.
        listed.KeywordList = "'cat'" & vbCrLf & ",fish"
        Assert.Equal("cat", listed.PhraseItem(0))
        Assert.Equal("fish", listed.PhraseItem(1))
        listed.KeywordList = "cow"
        Assert.Equal(1, listed.PhraseCount())
        ' The lone quote after the comma leaves an empty phrase once it is unquoted, and an empty
        ' phrase is not counted.
        listed.KeywordList = "cow,'"
        Assert.Equal(1, listed.PhraseCount())
        ' A new delimiter parses the list anew, with no phrases of the parse before.
        Dim delimited As New CKeywords With {.KeywordList = "red, blue"}
        delimited.KeywordListDelimiter = ","
        Assert.Equal(2, delimited.PhraseCount())
        Assert.Equal("blue", delimited.PhraseItem(1))
    End Sub

    ' D15
    <Fact>
    Public Sub CategoriesSplitAtSemicolons()
        Dim categories As New CCategories
        ' Pieces are trimmed and empty pieces between or after semicolons are dropped, so five
        ' pieces give 3 categories.
        categories.List = "Red; Blue;;Green ;"
        Assert.Equal(3, categories.Count())
        Assert.Equal("Red", categories.Item(0))
        Assert.Equal("Green", categories.Item(2))
        Assert.Equal("", categories.Item(9))
        ' Setting List again replaces the earlier categories instead of adding to them.
        categories.List = "Blue"
        Assert.Equal(1, categories.Count())
        Assert.Equal("Blue", categories.Item(0))
    End Sub

    ' D3, D14, D15: the lists are zero-based, so the index at the count is past the end and gives "".
    <Fact>
    Public Sub IndexAtCountGivesEmpty()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        File.WriteAllText(Path.Combine(folder, "a.txt"), "x")
        Dim files As New CFileList With {.FolderName = folder}
        Dim keywords As New CKeywords With {.KeywordList = "red"}
        Dim categories As New CCategories With {.List = "Red; Blue"}
        Assert.Equal("", files.FileName(files.FileCount()))
        Assert.Equal("", keywords.PhraseItem(keywords.PhraseCount()))
        Assert.Equal("", categories.Item(categories.Count()))
    End Sub

    ' D16: OK gives the folder shown; a missing start folder is passed over for the app data folder (which
    ' Mono's dialog, showing no hidden folders, may not select); Cancel gives "".
    <Theory>
    <InlineData(True, "OK")>
    <InlineData(False, "OK")>
    <InlineData(True, "Cancel")>
    Public Sub ChooseFolderGivesThePickedFolder(ByVal startExists As Boolean, ByVal button As String)
        Dim start As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(start)
        Dim chosen As String = Nothing
        Ui.Run(Sub()
                   Ui.Steps(Function()
                                ' This step returns False while no visible dialog with that title
                                ' exists. Once the dialog shows, it clicks the button whose
                                ' caption is OK or Cancel.
                                Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Browse For Folder" And f.Visible)
                                If dialog Is Nothing Then Return False
                                CType(dialog.Controls.Cast(Of Control)().First(Function(c) c.Text = button), Button).PerformClick()
                                Return True
                            End Function)
                   chosen = CYSUtil.YSUtil_ChooseFolder_Display(0, "Pick a folder", False, If(startExists, start, start & "/missing"))
               End Sub)
        Assert.Empty(Ui.Boxes)
        If button = "Cancel" Then
            Assert.Equal("", chosen)
        ElseIf startExists Then
            Assert.Equal(start, chosen)
        Else
            ' For a missing start folder the result is another folder that exists, never the
            ' missing path.
            Assert.NotEqual(start & "/missing", chosen)
            Assert.True(Directory.Exists(chosen))
        End If
    End Sub

    ' D17: the recent folders are saved newest first and read back up to fifteen.
    <Fact>
    Public Sub RecentFoldersKeepFifteenNewestFirst()
        ' The GUID folder is never created here, so the first Save must create it to return True.
        Dim fileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "MRU.xml")
        Ui.Run(Sub()
                   Dim folders As New CFolders
                   ' Loading a file that does not exist returns False and leaves the list empty.
                   Assert.False(folders.Load(fileName))
                   Assert.Equal(0, folders.Count())
                   For i As Integer = 1 To 17
                       folders = New CFolders
                       ' Each round loads from the file into a new instance before adding and
                       ' saving, so what carries over between rounds is only what Save wrote.
                       folders.Load(fileName)
                       ' The fifth name holds &, < and >, which must survive writing and reading
                       ' the XML file.
                       Dim name As String = If(i = 5, "\\Store\A & <B>", "\\Store\F" & i)
                       Assert.True(folders.AddToFront(New CFolder With {.Name = name, .EntryId = "E" & i, .StoreId = "S"}))
                       Assert.True(folders.Save(fileName))
                   Next
                   folders = New CFolders
                   Assert.True(folders.Load(fileName))
                   Assert.Equal(15, folders.Count())
                   Assert.Equal("\\Store\F17", folders.Item(0).Name)
                   Assert.Equal("E17", folders.Item(0).EntryId)
                   ' Of 17 adds, the newest, 17, is at index 0, so add 5 sits at 17 - 5 = 12 and
                   ' add 3 at 14. Adds 1 and 2 fall past the limit of fifteen.
                   Assert.Equal("\\Store\A & <B>", folders.Item(12).Name)
                   Assert.Equal("\\Store\F3", folders.Item(14).Name)
                   ' An index past the end gives Nothing.
                   Assert.Null(folders.Item(15))
                   ' F10 is already listed, and adding it again leaves F17 at the front and the
                   ' count at 15, so the list neither grows nor moves F10 to the front.
                   folders.AddToFront(New CFolder With {.Name = "\\Store\F10"})
                   Assert.Equal("\\Store\F17", folders.Item(0).Name)
                   Assert.Equal(15, folders.Count())
               End Sub)
        Assert.Empty(Ui.Boxes)
    End Sub
End Class
