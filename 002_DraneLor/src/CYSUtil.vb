Option Compare Text
Option Strict Off
Option Explicit On
Imports C1.Win.C1Themes

Imports System
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.VisualBasic
Imports HookLibrary
Imports System.Linq
Imports System.Drawing
Imports System.Diagnostics
Imports System.Windows.Forms
Imports C1.Win.C1Command

''' <summary>
''' Shared helpers used across the application for themes, files and folders, paths, registry trust
''' locations, text matching, language strings, hotkeys and COM cleanup. Many routines report
''' failures through YSUtil_MsgBox and tag them with m_section, so YSUtil_Initialize should run
''' before the others.
''' </summary>
<ProgId("CYSUtil_NET.CYSUtil")> _
Public Class CYSUtil

    ''' <summary>
    ''' Modifier bit values for legacy hotkey settings. YSUtil_ConvertOldHotkey peels them off from
    ''' the largest down, so a combined value such as 7 (4+2+1) sets Shift, Ctrl and Alt.
    ''' </summary>
    Private Const MOD_ALT As Integer = 1
    Private Const MOD_CONTROL As Integer = 2
    Private Const MOD_SHIFT As Integer = 4

    ''' <summary>
    ''' Stores the section name in shared m_section, which later registry reads, log entries and
    ''' message titles use. An empty title leaves the current application title alone, so a caller
    ''' can change only the section.
    ''' </summary>
    Public Shared Sub YSUtil_Initialize(ByRef appTitle As String, ByRef section As String)
        If appTitle <> "" Then SetAppTitle(appTitle)
        m_section = section
    End Sub

    ''' <summary>
    ''' Unlike YSUtil_Initialize, the title is always set here, even when it is empty.
    ''' </summary>
    Public Shared Sub YSUtil_Reinitialize(ByRef appTitle As String, ByRef section As String)
        SetAppTitle(appTitle)
        m_section = section
    End Sub

    ''' <summary>
    ''' Reads the saved theme name from the VB per-user settings store, falling back to a built-in
    ''' default name. It then applies that theme to the window and every child control. The name
    ''' must match a theme already registered, so YSUtil_InitThemes normally runs first.
    ''' </summary>
    Public Shared Sub YSUtil_SetTheme(ByRef Window As Object)
        Dim sThemeNameForm As String = GetSetting("ElnetoSoftware", "ElnetoSoftware", "ThemeName", "ElnetoOffice2013Gray")
        Dim theme As C1.Win.C1Themes.C1Theme = C1ThemeController.GetThemeByName(sThemeNameForm, False)
        C1ThemeController.ApplyThemeToControlTree(Window, theme)
    End Sub

    ''' <summary>
    ''' Rebuilds the theme registry from the application's own Themes subfolder. Every theme
    ''' currently registered is dropped first, so only themes found on disk stay available after
    ''' this call.
    ''' </summary>
    Public Shared Sub YSUtil_InitThemes()
        Dim sApplicationPath As String = My.Application.Info.DirectoryPath & "\Themes\"
        Dim themeNames As String() = C1ThemeController.GetThemes()

        For Each themeName As String In themeNames
            C1ThemeController.UnregisterTheme(themeName)
        Next

        ' The locator searches this folder when GetAvailableThemes is asked for the Application
        ' location below.
        C1ThemeLocator.ThemesFolder = sApplicationPath
        Dim tempFolder As String = C1ThemeLocator.ThemesFolder

        Dim location As C1ThemeLocator.LocationType = New C1ThemeLocator.LocationType()
        location = C1ThemeLocator.LocationType.Application

        ' Each returned name is turned back into a file path by adding the folder and the
        ' .c1themez extension before it is registered.
        Dim themeList As List(Of String) = C1ThemeLocator.GetAvailableThemes(location)
        For Each themeName As String In themeList
            C1ThemeController.RegisterTheme(sApplicationPath & themeName & ".c1themez")
        Next

    End Sub

    ''' <summary>
    ''' Clears one property of a registered theme, given a path into the theme's property tree. The
    ''' calls are late-bound through Object, which Option Strict Off allows. Returns False when
    ''' either the theme name or the property path cannot be found.
    ''' </summary>
    Public Shared Function ResetProperty(themeName As String, propPath As String) As Boolean
        Dim pTheme As Object = C1ThemeController.GetThemeByName(themeName, False)

        If pTheme IsNot Nothing Then
            ' get property descriptor (with undefined value)
            Dim pd As Object = pTheme.Children.GetItemByPath(propPath)
            ' set value to null
            If pd IsNot Nothing Then
                ' MakeEmpty removes the property's own value rather than setting a new one.
                pd.MakeEmpty()
                ' done!
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Wraps the VB file-system helper. Directories are not counted as files.
    ''' </summary>
    Public Shared Function YSUtil_FileExists(sFilename As String) As Boolean
        Return My.Computer.FileSystem.FileExists(sFilename)
    End Function

    ''' <summary>
    ''' Error handlers throughout this class report through this wrapper. Any exception raised while
    ''' showing the message is swallowed, so reporting an error can never throw back into the
    ''' handler that called it.
    ''' </summary>
    Public Shared Sub YSUtil_MsgBox(ByRef msgPrompt As String, Optional ByRef msgButtons As MsgBoxResult = CType(0, MsgBoxResult), Optional ByRef msgTitle As String = "")
        Try
            Globals_Renamed.YSUtil_MsgBox(msgPrompt, msgButtons, msgTitle)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends the file to the Recycle Bin instead of deleting it outright. Only error dialogs are
    ''' shown, so no confirmation prompt appears.
    ''' </summary>
    Public Shared Function YSUtil_DeleteToRecycleBin(ByRef FileName As String) As Integer
        My.Computer.FileSystem.DeleteFile(FileName, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
    End Function

    ''' <summary>
    ''' Makes the path end with exactly one backslash. One trailing forward slash is removed first,
    ''' so "C:/data/" becomes "C:/data\" and "C:\data" becomes "C:\data\". Because the parameter is
    ''' ByRef, the caller's variable is changed too.
    ''' </summary>
    Public Shared Function YSUtil_FixPath(ByRef tempPath As String) As String
        If Right(tempPath, 1) = "/" Then
            tempPath = Left(tempPath, Len(tempPath) - 1) 'strip trailing slash
        End If
        If Right(tempPath, 1) <> "\" Then
            tempPath = tempPath & "\"
        End If
        Return tempPath
    End Function

    ''' <summary>
    ''' Removes, rather than replaces, every character the platform forbids in a file name. Path
    ''' separators are among them, so "a/b.txt" becomes "ab.txt". The loop stops early once nothing
    ''' is left.
    ''' </summary>
    Public Shared Function YSUtil_MakeValidFileName(ByRef FileName As String) As String
        Dim returnName As String = FileName
        If returnName.Length = 0 Then Return returnName

        For Each invalid As Char In Path.GetInvalidFileNameChars()
            returnName = Replace(returnName, invalid, "")
            If returnName.Length = 0 Then Exit For
        Next
        Return returnName
    End Function

    ''' <summary>
    ''' Same removal as YSUtil_MakeValidFileName, but using the smaller set of characters invalid
    ''' anywhere in a path. Separators, colons and wildcard characters therefore survive.
    ''' </summary>
    Public Shared Function YSUtil_MakeValidFilePath(ByRef FilePath As String) As String
        Dim returnName As String = FilePath
        If returnName.Length = 0 Then Return returnName

        For Each invalid As Char In Path.GetInvalidPathChars()
            returnName = Replace(returnName, invalid, "")
            If returnName.Length = 0 Then Exit For
        Next
        Return returnName
    End Function

    ''' <summary>
    ''' Passes straight through to the folder chooser dialog. startInFolder is the only argument
    ''' passed ByVal.
    ''' </summary>
    Public Shared Function YSUtil_ChooseFolder_Display(ByRef hWnd As Integer, Optional ByRef title As String = "", Optional ByRef FoldersOnly As Boolean = False, Optional ByVal startInFolder As String = "") As String
        Return ChooseFolder.Display(hWnd, title, FoldersOnly, startInFolder)
    End Function

    ''' <summary>
    ''' Returns True only when the file existed and the delete raised no error. A missing file gives
    ''' False without an attempt, and errors are absorbed by Resume Next.
    ''' </summary>
    Public Shared Function YSUtil_DeleteFile(ByRef FileName As String) As Boolean
        On Error Resume Next
        Dim Ok As Boolean = False
        If My.Computer.FileSystem.FileExists(FileName) Then
            My.Computer.FileSystem.DeleteFile(FileName)
            ' Err.Number is read immediately after the delete, so it reflects only that call.
            Ok = (Err.Number = 0)
        End If

        Return Ok
    End Function


    ''' <summary>
    ''' Deletes the files in a folder tree while ignoring failures on individual files. The
    ''' recursive call uses the default deleteContentsOnly, so emptied subfolders remain unless the
    ''' top-level call removes the whole tree. Returns True when the folder is missing.
    ''' </summary>
    Public Shared Function YSUtil_RecursiveDeleteFolder(targetDirectory As String, Optional ByVal deleteContentsOnly As Boolean = True) As Boolean
        Try
            If Directory.Exists(targetDirectory) Then
                Dim fileEntries As String() = Directory.GetFiles(targetDirectory)
                ' Process the list of files found in the directory.
                For Each fileName As String In fileEntries
                    Try
                        ' Resetting the attributes to Archive alone clears ReadOnly, Hidden and
                        ' System, which would otherwise make File.Delete fail. Failures here and
                        ' in the delete itself are ignored, so one locked file does not stop the
                        ' rest.
                        If GetAttr(fileName) <> FileAttribute.Archive Then
                            SetAttr(fileName, FileAttribute.Archive)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        File.Delete(fileName)
                    Catch ex As Exception

                    End Try
                Next

                ' Recurse into subdirectories of this directory.
                Dim subdirectoryEntries As String() = Directory.GetDirectories(targetDirectory)
                ' Subfolders are handled after this folder's own files, and their errors are
                ' reported inside each nested call.
                For Each subdirectory As String In subdirectoryEntries
                    'Recurse down from here
                    YSUtil_RecursiveDeleteFolder(subdirectory)
                Next

                ' Removing the folder itself also deletes anything left behind by the steps above.
                ' The Exists check covers the case where the folder vanished while its contents
                ' were being deleted.
                If Not deleteContentsOnly Then
                    Try
                        If Directory.Exists(targetDirectory) Then
                            My.Computer.FileSystem.DeleteDirectory(targetDirectory, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                        End If
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            End If
            Return True
        Catch ex As Exception
            ' Err.Description is available here because a Try/Catch sets the Err object as well.
            YSUtil_MsgBox("Error occurred attempting to delete folder " & targetDirectory & "; Reason: " & Err.Description,, m_section & ".YSUtil_RecursiveDeleteFolder")
        End Try
    End Function

    ''' <summary>
    ''' Gives the full temp path, not the raw form.
    ''' </summary>
    Public Shared Function YSUtil_GetTempFolderPath() As String
        Return GetUserTempFolder(False)
    End Function

    ''' <summary>
    ''' Builds "&lt;temp folder&gt;&lt;prefix&gt;-&lt;ticks&gt;.tmp" from the current DateTime
    ''' ticks, then lets GetUniqueFileName settle any name collision. For example, the prefix "TEMP"
    ''' gives "TEMP-637...tmp". The file itself is not created.
    ''' </summary>
    Public Shared Function YSUtil_GetTempFileName(Optional ByVal filenamePrepend As String = "TEMP") As String
        On Error GoTo L0
        Dim tempName As String
        tempName = GetUserTempFolder(False)
        tempName = tempName & filenamePrepend & "-" & System.Convert.ToString(Now.Ticks) & ".tmp"
        Return GetUniqueFileName(tempName)
' Reached only through On Error, because the Return above leaves the function on success.
L0:     YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description,, "YSUtil.GetTempFileName")
    End Function

    ''' <summary>
    ''' Like YSUtil_GetTempFileName, but a new GUID is used in place of the tick count, and no
    ''' uniqueness check is made on the result.
    ''' </summary>
    Public Shared Function YSUtil_GetTempFileNameGUID(Optional ByVal filenamePrepend As String = "TEMP") As String
        On Error GoTo L0
        Dim tempName As String
        tempName = GetUserTempFolder(False)
        tempName = tempName & filenamePrepend & "-" & System.Convert.ToString(System.Guid.NewGuid()) & ".tmp"
        Return tempName
L0:
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description,, "YSUtil.GetTempFileName")
    End Function

    ''' <summary>
    ''' Creates a directory and any missing parent directories. Wildcard and bracket characters in
    ''' the name become "-" first. myLineNo records which step failed: 2 means normalizing and 4
    ''' means creating. Returns True on success.
    ''' </summary>
    Public Shared Function YSUtil_MakeFullPath(ByRef myNewDir As String) As Boolean
        On Error GoTo L0
        Dim FullPath As String
        Dim myLineNo As Long = 2
        ' The normalizing helper keeps both the drive colon and backslashes, so "C:\out\a*b"
        ' becomes "C:\out\a-b" and the full folder structure is preserved.
        FullPath = NormalizeNearlyNormalPath(myNewDir, "-")
        myLineNo = 4
        My.Computer.FileSystem.CreateDirectory(FullPath)
        Return True
L0:     YSUtil_MsgBox("Error occurred at line " & myLineNo & ".  Reason: " & Err.Description & ".  FullPath: " & FullPath,, "YSUtil_MakeFullPath")
    End Function

    ''' <summary>
    ''' Replaces characters that are invalid in path segments, keeping ":" and the platform
    ''' separator. For example, "C:\a?b/c" with "-" becomes "C:\a-b-c". Each character is replaced
    ''' in turn, using Mid with a 1-based offset.
    ''' </summary>
    Private Shared Function NormalizeNearlyNormalPath(ByRef newDir As String, Optional ByRef replacementChar As String = "-") As String
        On Error Resume Next
        ' The machine's own path separator is kept.
        Dim strInvalidChars As String = Replace("/*?<>|""", Path.DirectorySeparatorChar, "")
        Dim i As Integer
        Dim sNew As String = newDir

        For i = 0 To Len(strInvalidChars) - 1
            sNew = Replace(sNew, Mid(strInvalidChars, i + 1, 1), replacementChar)
        Next i

        Return sNew
    End Function

    ''' <summary>
    ''' Unlike NormalizeNearlyNormalPath, backslash, slash and colon are replaced too, so a whole
    ''' path collapses into a single name: "C:\a\b" becomes "C--a-b".
    ''' </summary>
    Public Shared Function YSUtil_NormalizePath(ByRef newDir As String, Optional ByRef replacementChar As String = "-") As String
        On Error Resume Next
        Dim strInvalidChars As String = "\/:*?<>|"""
        Dim i As Integer
        Dim sNew As String = newDir

        For i = 0 To Len(strInvalidChars) - 1
            sNew = Replace(sNew, Mid(strInvalidChars, i + 1, 1), replacementChar)
        Next i

        Return sNew
    End Function

    ''' <summary>
    ''' A value saved under the application title and m_section overrides the computed default
    ''' folder. The setting is read on each call, so changing it takes effect on the next call.
    ''' </summary>
    Public Shared Function YSUtil_GetAppDataFolder(Optional ByRef RawPathOnly As Boolean = False) As String
        Dim xAppTitle As String
        xAppTitle = GetAppTitle()

        Dim defFolder As String
        defFolder = GetAppDataFolder(RawPathOnly)
        Return GetSetting(xAppTitle, m_section, "AppDataFolder", defFolder)
    End Function

    Public Shared Function YSUtil_GetUserDefaultFolder(Optional ByRef RawPathOnly As Boolean = False) As String
        Return GetUserDefaultFolder(RawPathOnly)
    End Function

    Public Shared Function YSUtil_GetUserTempFolder(Optional ByRef RawPathOnly As Boolean = False) As String
        Return GetUserTempFolder(RawPathOnly)
    End Function

    ''' <summary>
    ''' Makes sure Word, Excel and PowerPoint each have a trusted location, under HKCU for the given
    ''' version, that points at the user's temp folder. For example, olVersion "16" selects the key
    ''' "16.0". Each application runs in its own Try, so a failure in one still lets the others run.
    ''' Returns False if any of them failed.
    ''' </summary>
    Public Shared Function YSUtil_CheckAndSetTrustFolders(ByVal olVersion As String) As Boolean
        Dim CheckOK As Boolean = False
        Dim WordTrustExists As Boolean = False
        Dim ExcelTrustExists As Boolean = False
        Dim PowerPointTrustExists As Boolean = False
        Dim RegsubKey As Microsoft.Win32.RegistryKey
        Dim TrustLocations As Microsoft.Win32.RegistryKey
        Dim RegValueName As String
        Dim TrustLocationPath As String
        Dim TempFolderPath As String
        Dim strKeyName As String
        Dim i As Integer

        CheckOK = True
        WordTrustExists = False
        Try
            ' The key is opened writable. If the version or application key is missing, OpenSubKey
            ' returns Nothing, and the loop below raises an error that the Catch turns into a
            ' False result.
            TrustLocations = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & olVersion & ".0\Word\Security\Trusted Locations", True)
            ' Loop through the subkeys, checking to see if Elneto is there
            For Each strKeyName In TrustLocations.GetSubKeyNames()
                RegsubKey = TrustLocations.OpenSubKey(strKeyName, True)
                RegValueName = "Description"
                With RegsubKey
                    ' A location is recognised as this program's by its Description text. The
                    ' first match is updated in place and the search stops.
                    If .GetValue(RegValueName, "").ToString.Contains("Elneto Software") Then
                        'Check folder is in TrustLocation, add if not
                        TrustLocationPath = .GetValue("Path", "").ToString
                        TempFolderPath = YSUtil_GetUserTempFolder()
                        ' Path is rewritten only when it differs, and it is written as
                        ' ExpandString so that environment variables in it are expanded.
                        If TempFolderPath <> TrustLocationPath Then
                            .SetValue("Path", TempFolderPath, Microsoft.Win32.RegistryValueKind.ExpandString)
                        End If
                        WordTrustExists = True
                        .Close()
                        Exit For
                    End If
                    .Close()
                End With
            Next
            ' The search starts at the subkey count and moves up until the name is unused. With
            ' Location0, Location1 and Location3 present, the count is 3, "Location3" is taken,
            ' and "Location4" is created.
            If Not WordTrustExists Then
                ' Create a new Trust Location at the end of the list, under a number no location has
                i = TrustLocations.SubKeyCount
                Do While TrustLocations.GetSubKeyNames().Contains("Location" & i.ToString, StringComparer.OrdinalIgnoreCase)
                    i = i + 1
                Loop
                strKeyName = i.ToString
                ' CreateSubKey returns the key, but the code opens it again writable before
                ' setting the three values below.
                My.Computer.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\" & olVersion & ".0\Word\Security\Trusted Locations\Location" & strKeyName)
                RegsubKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & olVersion & ".0\Word\Security\Trusted Locations\Location" & strKeyName, True)
                RegsubKey.SetValue("Path", YSUtil_GetUserTempFolder(), Microsoft.Win32.RegistryValueKind.ExpandString)
                RegsubKey.SetValue("AllowSubfolders", 1, Microsoft.Win32.RegistryValueKind.DWord)
                RegsubKey.SetValue("Description", "Elneto Software", Microsoft.Win32.RegistryValueKind.String)
                RegsubKey.Close()
            End If
            TrustLocations.Close()

            If WordTrustExists Then
                ' On the found branch, strKeyName holds the full subkey name. On the created
                ' branch, the name is rebuilt from "Location" and i.
                WriteToLog(m_section, "CheckAndSetTrustFolders", "Found Word Trust at: Software\Microsoft\Office\" & olVersion & ".0\Word\Security\Trusted Locations\" & strKeyName)
            Else
                WriteToLog(m_section, "CheckAndSetTrustFolders", "Created Word Trust at: Software\Microsoft\Office\" & olVersion & ".0\Word\Security\Trusted Locations\Location" & i.ToString)
            End If
        Catch ex As Exception
            CheckOK = False
            YSUtil_MsgBox("Error occurred during Word Trust.  Reason: " & ex.Message,, m_section & ".YSUtil_CheckAndSetTrustFolders")
        End Try

        ' Next do Excel folders
        ExcelTrustExists = False
        Try
            ' Same steps as the Word block, applied to Excel's trusted locations key.
            TrustLocations = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & olVersion & ".0\Excel\Security\Trusted Locations", True)
            ' Loop through the subkeys, checking to see if Elneto is there

            For Each strKeyName In TrustLocations.GetSubKeyNames()
                RegsubKey = TrustLocations.OpenSubKey(strKeyName, True)
                RegValueName = "Description"

                With RegsubKey
                    If .GetValue(RegValueName, "").ToString.Contains("Elneto Software") Then
                        ' Check folder is in TrustLocation, add if not
                        TrustLocationPath = .GetValue("Path", "").ToString
                        TempFolderPath = YSUtil_GetUserTempFolder()
                        If TempFolderPath <> TrustLocationPath Then
                            .SetValue("Path", TempFolderPath, Microsoft.Win32.RegistryValueKind.ExpandString)
                        End If
                        ExcelTrustExists = True
                        .Close()
                        Exit For
                    End If
                    .Close()
                End With
            Next

            If Not ExcelTrustExists Then
                ' Create a new Trust Location at the end of the list, under a number no location has
                i = TrustLocations.SubKeyCount
                ' Uses the same numbering search as Word, starting at this key's own subkey count.
                Do While TrustLocations.GetSubKeyNames().Contains("Location" & i.ToString, StringComparer.OrdinalIgnoreCase)
                    i = i + 1
                Loop
                strKeyName = i.ToString
                My.Computer.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\" & olVersion & ".0\Excel\Security\Trusted Locations\Location" & strKeyName)
                RegsubKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & olVersion & ".0\Excel\Security\Trusted Locations\Location" & strKeyName, True)
                RegsubKey.SetValue("Path", YSUtil_GetUserTempFolder(), Microsoft.Win32.RegistryValueKind.ExpandString)
                RegsubKey.SetValue("AllowSubfolders", 1, Microsoft.Win32.RegistryValueKind.DWord)
                RegsubKey.SetValue("Description", "Elneto Software", Microsoft.Win32.RegistryValueKind.String)
                RegsubKey.Close()
            End If
            TrustLocations.Close()

            If ExcelTrustExists Then
                WriteToLog(m_section, "CheckAndSetTrustFolders", "Found Excel Trust at: Software\Microsoft\Office\" & olVersion & ".0\Excel\Security\Trusted Locations\" & strKeyName)
            Else
                WriteToLog(m_section, "CheckAndSetTrustFolders", "Create Excel Trust at: Software\Microsoft\Office\" & olVersion & ".0\Excel\Security\Trusted Locations\Location" & i.ToString)
            End If
        Catch ex As Exception
            CheckOK = False
            YSUtil_MsgBox("Error occurred during Excel Trust.  Reason: " & ex.Message,, m_section & ".YSUtil_CheckAndSetTrustFolders")
        End Try

        ' Next do PowerPoint folders
        PowerPointTrustExists = False
        Try
            ' Same steps again, applied to PowerPoint's trusted locations key.
            TrustLocations = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & olVersion & ".0\PowerPoint\Security\Trusted Locations", True)
            ' Loop through the subkeys, checking to see if Elneto is there

            For Each strKeyName In TrustLocations.GetSubKeyNames()
                RegsubKey = TrustLocations.OpenSubKey(strKeyName, True)
                RegValueName = "Description"

                With RegsubKey
                    If .GetValue(RegValueName, "").ToString.Contains("Elneto Software") Then
                        'Check folder is in TrustLocation, add if not
                        TrustLocationPath = .GetValue("Path", "").ToString
                        TempFolderPath = YSUtil_GetUserTempFolder()
                        If TempFolderPath <> TrustLocationPath Then
                            .SetValue("Path", TempFolderPath, Microsoft.Win32.RegistryValueKind.ExpandString)
                        End If
                        PowerPointTrustExists = True
                        .Close()
                        Exit For
                    End If
                    .Close()
                End With
            Next

            If Not PowerPointTrustExists Then
                ' Create a new Trust Location at the end of the list, under a number no location has
                i = TrustLocations.SubKeyCount
                Do While TrustLocations.GetSubKeyNames().Contains("Location" & i.ToString, StringComparer.OrdinalIgnoreCase)
                    i = i + 1
                Loop
                strKeyName = i.ToString
                My.Computer.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\" & olVersion & ".0\PowerPoint\Security\Trusted Locations\Location" & strKeyName)
                RegsubKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & olVersion & ".0\PowerPoint\Security\Trusted Locations\Location" & strKeyName, True)
                RegsubKey.SetValue("Path", YSUtil_GetUserTempFolder(), Microsoft.Win32.RegistryValueKind.ExpandString)
                RegsubKey.SetValue("AllowSubfolders", 1, Microsoft.Win32.RegistryValueKind.DWord)
                RegsubKey.SetValue("Description", "Elneto Software", Microsoft.Win32.RegistryValueKind.String)
                RegsubKey.Close()
            End If
            TrustLocations.Close()

            If PowerPointTrustExists Then
                WriteToLog(m_section, "CheckAndSetTrustFolders", "Found PowerPoint Trust at: Software\Microsoft\Office\" & olVersion & ".0\PowerPoint\Security\Trusted Locations\" & strKeyName)
            Else
                WriteToLog(m_section, "CheckAndSetTrustFolders", "Create PowerPoint Trust at: Software\Microsoft\Office\" & olVersion & ".0\PowerPoint\Security\Trusted Locations\Location" & i.ToString)
            End If
        Catch ex As Exception
            CheckOK = False
            YSUtil_MsgBox("Error occurred during PowerPoint Trust .  Reason: " & ex.Message,, m_section & ".YSUtil_CheckAndSetTrustFolders")
        End Try

        Return CheckOK
    End Function


    ''' <summary>
    ''' Guesses a file's encoding from its leading byte order mark and returns the system default
    ''' encoding when none matches. The checks are ordered so that the four-byte UTF-32
    ''' little-endian mark is tested before its two-byte UTF-16 prefix. Otherwise FF FE 00 00 would
    ''' be read as UTF-16.
    ''' </summary>
    Public Shared Function YSUtil_GetFileEncoding(ByVal fileName As String) As System.Text.Encoding
        Dim fileEncoding As System.Text.Encoding = System.Text.Encoding.Default   ' by default set as default
        Dim file_bytes(5) As Byte  'read buffer
        Dim file_stream As FileStream
        On Error GoTo L0
        '
        '   byte order marks (BOM)
        '
        '   Bytes   Encoding
        '––––––––––––––––––––––––––
        '   FF FE   UTF-16, little endian
        '   FE FF   UTF-16, big endian
        '   EF BB BF    UTF-8
        '
        fileEncoding = System.Text.Encoding.Default
        ' Assigning the function name sets the value returned if the error handler is reached, so
        ' failures still yield the default encoding.
        YSUtil_GetFileEncoding = fileEncoding
        ' Bytes that are not read stay zero, so a file shorter than a mark cannot match it by
        ' leftover data.
        file_bytes(0) = 0
        file_bytes(1) = 0
        file_bytes(2) = 0
        file_bytes(3) = 0
        file_bytes(4) = 0
        ' Retrieve the byte order mark, if it exists
        file_stream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        ' Only five bytes are read, and the longest mark checked is four bytes.
        file_stream.Read(file_bytes, 0, 5)
        file_stream.Close()
        file_stream.Dispose()
        file_stream = Nothing
        'Start check of all possible Encodings
        If (file_bytes(0) = &HEF And file_bytes(1) = &HBB And file_bytes(2) = &HBF) Then
            fileEncoding = System.Text.Encoding.UTF8
        ElseIf (file_bytes(0) = &HFF And file_bytes(1) = &HFE And file_bytes(2) = 0 And file_bytes(3) = 0) Then
            fileEncoding = System.Text.Encoding.UTF32
        ElseIf (file_bytes(0) = &HFF And file_bytes(1) = &HFE) Then
            fileEncoding = System.Text.Encoding.Unicode
        ElseIf (file_bytes(0) = &HFE And file_bytes(1) = &HFF) Then
            fileEncoding = System.Text.Encoding.BigEndianUnicode
        ElseIf (file_bytes(0) = 0 And file_bytes(1) = 0 And file_bytes(2) = &HFE And file_bytes(3) = &HFF) Then
            fileEncoding = New System.Text.UTF32Encoding(True, True)
        ElseIf (file_bytes(0) = &H2B And file_bytes(1) = &H2F And file_bytes(2) = &H76) Then
            fileEncoding = System.Text.Encoding.UTF7
        End If
        '
        '   UTF-32, big-endian   00 00 FE FF
        '   UTF-32, little-endian    FF FE 00 00
        '   UTF-7    2B 2F 76 
        Return fileEncoding
L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".GetFileEncoding")
    End Function

    ''' <summary>
    ''' Returns the lower 16 bits. On a little-endian machine those are bytes 0 and 1, so
    ''' &amp;H12345678 gives &amp;H5678.
    ''' </summary>
    Public Shared Function YSUtil_LoWord(LongIn As UInteger) As UShort
        Dim bytes() As Byte
        bytes = BitConverter.GetBytes(LongIn)
        Return BitConverter.ToUInt16(bytes, 0)
    End Function

    ''' <summary>
    ''' Returns the upper 16 bits from bytes 2 and 3. On a little-endian machine, &amp;H12345678
    ''' gives &amp;H1234.
    ''' </summary>
    Public Shared Function YSUtil_HiWord(LongIn As UInteger) As UShort
        Dim bytes() As Byte
        bytes = BitConverter.GetBytes(LongIn)
        Return BitConverter.ToUInt16(bytes, 2)
    End Function

    ''' <summary>
    ''' Returns 1 if the trimmed find text matches any semicolon-separated entry in pattern, and 0
    ''' otherwise. Entries containing * or ? become regular expressions, as do entries with "[0-9".
    ''' Quoted entries must match exactly, ignoring case. Any other entry matches as a
    ''' case-insensitive substring. A Nothing find value is treated as empty.
    ''' </summary>
    Public Shared Function YSUtil_CompareFilter(ByRef find As String, ByRef pattern As String) As Integer
        ' Does Filter or Compare with Email addresses/aliases
        On Error GoTo lbl_error

        Dim result As Integer = 0
        If find Is Nothing Then find = ""
        Dim findText As String = find.Trim
        Dim Filters() As String
        Dim Filter As String
        Dim msg As String
        Dim i As Integer
        Dim status As Boolean = False

        Filters = Split(pattern, ";")
        For i = 0 To UBound(Filters)
            Filter = Trim(Filters(i))
            ' Entries starting with ".*" or "^" are already regular expressions and are used
            ' unchanged. An entry with "[0-9" but no * or ? is also passed to Regex as written.
            If Filter.Contains("*") Or Filter.Contains("?") Or Filter.Contains("[0-9") Then
                'Since we need it, start by converting VB wildcard filter to .NET regular expression
                If Filter.StartsWith(".*") Or Filter.StartsWith("^") Then
                Else
                    'Only do these replaces if it's not a regular expression
                    If Filter.Contains("*") Or Filter.Contains("?") Then
                        ' The wildcards are swapped for placeholders that Regex.Escape leaves
                        ' alone, the rest is escaped, and then the placeholders become regex. For
                        ' example, "*.txt" becomes ".*\.txt".
                        Filter = Filter.Replace("*", "~asterisk;")
                        Filter = Filter.Replace("?", "~questionMark;")
                        Filter = Regex.Escape(Filter)
                        Filter = Filter.Replace("~asterisk;", ".*")
                        Filter = Filter.Replace("~questionMark;", ".")
                    End If
                End If

                WriteToLog(m_section, "YSUtil_CompareFilter", "RegEX Comparing " & findText & " and " & Filter)
                ' IsMatch is not anchored, so ".*\.txt" also matches "a.txt.bak". An invalid
                ' expression raises an error that the handler turns into 0.
                Dim r As New Regex(Filter, RegexOptions.IgnoreCase)
                If r.IsMatch(findText) Then
                    status = True
                    r = Nothing
                    Exit For
                End If
                r = Nothing
            Else
                ' no wildcards
                If Filter.Contains(Chr(34)) Then
                    ' Use quotes to denote that the filter is an exact string
                    ' and does not include a domain name. This stops 
                    ' an address from matching in multiple domains.
                    Filter = Filter.Replace(Chr(34), "")
                    WriteToLog(m_section, "YSUtil_CompareFilter", "Equals Comparing " & findText & " and " & Filter)

                    If findText.Equals(Filter, StringComparison.OrdinalIgnoreCase) Then
                        status = True
                        Exit For
                    End If
                Else
                    WriteToLog(m_section, "YSUtil_CompareFilter", "Contains Comparing " & findText & " and " & Filter)
                    ' An empty entry, such as one left by a trailing ";", is contained in every
                    ' string and so gives 1.
                    If findText.ToLower.Contains(Filter.ToLower) Then
                        status = True
                        Exit For
                    End If
                End If
            End If
        Next

        If status Then
            Return 1
        Else
            Return result
        End If

' Reached only through On Error, because the Returns above skip it. The message quotes the
' original, untrimmed arguments.
lbl_error:
        result = 0
        msg = "Error occurred comparing '" & find & "' and '" & pattern & "'.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "YSUtil_CompareFilter")
        Return result
    End Function

    ''' <summary>
    ''' Like YSUtil_CompareFilter, but entries without wildcards must equal the find text, ignoring
    ''' case. Returns 1 on a match and 0 otherwise.
    ''' </summary>
    Public Shared Function YSUtil_Compare(ByRef find As String, ByRef pattern As String) As Integer
        On Error GoTo lbl_error

        Dim result As Integer = 0
        Dim Filters() As String
        Dim s As String
        Dim s1 As String
        Dim i As Integer
        Dim status As Boolean = False
        Dim patternText As String = pattern
        ' A comma-separated list is accepted only when the pattern has no semicolon and is not a
        ' regex starting with ".*". For example, "a,b" is split like "a;b".
        If Not patternText.StartsWith(".*") Then
            If Not pattern.Contains(";") Then
                If pattern.Contains(",") Then
                    patternText = Replace(pattern, ",", ";")
                End If
            End If
        End If
        Filters = Split(patternText, ";")
        s1 = Trim(find)

        For i = 0 To UBound(Filters)
            s = Trim(Filters(i))
            If s.Contains("*") Or s.Contains("?") Then
                ' Only a leading ".*" marks an entry as a regex to use unchanged. A "^" prefix is
                ' escaped like any other text.
                If s.StartsWith(".*") Then
                Else
                    s = s.Replace("*", "~asterisk;")
                    s = s.Replace("?", "~questionMark;")
                    s = Regex.Escape(s)
                    s = s.Replace("~asterisk;", ".*")
                    s = s.Replace("~questionMark;", ".")
                End If

                WriteToLog(m_section, "YSUtil_Compare", "Comparing " & s1 & " and " & s)
                Dim r As New Regex(s, RegexOptions.IgnoreCase)
                If r.IsMatch(s1) Then
                    status = True
                    r = Nothing
                    Exit For
                End If
                r = Nothing
            Else
                If s1.Equals(s, StringComparison.OrdinalIgnoreCase) Then
                    status = True
                    Exit For
                End If
            End If
        Next

        If status Then
            Return 1
        Else
            Return result
        End If

lbl_error:
        result = 0
        s1 = "Error occurred comparing '" & find & "' and '" & pattern & "'.  Reason: " & Err.Description
        YSUtil_MsgBox(s1, MsgBoxResult.Ok, "YSUtil_Compare")
        Return result
    End Function

    ''' <summary>
    ''' Trims spaces around each backslash-separated segment before expanding %VAR% references. For
    ''' example, " %TEMP% \ logs " becomes the expanded form of "%TEMP%\logs".
    ''' </summary>
    Public Shared Function YSUtil_ExpandEnvironmentStrings(rawString As String) As String
        Dim pathStringValues() As String = rawString.Split("\"c)
        Dim processedString As String = String.Empty
        If pathStringValues.Length > 0 Then
            For i As Integer = 0 To pathStringValues.Length - 1
                If i = pathStringValues.Length - 1 Then
                    processedString &= pathStringValues(i).Trim
                Else
                    processedString &= pathStringValues(i).Trim & "\"
                End If

            Next
        Else
            processedString = rawString.Trim
        End If

        Return Environment.ExpandEnvironmentVariables(processedString)

    End Function

    ''' <summary>
    ''' Strips one leading and one trailing single quote, if present. For example, "'Name'" becomes
    ''' "Name" and "Name'" becomes "Name". The length passed to Mid is endPos - startPos + 1.
    ''' </summary>
    Private Shared Function PrepareName(ByRef rawName As String) As String
        On Error GoTo lbl_error
        Dim startPos As Integer = 1
        Dim s As String
        s = Mid(rawName, 1, 1)
        If s = "'" Then
            startPos = 2
        End If
        Dim endPos As Integer = Len(rawName)
        s = Mid(rawName, Len(rawName), 1)
        If s = "'" Then
            endPos = Len(rawName) - 1
        End If

        Return Mid(rawName, startPos, ((endPos) - startPos) + 1)

lbl_error:
        YSUtil_MsgBox("Error occurred. Could not prepare name: " & Err.Description,, "YSUtil.PrepareName")
        Err.Clear()
    End Function


    ''' <summary>
    ''' Looks up help text by control name. A Nothing dictionary, or a name that is not a key (the
    ''' indexer raises an error), gives "".
    ''' </summary>
    Public Shared Function YSUtil_GetHelpForControl(ByRef helpTextList As Dictionary(Of String, String), ByRef controlName As String) As String
        On Error GoTo lbl_error
        Dim result As String = ""
        If Not (helpTextList Is Nothing) Then
            Return helpTextList.Item(controlName)
        End If
        Return result
lbl_error:
        Return ""
    End Function


    ''' <summary>
    ''' Reads a line-based file from the data folder into a new dictionary that maps each entry's id
    ''' to its localized text. Anything the caller passed in is replaced. Tags are found by
    ''' case-insensitive text search rather than by an XML parser. Each of &lt;s&gt; and &lt;/s&gt;
    ''' must be alone on a line, and each tag pair must sit on a single line.
    ''' </summary>
    Public Shared Sub YSUtil_LoadLanguageStrings(ByRef ioLangStrings As Dictionary(Of String, String), ByRef FileName As String)
        On Error GoTo L0
        ioLangStrings = New Dictionary(Of String, String)
        Dim FilePath As String = My.Application.Info.DirectoryPath & "\data\" & FileName & ".xml"
        ' File number 1 is fixed, so another open file using number 1 would make this call fail
        ' into the handler.
        FileOpen(1, FilePath, OpenMode.Input)
        Dim sKeyData As String = ""
        Dim sENGData As String = ""
        Dim sLOCData As String = ""
        Dim sDEFData As String = ""
        Dim s As String
        Dim nStartTagPos As Short
        Dim nEndTagPos As Short
        Do While Not EOF(1)
            s = Trim(LineInput(1))
            If s = "<s>" Then
                ' Reading past the end of the file without a closing </s> raises an error, which
                ' closes the file in the handler.
                Do Until s = "</s>"
                    nStartTagPos = 0
                    nEndTagPos = 0
                    s = Trim(LineInput(1))
                    If InStr(s, "<id>", CompareMethod.Text) > 0 Then
                        nStartTagPos = InStr(s, "<id>", CompareMethod.Text)
                        nEndTagPos = InStr(s, "</id>", CompareMethod.Text)
                        ' The text between the tags is taken by position. For "<id>btnOK</id>",
                        ' the start is 1 and the end is 10, so Mid(s, 5, 5) gives "btnOK".
                        sKeyData = Mid(s, nStartTagPos + 4, nEndTagPos - nStartTagPos - 4)
                    ElseIf InStr(s, "<d>", CompareMethod.Text) > 0 Then
                        nStartTagPos = InStr(s, "<d>", CompareMethod.Text)
                        nEndTagPos = InStr(s, "</d>", CompareMethod.Text)
                        sDEFData = Mid(s, nStartTagPos + 3, nEndTagPos - nStartTagPos - 3)
                    ElseIf InStr(s, "<eng>", CompareMethod.Text) > 0 Then
                        nStartTagPos = InStr(s, "<eng>", CompareMethod.Text)
                        nEndTagPos = InStr(s, "</eng>", CompareMethod.Text)
                        sENGData = Mid(s, nStartTagPos + 5, nEndTagPos - nStartTagPos - 5)
                    ElseIf InStr(s, "<loc>", CompareMethod.Text) > 0 Then
                        nStartTagPos = InStr(s, "<loc>", CompareMethod.Text)
                        nEndTagPos = InStr(s, "</loc>", CompareMethod.Text)
                        sLOCData = Mid(s, nStartTagPos + 5, nEndTagPos - nStartTagPos - 5)
                    End If
                Loop
                ' Only the id and localized text are kept, and the other fields are reset for the
                ' next entry. A repeated id makes Add fail, which leaves the entries loaded so
                ' far.
                ioLangStrings.Add(sKeyData, sLOCData)
                sKeyData = ""
                sDEFData = ""
                sENGData = ""
                sLOCData = ""
            End If
        Loop
        FileClose(1)
        Exit Sub
L0:
        FileClose(1)
        YSUtil_MsgBox("Error occurred processing '" & s & "'.  Reason: " + Err.Description,, "YSUtil_LoadLanguageStrings (" & FileName & ")")

    End Sub


    ''' <summary>
    ''' Converts a stored key code and modifier bits into a KeyStroke. Subtracting each flag in turn
    ''' means 6 gives Shift and Ctrl, and 5 gives Shift and Alt.
    ''' </summary>
    Public Shared Function YSUtil_ConvertOldHotkey(ByVal hotkeyValue As Integer, ByVal modifiersValue As Integer) As KeyStroke
        Dim MyKeyStroke As New KeyStroke

        MyKeyStroke.KeyCode = hotkeyValue
        If modifiersValue >= MOD_SHIFT Then
            MyKeyStroke.Shift = True
            modifiersValue -= MOD_SHIFT
        End If

        If modifiersValue >= MOD_CONTROL Then
            MyKeyStroke.Ctrl = True
            modifiersValue -= MOD_CONTROL
        End If

        If modifiersValue >= MOD_ALT Then
            MyKeyStroke.Alt = True
            modifiersValue -= MOD_ALT
        End If

        Return MyKeyStroke
    End Function
    ''' <summary>
    ''' Parses saved text such as "Ctrl-Shift-F5". Each "Alt-", "Ctrl-" and "Shift-" sets its flag
    ''' and is removed, and the rest ("F5") goes to KeysConverter. Text KeysConverter cannot read
    ''' raises an exception to the caller.
    ''' </summary>
    Public Shared Function YSUtil_ConvertToHotkey(ByRef myOriginalSavedKeystroke As String) As KeyStroke
        Dim mySavedKeystrokeData As String
        Dim myKeystroke As New KeyStroke
        myKeystroke.Alt = False
        myKeystroke.Ctrl = False
        myKeystroke.Shift = False
        mySavedKeystrokeData = myOriginalSavedKeystroke
        If mySavedKeystrokeData.Contains("Alt-") Then
            myKeystroke.Alt = True
            mySavedKeystrokeData = mySavedKeystrokeData.Replace("Alt-", "")
        End If
        If mySavedKeystrokeData.Contains("Ctrl-") Then
            myKeystroke.Ctrl = True
            mySavedKeystrokeData = mySavedKeystrokeData.Replace("Ctrl-", "")
        End If
        If mySavedKeystrokeData.Contains("Shift-") Then
            myKeystroke.Shift = True
            mySavedKeystrokeData = mySavedKeystrokeData.Replace("Shift-", "")
        End If

        Dim myKeyConverter As New KeysConverter()
        ' ConvertFromString returns Object, and Option Strict Off lets it be assigned to KeyCode.
        myKeystroke.KeyCode = myKeyConverter.ConvertFromString(mySavedKeystrokeData)

        Return myKeystroke
    End Function

    ''' <summary>
    ''' Builds display text in the order Alt, Ctrl, Shift, then the key name, joined with "+". For
    ''' example, Ctrl and Shift with F5 give "Ctrl+Shift+F5". This format uses "+", not the "-" that
    ''' YSUtil_ConvertToHotkey parses.
    ''' </summary>
    Public Shared Function YSUtil_GetHotkeyDisplayText(ByRef hotkey As KeyStroke) As String
        Dim result As String = ""
        If hotkey.Alt Then
            result &= "Alt+"
        End If
        If hotkey.Ctrl Then
            result &= "Ctrl+"
        End If
        If hotkey.Shift Then
            result &= "Shift+"
        End If

        result &= hotkey.KeyCode.ToString()

        Return result
    End Function
    ''' <summary>
    ''' Looks for .licx files in the application folder and reads the user name from the first one
    ''' listed. Returns "" when none is found or when an error is reported.
    ''' </summary>
    Public Shared Function YSUtil_GetUserNameFromVolumeLicenses() As String
        Dim myCFileList As CFileList
        Dim myResult As String = String.Empty
        On Error GoTo L0

        myCFileList = New CFileList()
        myCFileList.FileNameMask = "*.licx"
        myCFileList.FolderName = My.Application.Info.DirectoryPath

        If (myCFileList.FileCount <> 0) Then
            Dim newVolumeLicenses As New CVolumeLicenses

            myResult = newVolumeLicenses.DecryptXMLFileGetUser("YOUR_VOLUME_LICENSE_KEY", myCFileList.FolderName & myCFileList.FileName(0))
        End If
        Return myResult
L0:
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description,, "YSUtil_GetUserNameFromVolumeLicenses")
        Return myResult

    End Function

    ''' <summary>
    ''' Returns the text before the first Chr(0). For example, "abc" &amp; Chr(0) &amp; "xyz" gives
    ''' "abc". A string with no null character gives "".
    ''' </summary>
    Public Shared Function YSUtil_GetNullTerminatedString(ByRef aStr As String) As String
        Dim s As String
        Dim i As Integer
        Dim nullcharacterfound As Boolean
        YSUtil_GetNullTerminatedString = ""
        nullcharacterfound = False
        For i = 0 To Len(aStr) - 1
            s = Mid(aStr, i + 1, 1)
            If s = Chr(0) Then
                nullcharacterfound = True
                Exit For
            End If
        Next i
        If nullcharacterfound = True Then
            ' After Exit For, i is the 0-based index of the null, which equals the count of
            ' characters before it.
            YSUtil_GetNullTerminatedString = Left(aStr, i)
        End If
    End Function

    Public Shared Function YSUtil_GetAppTitle() As String
        Return GetAppTitle()
    End Function

    ''' <summary>
    ''' Uses the runtime type name of a late-bound object with every "Class" substring removed. For
    ''' example, "FooClass" becomes "Foo".
    ''' </summary>
    Public Shared Function OutlookTypeName(myItem As Object) As String
        Dim myItemTypeName As String

        myItemTypeName = TypeName(myItem)
        Return myItemTypeName.Replace("Class", "")


    End Function

    ''' <summary>
    ''' Only when the horizontal DPI is not 96, scales the docking tab control and each of its pages
    ''' to 99% of the ratio between form size and tab size. For example, an 800-pixel-wide form and
    ''' a 1000-pixel-wide tab give a width factor of 0.792.
    ''' </summary>
    Public Shared Function YSUtil_AdjustForResolution(ByVal sForm As System.Windows.Forms.Form, Optional ByVal vsIndexTab As C1.Win.C1Command.C1DockingTab = Nothing) As Boolean
        Dim mySize As New Size(sForm.Size)
        Dim factorSize As New SizeF
        Dim counter As Integer
        Dim myTabPage As C1DockingTabPage

        ' The Graphics object is used only to read DPI, and it is disposed at the end.
        Dim g As Graphics = sForm.CreateGraphics()
        WriteToLog("YSUtil_AdjustForResolution", sForm.Name, "mySize.Width: " & mySize.Width)
        WriteToLog("YSUtil_AdjustForResolution", sForm.Name, "mySize.Height: " & mySize.Height)
        WriteToLog("YSUtil_AdjustForResolution", sForm.Name, "DPIx: " & g.DpiX)
        WriteToLog("YSUtil_AdjustForResolution", sForm.Name, "DPIy: " & g.DpiY)

        If g.DpiX <> 96.0F Then
            If Not (vsIndexTab Is Nothing) Then
                WriteToLog("YSUtil_AdjustForResolution", sForm.Name, "vsIndexTab1.Width: " & vsIndexTab.Size.Width)
                WriteToLog("YSUtil_AdjustForResolution", sForm.Name, "vsIndexTab1.Height: " & vsIndexTab.Size.Height)

                factorSize.Width = CSng(mySize.Width / vsIndexTab.Size.Width * 0.99)
                factorSize.Height = CSng(mySize.Height / vsIndexTab.Size.Height * 0.99)

                WriteToLog("YSUtil_AdjustForResolution", sForm.Name, "factorSize.Width: " & factorSize.Width)
                WriteToLog("YSUtil_AdjustForResolution", sForm.Name, "factorSize.Height: " & factorSize.Height)

                ' The control is scaled first and then each page, using the same factor.
                vsIndexTab.Scale(factorSize)
                WriteToLog("YSUtil_AdjustForResolution", sForm.Name, "new vsIndexTab1.Width: " & vsIndexTab.Size.Width)
                WriteToLog("YSUtil_AdjustForResolution", sForm.Name, "new vsIndexTab1.Height: " & vsIndexTab.Size.Height)

                For counter = 0 To vsIndexTab.TabCount - 1
                    myTabPage = vsIndexTab.TabPages.Item(counter)
                    myTabPage.Scale(factorSize)
                    myTabPage = Nothing
                Next

            End If
        End If

        g.Dispose()
        g = Nothing
        factorSize = Nothing
        mySize = Nothing
    End Function
    ''' <summary>
    ''' Setting StartPosition affects the form only when it is next shown, not while it is already
    ''' on screen.
    ''' </summary>
    Public Shared Function YSUtil_CenterForm(ByRef sForm As System.Windows.Forms.Form) As Boolean
        sForm.StartPosition = FormStartPosition.CenterScreen
    End Function

    Public Shared Function YSUtil_GetDefaultAppDataFolder(ByRef RawPathOnly As Boolean) As String
        Return GetAppDataFolder(RawPathOnly)
    End Function

    ''' <summary>
    ''' Hashes the string's UTF-16 bytes with MD5 and reads the 16-byte digest as a GUID. The 32 hex
    ''' digits form the plain digit format that Guid.Parse accepts, so the same string always gives
    ''' the same GUID.
    ''' </summary>
    Public Shared Function YSUtil_GetMD5FromStringConvertToGUID(ByVal MD5Str As String) As System.Guid
        On Error GoTo lbl_ErrHandler
        ' Convert the input string to a byte array and compute the hash.
        Dim data As Byte()
        Dim digest As Org.BouncyCastle.Crypto.IDigest = New Org.BouncyCastle.Crypto.Digests.MD5Digest()
        data = Encoding.Unicode.GetBytes(MD5Str)
        digest.BlockUpdate(data, 0, data.Length)
        Dim hashBytes As Byte() = Nothing
        ' The buffer is sized from the digest itself, which is 16 bytes for MD5.
        ReDim hashBytes(digest.GetDigestSize() - 1)
        digest.DoFinal(hashBytes, 0)

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As New Text.StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Integer
        For i = 0 To hashBytes.Length - 1
            sBuilder.Append(hashBytes(i).ToString("x2"))
        Next i

        Return System.Guid.Parse(sBuilder.ToString.ToUpper)
lbl_ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, m_section & ".YSUtil_GetMD5FromStringConvertToGUID")

    End Function

    ''' <summary>
    ''' Releases a COM reference and skips Nothing and non-COM objects. The Static counter persists
    ''' across calls, so every 100th release triggers a memory check.
    ''' </summary>
    Public Shared Sub YSUtil_DestroyComObject(ByVal o As Object)
        Static mintComCount As Integer
        On Error GoTo L0
        If o Is Nothing Then Exit Sub

        ' Only run this if the Object is a com object. Calling this on a regular VB object will fail.
        If System.Runtime.InteropServices.Marshal.IsComObject(o) Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(o)

            mintComCount += 1

            If mintComCount Mod 100 = 0 Then
                ' Called without force, so memory is trimmed only if the 400 MB threshold in
                ' YSUtil_FlushMemoryOutLook is exceeded.
                YSUtil_FlushMemoryOutLook()
            End If

        End If

        Exit Sub
L0:
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, m_section & ".DestroyComObject")
    End Sub

    ''' <summary>
    ''' Checks each process named Outlook. Any process using more than 400 MB of working set, or
    ''' every such process when forceIt is set, has its working set trimmed, and the user is told.
    ''' Returns True if any process was trimmed. A full garbage collection of this process follows
    ''' in that case, or when forced.
    ''' </summary>
    Public Shared Function YSUtil_FlushMemoryOutLook(Optional forceIt As Boolean = False) As Boolean
        Dim result As Boolean = False
        Try
            ' First the working set is reduced to zero, it will be restored.
            For Each pProcess As Process In Process.GetProcessesByName("Outlook")
                ' Record memory at start
                Dim megabytesBefore As Long = CLng(pProcess.WorkingSet64 / (1024 * 1024))
                ' The working set is converted to whole megabytes, so 524288000 bytes reads as 500
                ' and qualifies.
                If megabytesBefore > 400 Or forceIt Then
                    ' Passing -1 for both sizes asks Windows to remove as many pages as it can
                    ' from the working set.
                    SafeNativeMethods.SetProcessWorkingSetSize(pProcess.Handle, -1, -1)
                    result = True
                    Dim msg As String
                    msg = "Flushing Outlook memory - currently at " & megabytesBefore & "MB"
                    YSUtil_MsgBox(msg, MsgBoxResult.Ok, m_section & ".YSUtil_FlushMemoryOutLook")
                Else
                    WriteToLog(m_section, "YSUtil_FlushMemoryOutlook", "Outlook memory used: " & megabytesBefore & "MB")
                End If
            Next

        Catch ex As Exception
            Dim msg As String
            msg = "Error occurred freeing memory. Reason: " & ex.Message
            YSUtil_MsgBox(msg,, m_section & ".YSUtil_FlushMemoryOutlook")
        End Try
        If result = True Or forceIt Then
            ' Collects every generation of this application's own heap, separate from the process
            ' that was trimmed.
            GC.Collect(GC.MaxGeneration)
        End If
        Return result
    End Function


    ''' <summary>
    ''' Windows API declarations used by this class. The ANSI entry points with VBByRefStr marshal
    ''' VB strings as writable buffers that the native call can fill.
    ''' </summary>
    Friend NotInheritable Class SafeNativeMethods
        <DllImport("kernel32", ExactSpelling:=True, EntryPoint:="GetTickCount", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
        Friend Shared Function GetTickCount() As Integer
        End Function

        <DllImport("user32", ExactSpelling:=True, EntryPoint:="GetWindowThreadProcessId", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
        Friend Shared Function GetWindowThreadProcessId(ByVal Hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
        End Function

        <DllImport("kernel32", ExactSpelling:=True, EntryPoint:="OpenProcess", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
        Friend Shared Function OpenProcess(ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As IntPtr
        End Function

        <DllImport("kernel32", ExactSpelling:=True, EntryPoint:="GetExitCodeProcess", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
        Friend Shared Function GetExitCodeProcess(ByVal hProcess As IntPtr, ByRef lpExitCode As UInteger) As Boolean
        End Function

        <DllImport("kernel32", ExactSpelling:=True, EntryPoint:="TerminateProcess", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
        Friend Shared Function TerminateProcess(ByVal hProcess As IntPtr, ByVal uExitCode As UInteger) As Boolean
        End Function

        <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, EntryPoint:="GetTopWindow", SetLastError:=True)>
        Friend Shared Function GetTopWindow(ByVal Hwnd As IntPtr) As IntPtr
        End Function

        <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, EntryPoint:="GetWindow", SetLastError:=True)>
        Friend Shared Function GetNextWindow(ByVal Hwnd As IntPtr, ByVal wFlag As Integer) As IntPtr
        End Function

        <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, EntryPoint:="GetWindowTextLengthA", SetLastError:=True)>
        Friend Shared Function GetWindowTextLength(ByVal Hwnd As Integer) As IntPtr
        End Function

        <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, EntryPoint:="GetWindowTextA", SetLastError:=True)>
        Friend Shared Function GetWindowText(ByVal Hwnd As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String, ByVal cch As Integer) As IntPtr
        End Function

        <DllImport("kernel32", CharSet:=CharSet.Ansi, ExactSpelling:=True, EntryPoint:="GetLongPathNameA", SetLastError:=True)>
        Friend Shared Function GetLongPathName(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszShortPath As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszLongPath As String, ByVal cchBuffer As Integer) As Integer
        End Function

        <DllImport("shell32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, EntryPoint:="ShellExecuteA", SetLastError:=True)>
        Friend Shared Function ShellExecute(ByVal hWnd As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpOperation As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFile As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpParameters As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDirectory As String, ByVal nShowCmd As Integer) As Integer
        End Function

        <DllImport("winspool.drv", CharSet:=CharSet.Ansi, ExactSpelling:=True, EntryPoint:="GetDefaultPrinterA", SetLastError:=True)>
        Friend Shared Function GetDefaultPrinter(ByVal szPrinter As StringBuilder, ByRef bufferSize As Integer) As Boolean
        End Function

        <DllImport("winspool.drv", CharSet:=CharSet.Ansi, ExactSpelling:=True, EntryPoint:="SetDefaultPrinterA", SetLastError:=True)>
        Friend Shared Function SetDefaultPrinter(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef szPrinter As String) As Boolean
        End Function

        ''' <summary>
        ''' Takes IntPtr sizes so that -1 can be passed, which the API treats as a request to trim
        ''' the working set.
        ''' </summary>
        <DllImport("kernel32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, EntryPoint:="SetProcessWorkingSetSize", SetLastError:=True)>
        Friend Shared Function SetProcessWorkingSetSize(ByVal process As IntPtr, ByVal minimumWorkingSetSize As IntPtr, ByVal maximumWorkingSetSize As IntPtr) As Int32
        End Function

    End Class

End Class
