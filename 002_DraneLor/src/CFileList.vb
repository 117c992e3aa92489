' Lists the names of the visible files in one folder. Setting FolderName adds a separator if
' needed. ProcessFolder then clears the list and refills it with the files that match
' FileNameMask, skipping directory, hidden and system entries. Callers read the result through
' FileCount and FileName. The mask is read only during that refill, so FileNameMask must be set
' before FolderName to take effect.
Option Strict Off
Option Explicit On

Public Class CFileList

#Region " Class Variables "
    Private m_fileList As System.Collections.ObjectModel.Collection(Of Object)
    Private m_path As String
    Private m_fileNameMask As String

#End Region

#Region " Lifetime "

    Private Sub Class_Initialize_Renamed()
        m_fileList = New System.Collections.ObjectModel.Collection(Of Object)
        ' With "*.*" as the default, a folder set before any mask lists every file.
        m_fileNameMask = "*.*"
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()
        m_fileList = Nothing

    End Sub

#End Region

#Region " Properties "

    Public Property FolderName() As String
        Get
            FolderName = m_path
        End Get
        Set(ByVal Value As String)
            Dim rightChar As String
            Dim path As String

            rightChar = Right(Value, 1)
            ' Both "C:\Data" and "C:\Data\" end up as "C:\Data\".
            If rightChar = System.IO.Path.DirectorySeparatorChar Then
                path = Value
            Else
                path = Value & System.IO.Path.DirectorySeparatorChar
            End If
            Call ProcessFolder(path)
            ' The path is stored after listing. ProcessFolder reports its own errors instead of
            ' raising them, so the new path is kept even when listing fails.
            m_path = path
        End Set
    End Property

    Public Property FileNameMask() As String
        Get
            FileNameMask = m_fileNameMask
        End Get
        Set(ByVal Value As String)
            m_fileNameMask = Value
        End Set
    End Property

#End Region

#Region " Functions "

    Private Sub ProcessFolder(ByRef FolderName As String)
        On Error GoTo ErrHandler

        Dim folderInfo As New System.IO.DirectoryInfo(FolderName)
        Dim files() As System.IO.FileInfo
        Dim fileInfo As System.IO.FileInfo
        Dim attributes As Int32

        ' Clearing first means names from a previous folder never mix in. An error part-way
        ' through leaves only the names added so far.
        m_fileList.Clear()
        files = folderInfo.GetFiles(m_fileNameMask)
        For Each fileInfo In files
            attributes = fileInfo.Attributes
            ' Attributes are bit flags, so each test masks one bit. A file with any of the three
            ' set is left out.
            If ((attributes And System.IO.FileAttributes.Directory) <> 0) Or ((attributes And System.IO.FileAttributes.Hidden) <> 0) Or _
               ((attributes And System.IO.FileAttributes.System) <> 0) Then
                'This "file" is really a directory (folder), or hidden, or a system file; ignore it
                GoTo NextFile
            End If
            m_fileList.Add(fileInfo.Name)
NextFile:
        Next

        Exit Sub
ErrHandler:
        Dim msg As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, , "FileList.ProcessFolder")
    End Sub

    Public Function FileCount() As Int32
        FileCount = m_fileList.Count()
    End Function

    ''' <summary>
    ''' Index is zero-based, as in the underlying collection. An index at or above FileCount
    ''' returns NULL_STRING.
    ''' </summary>
    Public Function FileName(ByRef index As Int32) As String
        FileName = NULL_STRING
        If m_fileList.Count <= index Then
        Else
            FileName = m_fileList.Item(index)
        End If
    End Function

#End Region

End Class
