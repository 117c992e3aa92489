' Shows a folder browser rooted at the desktop and returns the folder the user picks. It returns
' NULL_STRING when the dialog is cancelled or fails, and a failure is also shown in a message box.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms

Module ChooseFolder

    Public Function Display(ByRef hWnd As Int32, Optional ByRef title As String = "", Optional ByRef FoldersOnly As Boolean = False, _
                            Optional ByVal startInFolder As String = "") As String

        On Error GoTo ErrHandler

        Dim result As String = NULL_STRING
        Dim browser As FolderBrowserDialog = New FolderBrowserDialog

        browser.Description = title

        browser.RootFolder = Environment.SpecialFolder.Desktop

        ' The dialog opens at startInFolder only when that folder exists; otherwise it opens at
        ' the app data folder.
        If startInFolder <> NULL_STRING AndAlso System.IO.Directory.Exists(startInFolder) Then
            browser.SelectedPath = startInFolder
        Else
            browser.SelectedPath = GetAppDataFolder()
        End If
        browser.ShowNewFolderButton = True

        If browser.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            result = browser.SelectedPath
        End If

        Display = result

        Exit Function
ErrHandler:
        Dim msg As String = "Error occurred.  Could not choose folder.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, , "ElnetoSoftware.ChooseFolder")
        Display = result

    End Function

End Module
