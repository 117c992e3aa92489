' Keeps a most-recently-used list of CFolder entries and stores it as XML, by default in
' MRUFolderCacheList.xml under the app data folder. Load reads the file, and ReadSettingsFromXML
' appends one entry for each filled slot. AddToFront puts new names at the head, and Save numbers
' the entries and passes the text to WriteToXMLFile. Load adds to whatever the list already holds,
' so loading twice on one instance doubles the entries. Errors are shown with YSUtil_MsgBox and
' come back as False rather than being raised.
Option Strict Off
Option Explicit On

Public Class CFolders

#Region " Class Variables "
    ''' <summary>
    ''' Index 0 is the front that AddToFront inserts at and becomes slot 1 on save. Nothing caps the
    ''' list's length.
    ''' </summary>
    Private m_mruList As System.Collections.ObjectModel.Collection(Of Object)
#End Region

#Region " Lifetime "
    Private Sub Class_Initialize_Renamed()
        m_mruList = New System.Collections.ObjectModel.Collection(Of Object)
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        m_mruList = Nothing
    End Sub
#End Region

#Region " Methods "

    Public Function Load(Optional ByVal mruFilePath As String = "") As Boolean
        On Error GoTo ErrHandler

        Dim pathname As String
        Dim configSettingsXML As String
        Dim result As Boolean = False
        Dim textReader As System.IO.StreamReader

        ' An empty argument falls back to the same default file Save uses, so the two pair up when
        ' no path is given.
        If mruFilePath = NULL_STRING Then
            pathname = GetAppDataFolder() & "MRUFolderCacheList.xml"
        Else
            pathname = mruFilePath
        End If
        If pathname <> NULL_STRING Then
            Call WriteToLog("CFolders.Load", "Fetching file from " & pathname)
            ' A missing file is not an error: the list is left as it was and Load returns False.
            If System.IO.File.Exists(pathname) Then
                textReader = New System.IO.StreamReader(pathname)
                configSettingsXML = textReader.ReadToEnd()
                ' ReadSettingsFromXML handles its own parse errors and returns False, so the
                ' reader is still closed on that path.
                result = ReadSettingsFromXML(configSettingsXML)
                Call WriteToLog("CFolders.Load", "Read settings successfully: " & result)
                textReader.Close()
                textReader.Dispose()
                textReader = Nothing
            End If
        End If
        Load = result

        Exit Function

ErrHandler:
        Dim msg As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, m_section & ".cmdRestore_Click")

    End Function

    ''' <summary>
    ''' Reads slots 1 to 15. Only a slot with a FolderName element adds a CFolder, so a parse adds
    ''' as many entries as were saved, up to 15. Slots above 15 are never read.
    ''' </summary>
    Private Function ReadSettingsFromXML(ByVal theXMLString As String) As Boolean
        On Error GoTo ErrHandler

        Dim configDoc As System.Xml.XmlDocument = Nothing
        Dim anElementList As System.Xml.XmlNodeList
        Dim anEntry As CFolder
        Dim slot As Int32

        ReadSettingsFromXML = False

        configDoc = New System.Xml.XmlDocument
        ' Malformed XML throws here, before anything is added, so a bad file leaves the list
        ' unchanged.
        configDoc.LoadXml(theXMLString)
        For slot = 1 To 15
            ' A fresh CFolder for each slot keeps one slot's ids off the next slot's entry.
            anEntry = New CFolder

            'Get the value
            anElementList = configDoc.GetElementsByTagName("FolderName" & slot)
            If Not anElementList Is Nothing Then
                If anElementList.Count > 0 Then
                    ' Only the first element with each tag is used. InnerText has already undone
                    ' XMLEncode, so the name and the ids are taken as read.
                    anEntry.Name = anElementList.Item(0).InnerText
                    ' The entry is added before its ids are read. The list holds this same object,
                    ' so the EntryId and StoreId set below still show up in it. Ids in a slot with
                    ' no FolderName go onto an entry that is never added.
                    m_mruList.Add(anEntry)
                    Call WriteToLog("ReadSettingsFromXML", "FolderName" & slot & ": " & anEntry.Name)
                End If
            End If
            anElementList = Nothing

            'Get the value
            anElementList = configDoc.GetElementsByTagName("FolderEntryId" & slot)
            If Not anElementList Is Nothing Then
                If anElementList.Count > 0 Then
                    anEntry.EntryId = anElementList.Item(0).InnerText
                    Call WriteToLog("ReadSettingsFromXML", "FolderEntryId" & slot & ": " & anEntry.EntryId)
                End If
            End If
            anElementList = Nothing

            'Get the value
            anElementList = configDoc.GetElementsByTagName("FolderStoreId" & slot)
            If Not anElementList Is Nothing Then
                If anElementList.Count > 0 Then
                    anEntry.StoreId = anElementList.Item(0).InnerText
                    Call WriteToLog("ReadSettingsFromXML", "FolderStoreId" & slot & ": " & anEntry.StoreId)
                End If
            End If
            anElementList = Nothing

            anEntry = Nothing
        Next slot
        configDoc = Nothing
        ' True means the text parsed, even if no slot was found.
        ReadSettingsFromXML = True

        Exit Function
ErrHandler:
        Dim msg As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, , m_section & ".CFolders.ReadSettingsFromXML")
        ReadSettingsFromXML = False

    End Function

    Public Function Count() As Int32
        Count = m_mruList.Count()
    End Function

    ''' <summary>
    ''' Index is zero-based. An index at or above Count returns Nothing.
    ''' </summary>
    Public Function Item(ByVal index As Int32) As CFolder
        Item = Nothing
        If m_mruList.Count <= index Then
        Else
            Item = m_mruList.Item(index)
        End If
    End Function

    Public Function AddToFront(ByVal folder As CFolder) As Boolean
        On Error GoTo ErrHandler

        Dim idx As Int32
        Dim anEntry As CFolder
        Dim nameAlreadyThere As Boolean = False

        ' Every entry is compared by Name alone; the ids play no part.
        For idx = m_mruList.Count To 1 Step -1
            anEntry = m_mruList.Item(idx - 1)
            If anEntry.Name = folder.Name Then
                nameAlreadyThere = True
            End If
        Next
        ' A name already present leaves the list and that entry's position unchanged, and the
        ' method still returns True.
        If nameAlreadyThere Then
        Else
            m_mruList.Insert(0, folder)
        End If

        AddToFront = True

        Exit Function
ErrHandler:
        Dim msg As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, , m_section & ".CFolders.AddToFront")
        AddToFront = False

    End Function

    ''' <summary>
    ''' Numbering starts at 1 to match ReadSettingsFromXML. A Nothing entry is skipped but still
    ''' uses its number, and Load skips that gap. Entries past the fifteenth are written but not
    ''' read back.
    ''' </summary>
    Public Function Save(Optional ByVal saveToPath As String = "") As Boolean

        On Error GoTo ErrHandler

        Dim xmlContent As String
        Dim i As Int32
        Dim anEntry As CFolder
        Dim ErrLine As Int32
        Dim pathname As String

        ' ErrLine marks the stage for the error message: 4 while starting the text, 6 while adding
        ' entries, 8 while choosing the path and writing.
        ErrLine = 4
        xmlContent = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf
        xmlContent = xmlContent & "<MRUFolders>" & vbCrLf
        ErrLine = 6
        ' Tags carry a 1-based number, so list index 0 becomes FolderName1, FolderEntryId1 and
        ' FolderStoreId1.
        For i = 1 To m_mruList.Count
            anEntry = m_mruList.Item(i - 1)
            If Not anEntry Is Nothing Then
                ' Only the name is escaped; the ids are written as they are.
                xmlContent = xmlContent & "  " & "<FolderName" & i & ">" & XMLEncode(anEntry.Name) & "</FolderName" & i & ">" & vbCrLf
                xmlContent = xmlContent & "  " & "<FolderEntryId" & i & ">" & anEntry.EntryId & "</FolderEntryId" & i & ">" & vbCrLf
                xmlContent = xmlContent & "  " & "<FolderStoreId" & i & ">" & anEntry.StoreId & "</FolderStoreId" & i & ">" & vbCrLf
            End If
            anEntry = Nothing
        Next
        xmlContent = xmlContent & "</MRUFolders>"
        ErrLine = 8
        If saveToPath = NULL_STRING Then
            pathname = GetAppDataFolder() & "MRUFolderCacheList.xml"
        Else
            pathname = saveToPath
        End If

        ' WriteToXMLFile shows its own failure message. Its result is not checked, so Save returns
        ' True once the text is built.
        Call WriteToXMLFile(xmlContent, pathname)
        Save = True

        Exit Function

ErrHandler:
        Dim msg As String = "Error occurred at line " & ErrLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, m_section & ".CFolders.Save")
        Save = False

    End Function

    Private Function WriteToXMLFile(ByVal xmlContent As String, Optional ByVal saveToPath As String = "") As Boolean

        On Error GoTo ErrHandler

        Dim path As String
        Dim pathname As String = saveToPath
        Dim in_append As Boolean
        Dim textWriter As System.IO.StreamWriter

        WriteToXMLFile = False
        ' A missing parent folder is created, so the first save into a new app data folder works.
        If pathname <> "" Then
            path = System.IO.Path.GetDirectoryName(saveToPath)
            If System.IO.Directory.Exists(path) Then
            Else
                System.IO.Directory.CreateDirectory(path)
            End If
        End If
        Call WriteToLog("WriteToXMLFile", "Saving to file " & pathname & ": " & vbCrLf & xmlContent)
        ' Not appending means each save overwrites the whole file with the current list.
        in_append = False
        textWriter = My.Computer.FileSystem.OpenTextFileWriter(pathname, in_append)
        textWriter.Write(xmlContent)
        textWriter.Flush()
        textWriter.Close()
        textWriter.Dispose()
        textWriter = Nothing
        WriteToXMLFile = True

        Exit Function

ErrHandler:
        Dim msg As String = "Warning: Could not write to file '" & pathname & "'.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, m_section & ".WriteToXMLFile")
        ' Clearing Err keeps the failure from reaching the caller, which gets False instead.
        Err.Clear()
        WriteToXMLFile = False

    End Function

    Private Function XMLEncode(ByVal expression As String) As String

        Dim expr As String

        expr = expression
        ' The ampersand must be replaced first. Otherwise the "&" in "&lt;" and "&gt;" would be
        ' escaped again. For example, "a<b&c" becomes "a&lt;b&amp;c".
        expr = expr.Replace("&", "&amp;")
        expr = expr.Replace("<", "&lt;")
        expr = expr.Replace(">", "&gt;")
        XMLEncode = expr

    End Function

    Private Function XMLDecode(ByVal expression As String) As String

        Dim expr As String

        expr = expression
        expr = expr.Replace("&amp;", "&")
        expr = expr.Replace("&lt;", "<")
        expr = expr.Replace("&gt;", ">")
        XMLDecode = expr

    End Function

    Private Sub WriteToLog(ByVal functionName As String, ByVal msg As String, Optional ByVal forceIt As Boolean = False)
        ' A new CLog is made for each message, and entries go under m_section. CLog's own settings
        ' decide whether anything is written.
        Dim LogFile As New CLog

        Call LogFile.SaveMessage(m_section, functionName, msg, forceIt)
        LogFile = Nothing
    End Sub

#End Region

End Class
