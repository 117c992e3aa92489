Option Strict Off
Option Explicit On

''' <summary>
''' The globals the library shares: the application title and section that YSUtil_Initialize
''' sets, the standard folders, the message box and the log.
''' </summary>
Public Module Globals_Renamed
    Public Const NULL_STRING As String = ""

    Public m_section As String = "ElnetoSoftware"
    Private m_appTitle As String = "ElnetoSoftware"

    Public Function GetAppTitle() As String
        Return m_appTitle
    End Function

    Public Sub SetAppTitle(ByVal appTitle As String)
        m_appTitle = appTitle
    End Sub

    Public Sub YSUtil_MsgBox(ByVal msgPrompt As String, Optional ByVal msgButtons As MsgBoxResult = CType(0, MsgBoxResult), Optional ByVal msgTitle As String = "")
        MsgBox(msgPrompt, CType(msgButtons, MsgBoxStyle), msgTitle)
    End Sub

    Public Sub WriteToLog(ByVal moduleName As String, ByVal title As String, ByVal message As String)
        Dim logObject As New CLog()
        logObject.SaveMessage(moduleName, title, message)
        logObject = Nothing
    End Sub

    Public Function GetAppDataFolder(Optional ByVal RawPathOnly As Boolean = False) As String
        Return MakeFolder(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), RawPathOnly)
    End Function

    Public Function GetUserTempFolder(Optional ByVal RawPathOnly As Boolean = False) As String
        Return MakeFolder(System.IO.Path.GetTempPath(), RawPathOnly)
    End Function

    Public Function GetUserDefaultFolder(Optional ByVal RawPathOnly As Boolean = False) As String
        Return MakeFolder(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), RawPathOnly)
    End Function

    ''' <summary>
    ''' Returns fileName, or the first of name-1.ext, name-2.ext ... that does not exist yet.
    ''' </summary>
    Public Function GetUniqueFileName(ByVal fileName As String) As String
        Dim baseName As String = System.IO.Path.ChangeExtension(fileName, Nothing)
        Dim extension As String = System.IO.Path.GetExtension(fileName)
        Dim i As Integer = 0
        Dim result As String = fileName
        Do While System.IO.File.Exists(result)
            i = i + 1
            result = baseName & "-" & CStr(i) & extension
        Loop
        Return result
    End Function

    ' The folder of the application title under root, ending in a separator; RawPathOnly leaves it uncreated.
    Private Function MakeFolder(ByVal root As String, ByVal RawPathOnly As Boolean) As String
        Dim folder As String = System.IO.Path.Combine(root, GetAppTitle()) & System.IO.Path.DirectorySeparatorChar
        If Not RawPathOnly Then System.IO.Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module
