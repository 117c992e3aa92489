Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Word = Microsoft.Office.Interop.Word

Partial Public Class CInspectorText

    ''' <summary>
    ''' Returns True once the text is typed; any failure shows a message naming the step reached and
    ''' returns False.
    ''' </summary>
    Public Function InsertTextAtCurrentPosition(ByRef insp As Outlook.Inspector, ByVal textToInsert As String) As Boolean
        Dim wdDoc As Word.Document
        Dim errLine As Int32

        On Error GoTo ErrHandler

        ' errLine marks steps, not source lines: 2 means reading the Word editor failed, 4 means
        ' typing failed.
        errLine = 2
        wdDoc = CType(insp.WordEditor, Word.Document)
        errLine = 4
        ' The caret of the compose window is the Word selection; typing there leaves it after the text.
        wdDoc.Application.Selection.TypeText(textToInsert)

        InsertTextAtCurrentPosition = True
        wdDoc = Nothing
        Exit Function
' Errors from either step are shown to the user in a message box rather than written to the log.
ErrHandler:
        Dim msg As String = "Error occurred at line " & errLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "CInspectorText.InsertTextAtCurrentPosition(Inspector)")
        InsertTextAtCurrentPosition = False

    End Function

End Class
