Imports System.IO
Imports DraneLor

' D1-D7: the CYSUtil helpers and the globals, as the suite's modules call them.
Public Class UtilityTests
    Private Shared Function NewFolder() As String
        ' A GUID in "N" format gives 32 hex digits with no dashes, making a unique folder for each
        ' call. These folders are not removed here.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' D1
    <Fact>
    Public Sub InitializeSetsTitleSectionAndFolders()
        Try
            CYSUtil.YSUtil_Initialize("Suite Test", "Notes")
            ' An empty title keeps the earlier title, but the section still changes to Notes2.
            CYSUtil.YSUtil_Initialize("", "Notes2")
            Assert.Equal("Suite Test", CYSUtil.YSUtil_GetAppTitle())
            Assert.Equal("Notes2", m_section)
            ' Folder paths are expected to end with "/".
            Dim appData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Suite Test") & "/"
            Assert.Equal(appData, CYSUtil.YSUtil_GetAppDataFolder())
            Assert.True(Directory.Exists(appData))
            Assert.True(Directory.Exists(CYSUtil.YSUtil_GetTempFolderPath()))
            Assert.Equal(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Suite Test") & "/", CYSUtil.YSUtil_GetUserDefaultFolder(True))
            ' An AppDataFolder setting in the current section is expected to override the default
            ' folder.
            SaveSetting("Suite Test", "Notes2", "AppDataFolder", "/elsewhere/")
            Assert.Equal("/elsewhere/", CYSUtil.YSUtil_GetAppDataFolder())
            ' Run inside Ui.Run so that Ui's timer captures the box's text and answers it.
            Ui.Run(Sub() CYSUtil.YSUtil_MsgBox("Hello", MsgBoxResult.Ok, "Title"))
            Assert.Equal({"Hello"}, Ui.Boxes)
        Finally
            ' The default title and section are restored for the other tests, even if an assertion
            ' failed.
            CYSUtil.YSUtil_Reinitialize("ElnetoSoftware", "ElnetoSoftware")
        End Try
    End Sub

    ' D2: LogFileWanted below 0 never writes, 0 writes only when forced, above 0 always writes.
    <Theory>
    <InlineData("-1", True, False)>
    <InlineData("0", False, False)>
    <InlineData("0", True, True)>
    <InlineData("1", False, True)>
    Public Sub LogWritesAsLogFileWantedSays(ByVal wanted As String, ByVal forced As Boolean, ByVal written As Boolean)
        Dim logFile As String = GetAppDataFolder() & "ElnetoSoftwareLog.txt"
        File.Delete(logFile)
        SaveSetting(GetAppTitle(), m_section, "LogFileWanted", wanted)
        Try
            ' "Call New" runs SaveMessage on a throwaway instance; forced is the last argument.
            Call New CLog().SaveMessage("Module", "Title", "Text", forced)
        Finally
            SaveSetting(GetAppTitle(), m_section, "LogFileWanted", "0")
        End Try
        Assert.Equal(written, File.Exists(logFile))
        ' A written entry ends with its three fields separated by tabs and a bare line feed.
        If written Then Assert.EndsWith("Module" & vbTab & "Title" & vbTab & "Text" & vbLf, File.ReadAllText(logFile))
    End Sub

    ' D2: WriteToLog appends to the log in the app data folder; Truncate finds it there and cuts at a line start.
    <Fact>
    Public Sub LogGrowsAndTruncateKeepsWholeLastLines()
        Dim logFile As String = GetAppDataFolder() & "ElnetoSoftwareLog.txt"
        File.Delete(logFile)
        ' With no log file, Truncate reports False.
        Assert.False(New CLog().Truncate())
        SaveSetting(GetAppTitle(), m_section, "LogFileWanted", "1")
        Try
            WriteToLog("Module", "First", "one")
            WriteToLog("Module", "Second", "two")
        Finally
            SaveSetting(GetAppTitle(), m_section, "LogFileWanted", "0")
        End Try
        Dim lines() As String = File.ReadAllLines(logFile)
        Assert.Equal(2, lines.Length)
        Assert.EndsWith("Module" & vbTab & "Second" & vbTab & "two", lines(1))

        Dim big As New Text.StringBuilder
        For i As Integer = 1 To 3000
            ' Each line is 4 + 5 + 1 + 988 + 1 = 999 characters, so 3000 lines make 2,997,000
            ' characters.
            big.Append("line" & i.ToString("D5") & " ").Append("x"c, 988).Append(vbLf)
        Next
        File.WriteAllText(logFile, big.ToString())
        Assert.True(New CLog().Truncate())
        Dim kept As String = File.ReadAllText(logFile)
        ' Between 500,000 and 512,000 characters is about 501 to 512 whole 999-character lines.
        Assert.InRange(kept.Length, 500000, 512000)
        Assert.StartsWith("line", kept)
        ' The cut falls at a line start, so the first kept line starts with "line" and the last
        ' line is kept whole.
        Assert.EndsWith("line03000 " & New String("x"c, 988) & vbLf, kept)
    End Sub

    ' D2: a log that cannot be written still lets go of its mutex, so a writer on another thread is not held up.
    <Fact>
    Public Sub LogThatCannotBeWrittenLetsGoOfItsMutex()
        ' The folder in this path does not exist, so the write fails.
        SaveSetting(GetAppTitle(), m_section, "LogFilePathName", NewFolder() & "/missing/log.txt")
        Try
            Call New CLog().SaveMessage("Module", "Title", "Text", True)
        Finally
            DeleteSetting(GetAppTitle(), m_section, "LogFilePathName")
        End Try
        Dim free As Boolean
        ' A mutex is owned per thread, so the check runs on another thread. On the thread that
        ' wrote the log, a mutex still held would be taken again and hide the fault.
        Dim other As New Threading.Thread(Sub()
                                              Using mut As New Threading.Mutex(False, "D432EAFA-2C3C-4DDE-8807-DEBDFB152E3E")
                                                  ' After 2 s the wait gives up and returns False.
                                                  free = mut.WaitOne(2000)
                                                  If free Then mut.ReleaseMutex()
                                              End Using
                                          End Sub)
        other.Start()
        other.Join()
        Assert.True(free)
    End Sub

    ' D3
    <Fact>
    Public Sub PathHelpersMakeNameAndDelete()
        Dim root As String = NewFolder()
        Dim target As String = root & "/one/two"
        ' Done inside Ui.Run so any box from the call is caught in Boxes.
        Ui.Run(Sub() Assert.True(CYSUtil.YSUtil_MakeFullPath(target)))
        Assert.Empty(Ui.Boxes)
        Assert.True(Directory.Exists(target))
        ' A trailing backslash is added, and "/" is expected to become "\".
        Assert.Equal("C:\Docs\", CYSUtil.YSUtil_FixPath("C:\Docs"))
        Assert.Equal("a\", CYSUtil.YSUtil_FixPath("a/"))
        Assert.Equal("ab.txt", CYSUtil.YSUtil_MakeValidFileName("a/b.txt"))
        ' ":", "*" and "\" each become "-".
        Assert.Equal("a-b-c-d", CYSUtil.YSUtil_NormalizePath("a:b*c\d"))
        ' The spaces around the backslash are dropped after %HOME% is expanded.
        Assert.Equal(Environment.GetEnvironmentVariable("HOME") & "\docs", CYSUtil.YSUtil_ExpandEnvironmentStrings("%HOME% \ docs"))

        Dim tempName As String = CYSUtil.YSUtil_GetTempFileName("Note")
        Assert.StartsWith(GetUserTempFolder() & "Note-", tempName)
        File.WriteAllText(tempName, "x")
        Assert.True(CYSUtil.YSUtil_FileExists(tempName))
        Assert.True(CYSUtil.YSUtil_DeleteFile(tempName))
        ' A second delete of the same file reports False.
        Assert.False(CYSUtil.YSUtil_DeleteFile(tempName))

        File.WriteAllText(target & "/file.txt", "x")
        ' By default only the contents go; passing False also removes the root folder itself.
        Assert.True(CYSUtil.YSUtil_RecursiveDeleteFolder(root))
        Assert.True(Directory.Exists(root))
        Assert.False(File.Exists(target & "/file.txt"))
        Assert.True(CYSUtil.YSUtil_RecursiveDeleteFolder(root, False))
        Assert.False(Directory.Exists(root))
    End Sub

    ' D3: the byte order mark tells the encoding; a missing file is reported.
    <Theory>
    <InlineData(New Byte() {&HEF, &HBB, &HBF, 65}, 65001)>
    <InlineData(New Byte() {&HFE, &HFF, 0, 65}, 1201)>
    <InlineData(New Byte() {&HFF, &HFE, 65, 0}, 1200)>
    <InlineData(New Byte() {&HFF, &HFE, 0, 0}, 12000)>
    <InlineData(New Byte() {0, 0, &HFE, &HFF}, 12001)>
    Public Sub FileEncodingFollowsByteOrderMark(ByVal bytes() As Byte, ByVal codePage As Integer)
        ' The cases are the UTF-8, UTF-16 big- and little-endian, and UTF-32 little- and
        ' big-endian marks. FF FE 00 00 must give UTF-32 even though it starts with the UTF-16
        ' little-endian mark.
        Dim fileName As String = Path.Combine(NewFolder(), "text.txt")
        File.WriteAllBytes(fileName, bytes)
        Assert.Equal(codePage, CYSUtil.YSUtil_GetFileEncoding(fileName).CodePage)
        ' A missing file is reported in a box.
        Ui.Run(Sub() CYSUtil.YSUtil_GetFileEncoding(fileName & ".missing"))
        Assert.Contains("Error occurred", Assert.Single(Ui.Boxes))
    End Sub

    ' D4: plain entries must equal the whole text; * and ? are wildcards; a pattern starting ".*" is a regular expression.
    <Theory>
    <InlineData("bob@x.com", "*@x.com", 1)>
    <InlineData("bob@x.com", "alice@x.com; BOB@X.COM", 1)>
    <InlineData("bob@x.com", "alice@x.com,bob@x.com", 1)>
    <InlineData("bob@x.com", "bo?@x.com", 1)>
    <InlineData("bob@x.com", "bob", 0)>
    <InlineData("bob@x.com", ".*@X\.com$", 1)>
    <InlineData("bob@x.com", "*@y.com", 0)>
    Public Sub CompareMatchesListsAndWildcards(ByVal find As String, ByVal pattern As String, ByVal expected As Integer)
        Assert.Equal(expected, CYSUtil.YSUtil_Compare(find, pattern))
    End Sub

    ' D4: filters match a part of the text; quotes ask for the whole text; with a wildcard, "^" starts a regular expression.
    <Theory>
    <InlineData("bob@x.com", "x.com", 1)>
    <InlineData("bob@x.com", """bob""", 0)>
    <InlineData("Bob", """bob""", 1)>
    <InlineData("bob@x.com", "^bob@.*", 1)>
    <InlineData("bob@x.com", "^bob", 0)>
    <InlineData("bob@x.com", "nobody; *@y.*", 0)>
    <InlineData(Nothing, "*", 1)>
    Public Sub CompareFilterMatchesParts(ByVal find As String, ByVal pattern As String, ByVal expected As Integer)
        ' The quoted "bob" matches "Bob" only as the whole text, ignoring case. "^bob" has no
        ' wildcard, so it is not a regular expression and finds nothing. A Nothing text still
        ' matches "*".
        Assert.Equal(expected, CYSUtil.YSUtil_CompareFilter(find, pattern))
    End Sub

    <Fact>
    Public Sub BadRegularExpressionIsReportedAsNoMatch()
        Ui.Run(Sub()
                   ' Each bad pattern gives 0 and one box, so two boxes are expected.
                   Assert.Equal(0, CYSUtil.YSUtil_CompareFilter("bob", "^(bob*"))
                   Assert.Equal(0, CYSUtil.YSUtil_Compare("bob", ".*(bob"))
               End Sub)
        Assert.Equal(2, Ui.Boxes.Count)
        Assert.All(Ui.Boxes, Sub(box) Assert.StartsWith("Error occurred comparing 'bob'", box))
    End Sub

    ' D5
    <Fact>
    Public Sub LanguageStringsLoadAndGiveHelpText()
        ' Language files are read from a data folder beside the assembly.
        Dim dataFolder As String = Path.Combine(Path.GetDirectoryName(GetType(CYSUtil).Assembly.Location), "data")
        Dim fileName As String = Path.Combine(dataFolder, "SuiteTest.xml")
        ' Entry 7 has both eng and loc, while entry 8 has only loc; both are expected to give
        ' their loc text.
        File.WriteAllText(fileName, "<strings>" & vbLf & "<s>" & vbLf & "<id>7</id>" & vbLf & "<eng>Close</eng>" & vbLf &
                          "<loc>Schliessen</loc>" & vbLf & "</s>" & vbLf & "<s>" & vbLf & "<id>8</id>" & vbLf & "<loc>Open</loc>" & vbLf & "</s>" & vbLf & "</strings>")
        Dim strings As Dictionary(Of String, String) = Nothing
        Try
            Ui.Run(Sub() CYSUtil.YSUtil_LoadLanguageStrings(strings, "SuiteTest"))
        Finally
            File.Delete(fileName)
        End Try
        Assert.Empty(Ui.Boxes)
        Assert.Equal(2, strings.Count)
        Assert.Equal("Schliessen", CYSUtil.YSUtil_GetHelpForControl(strings, "7"))
        Assert.Equal("Open", CYSUtil.YSUtil_GetHelpForControl(strings, "8"))
        ' An unknown id, or a Nothing dictionary, gives "".
        Assert.Equal("", CYSUtil.YSUtil_GetHelpForControl(strings, "9"))
        Assert.Equal("", CYSUtil.YSUtil_GetHelpForControl(Nothing, "7"))
        ' A missing language file is reported in a box.
        Ui.Run(Sub() CYSUtil.YSUtil_LoadLanguageStrings(strings, "NoSuchLanguage"))
        Assert.StartsWith("Error occurred processing", Assert.Single(Ui.Boxes))
    End Sub

    ' D6: saved hotkeys ("Ctrl-Shift-F5") and old ones (key code and MOD_ flags) both give a KeyStroke.
    <Theory>
    <InlineData("Ctrl-Shift-F5", "Ctrl+Shift+F5")>
    <InlineData("Alt-A", "Alt+A")>
    <InlineData("F2", "F2")>
    Public Sub SavedHotkeyReadsBackAsDisplayText(ByVal saved As String, ByVal display As String)
        ' The "-" separators of the saved form come back as "+".
        Assert.Equal(display, CYSUtil.YSUtil_GetHotkeyDisplayText(CYSUtil.YSUtil_ConvertToHotkey(saved)))
    End Sub

    <Theory>
    <InlineData(7, "Alt+Ctrl+Shift+Q")>
    <InlineData(2, "Ctrl+Q")>
    <InlineData(0, "Q")>
    Public Sub OldHotkeyModifiersBecomeFlags(ByVal modifiers As Integer, ByVal display As String)
        ' The Win32 flags are MOD_ALT 1, MOD_CONTROL 2 and MOD_SHIFT 4, so 7 is all three, shown
        ' as Alt, Ctrl, Shift.
        Assert.Equal(display, CYSUtil.YSUtil_GetHotkeyDisplayText(CYSUtil.YSUtil_ConvertOldHotkey(Keys.Q, modifiers)))
    End Sub

    ' D7
    <Fact>
    Public Sub SmallHelpersGiveTheirValues()
        ' LoWord is the low 16 bits and HiWord the high 16 bits.
        Assert.Equal(&H5678US, CYSUtil.YSUtil_LoWord(&H12345678UI))
        Assert.Equal(&H1234US, CYSUtil.YSUtil_HiWord(&H12345678UI))
        Assert.Equal("abc", CYSUtil.YSUtil_GetNullTerminatedString("abc" & Chr(0) & "junk"))
        ' Text without a null character gives "", not the whole text.
        Assert.Equal("", CYSUtil.YSUtil_GetNullTerminatedString("no terminator"))
        Assert.Equal("AppointmentItem", CYSUtil.OutlookTypeName(New Microsoft.Office.Interop.Outlook.AppointmentItem))
        ' The MD5 is taken over the UTF-16 little-endian bytes. Its 32 hex digits, in order, are
        ' read as a Guid string.
        Dim md5() As Byte = Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.Unicode.GetBytes("Elneto"))
        Assert.Equal(New Guid(BitConverter.ToString(md5).Replace("-", "")), CYSUtil.YSUtil_GetMD5FromStringConvertToGUID("Elneto"))
        Assert.False(CYSUtil.YSUtil_FlushMemoryOutLook(True))
    End Sub

    ' D7: themes are the *.c1themez files in Themes beside the program; a form is themed and centred.
    <Fact>
    Public Sub ThemesRegisterFromTheProgramFolderAndFormsAreCentred()
        Dim themes As String = Path.Combine(Path.GetDirectoryName(GetType(CYSUtil).Assembly.Location), "Themes")
        Directory.CreateDirectory(themes)
        ' An empty file is enough for the theme to be registered under its file name without
        ' extension.
        File.WriteAllText(Path.Combine(themes, "SuiteTestBlue.c1themez"), "")
        Try
            ' A theme registered beforehand from a missing path is expected to be gone after
            ' InitThemes, leaving only the folder's theme.
            C1.Win.C1Themes.C1ThemeController.RegisterTheme("/gone/Stale.c1themez")
            CYSUtil.YSUtil_InitThemes()
        Finally
            ' The folder is removed after InitThemes and the registration still stands.
            Directory.Delete(themes, True)
        End Try
        Assert.Equal({"SuiteTestBlue"}, C1.Win.C1Themes.C1ThemeController.GetThemes())
        Assert.True(CYSUtil.ResetProperty("SuiteTestBlue", "Form/BackColor"))
        Ui.Run(Sub()
                   Using form As New Form With {.Size = New Drawing.Size(300, 200)}
                       CYSUtil.YSUtil_SetTheme(form)
                       CYSUtil.YSUtil_CenterForm(form)
                       CYSUtil.YSUtil_AdjustForResolution(form, New C1.Win.C1Command.C1DockingTab)
                       Assert.Equal(FormStartPosition.CenterScreen, form.StartPosition)
                       ' Centring sets StartPosition only; neither centring nor resolution
                       ' adjustment is expected to change the size.
                       Assert.Equal(New Drawing.Size(300, 200), form.Size)
                   End Using
               End Sub)
        Assert.Empty(Ui.Boxes)
    End Sub

    ' D7: the suite's temp folder becomes a trusted location of Word, Excel and PowerPoint, once.
    <Fact>
    Public Sub TrustFoldersAreAddedOnceAndMissingOfficeIsReported()
        ' Version 98 has no keys, so the call fails with one box per application.
        Ui.Run(Sub() Assert.False(CYSUtil.YSUtil_CheckAndSetTrustFolders("98")))
        Assert.Equal(3, Ui.Boxes.Count)
        Dim apps() As String = {"Word", "Excel", "PowerPoint"}
        For Each app As String In apps
            ' Each application starts with one foreign location, Location0.
            My.Computer.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\99.0\" & app & "\Security\Trusted Locations\Location0").SetValue("Description", "Other")
        Next
        Ui.Run(Sub() Assert.True(CYSUtil.YSUtil_CheckAndSetTrustFolders("99")))
        ' Excel's added location is altered so the second call must set its Path back to the temp
        ' folder without adding another key.
        My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\99.0\Excel\Security\Trusted Locations\Location1", True).SetValue("Path", "/old")
        Ui.Run(Sub() Assert.True(CYSUtil.YSUtil_CheckAndSetTrustFolders("99")))
        Assert.Empty(Ui.Boxes)
        For Each app As String In apps
            Dim locations As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\99.0\" & app & "\Security\Trusted Locations")
            ' Two keys remain: the foreign one and the added Location1.
            Assert.Equal(2, locations.SubKeyCount)
            Assert.Equal("Elneto Software", locations.OpenSubKey("Location1").GetValue("Description"))
            Assert.Equal(GetUserTempFolder(), locations.OpenSubKey("Location1").GetValue("Path"))
        Next
        ' A location without a description and a gap in the numbers: the others are kept, ours is added once.
        For Each app As String In apps
            Dim locations As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\97.0\" & app & "\Security\Trusted Locations")
            locations.CreateSubKey("Location0").SetValue("Path", "/plain")
            ' Location0 has no description, and Location1 is missing.
            locations.CreateSubKey("Location2").SetValue("Description", "Other")
        Next
        Ui.Run(Sub()
                   Assert.True(CYSUtil.YSUtil_CheckAndSetTrustFolders("97"))
                   ' The second call is expected to add nothing.
                   Assert.True(CYSUtil.YSUtil_CheckAndSetTrustFolders("97"))
               End Sub)
        Assert.Empty(Ui.Boxes)
        For Each app As String In apps
            Dim locations As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\97.0\" & app & "\Security\Trusted Locations")
            ' The new location goes after the highest number, as Location3, not into the gap at
            ' Location1.
            Assert.Equal(3, locations.SubKeyCount)
            Assert.Equal("Other", locations.OpenSubKey("Location2").GetValue("Description"))
            Assert.Equal("Elneto Software", locations.OpenSubKey("Location3").GetValue("Description"))
        Next
    End Sub
End Class
