' Appends tab-separated lines (time, module, title, message) to a log file and cuts the file back
' when it grows large. SaveMessage checks the LogFileWanted setting and writes under a named
' mutex, so separate processes do not interleave lines. Truncate keeps only the tail of the file.
' Both take the path from the LogFilePathName setting, which defaults to ElnetoSoftwareLog.txt in
' the app data folder.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Threading

<ProgId("CLog_NET.CLog")> Public Class CLog

    Public Sub SaveMessage(ByRef moduleName As String, ByRef title As String, ByRef message As String, Optional ByRef forceIt As Boolean = False)
        On Error GoTo ErrHandler

        Dim logWriter As System.IO.StreamWriter
        Dim logFilePathname As String
        Dim logFileName As String
        Dim setting As Int32
        Dim msg As String
        Dim mut As Mutex

        ' The default of 0 writes only when forceIt is True. A positive value writes every time,
        ' and a negative value never writes, even when forced. A non-numeric value fails the
        ' conversion, and nothing is written.
        setting = CType(GetSetting(GetAppTitle(), m_section, "LogFileWanted", "0"), Int32)
        If setting <> 0 Or forceIt Then
            If setting < 0 Then
                'This means do not write to the log file
                Exit Sub
            End If
            logFileName = "ElnetoSoftwareLog.txt"
            logFilePathname = GetSetting(GetAppTitle(), m_section, "LogFilePathName", GetAppDataFolder() & logFileName)
            msg = Now() & ControlChars.Tab & moduleName & ControlChars.Tab & title & ControlChars.Tab & message
            ' A named mutex is shared by every process that opens the same name, so writers take
            ' turns on the file.
            mut = New Mutex(False, "D432EAFA-2C3C-4DDE-8807-DEBDFB152E3E")
            mut.WaitOne()
            If My.Computer.FileSystem.FileExists(logFilePathname) Then
                logWriter = New System.IO.StreamWriter(logFilePathname, True)
            Else
                logWriter = New System.IO.StreamWriter(logFilePathname, False)
            End If
            logWriter.WriteLine(msg)
            logWriter.Flush()
            logWriter.Close()
            logWriter.Dispose()
            logWriter = Nothing
            mut.ReleaseMutex()
            mut.Dispose()
            mut = Nothing

        End If

        Exit Sub
ErrHandler:
        Err.Clear()
        'Couldn't open the file for writing.  Do nothing.  The important thing here is not to generate an error.
        ' The writer and the mutex taken above are still let go, and no error leaves here either.
        On Error GoTo -1
        On Error Resume Next
        If Not logWriter Is Nothing Then logWriter.Dispose()
        If Not mut Is Nothing Then mut.ReleaseMutex() : mut.Dispose()

    End Sub

    Public Function Truncate(Optional ByRef toFileLength As Int32 = -1) As Boolean
        On Error GoTo ErrHandler

        Dim pathname As String
        Dim logFileName As String
        Dim infile As System.IO.StreamReader
        Dim logText As String
        Dim result As Boolean = False
        Dim fileLength As Int64
        Dim keptLength As Int64
        Dim textLength As Int64
        Dim idx As Int32

        logFileName = "ElnetoSoftwareLog.txt"
        pathname = GetSetting(GetAppTitle(), m_section, "LogFilePathName", GetAppDataFolder() & logFileName)

        Dim fInfo As New System.IO.FileInfo(pathname)

        fileLength = fInfo.Length
        ' Above 2,097,152 bytes, the file is cut to about its last 512,000 characters.
        If fileLength > 2097152 Then
            'Truncate from the top
            keptLength = 512000
            infile = New System.IO.StreamReader(pathname)
            logText = infile.ReadToEnd()
            infile.Close()
            infile.Dispose()
            infile = Nothing

            textLength = logText.Length
            ' Example: with 3,000,000 characters, the search starts at 2,488,000. The cut falls
            ' just after the next LF, so the kept text begins on a whole line and is at most
            ' 512,000 characters.
            idx = CInt(textLength - keptLength)
            ' A line ends in LF or CRLF, so the next LF ends the line either way.
            idx = logText.IndexOf(vbLf, idx)
            ' With no LF after that point, the file is left as it is.
            If idx > 0 Then
                idx = idx + Len(vbLf)
                logText = logText.Substring(idx, CInt(textLength - idx))
                Dim outfile As New System.IO.StreamWriter(pathname)
                outfile.Write(logText)
                outfile.Close()
                outfile.Dispose()
                outfile = Nothing
            End If
        End If

        ' True is also returned when the file was small enough. An error, such as a missing file,
        ' returns False.
        Truncate = True

        Exit Function

ErrHandler:
        Err.Clear()
        Truncate = result

    End Function

End Class
