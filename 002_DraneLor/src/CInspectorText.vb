' Inserts text into an open Outlook item by editing the Word document behind its inspector. The
' text can go at the start, at the end, or above the first paragraph that begins a quoted header.
' Each placement has an Inspector overload that does the editing, and a MailItem overload that
' fetches the item's inspector, calls it and then saves the item; the header variant's MailItem
' overload does not save. The start and end variants finish by sending keystrokes to move the
' caret, and these reach whichever window has focus. Failures show a message box and return False.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Word = Microsoft.Office.Interop.Word

Partial Public Class CInspectorText

    Public Function InsertTextAtCurrentPosition(ByRef olMailItem As Outlook.MailItem, ByVal textToInsert As String) As Boolean
        Dim olInspector As Outlook.Inspector
        Dim errLine As Int64
        Dim retval As Boolean = False

        On Error GoTo ErrHandler

        errLine = 2
        olInspector = olMailItem.GetInspector
        errLine = 2
        retval = InsertTextAtCurrentPosition(olInspector, textToInsert)
        ' The save runs whatever the insertion returned, so the item is saved even when nothing
        ' was inserted.
        olMailItem.Save()
        olInspector = Nothing

NormalExit:
        InsertTextAtCurrentPosition = retval

        Exit Function

ErrHandler:
        Dim msg As String = "Error occurred at line " & errLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "CInspectorText.InsertTextAtCurrentPosition(mailitem)")
        GoTo NormalExit
    End Function

    Public Function InsertTextAtStart(ByRef insp As Outlook.Inspector, ByVal textToInsert As String) As Boolean
        Dim wdDoc As Word.Document
        Dim errLine As Int64
        Dim start As Word.Range

        On Error GoTo ErrHandler

        errLine = 2
        wdDoc = CType(insp.WordEditor, Word.Document)
        errLine = 4
        ' This is a collapsed range at position 0, so setting its Text puts the new text ahead of
        ' the existing body.
        start = wdDoc.Range(0, 0)
        errLine = 6
        start.Text = textToInsert

        errLine = 9
        ' Ctrl+Home then End leaves the caret at the end of the first line. That is after the
        ' inserted text when the text has no line break.
        System.Windows.Forms.SendKeys.Send("^{HOME}")
        System.Windows.Forms.SendKeys.Send("{END}")

        InsertTextAtStart = True
        start = Nothing
        wdDoc = Nothing
        Exit Function
ErrHandler:
        Dim msg As String = "Error occurred at line " & errLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "CInspectorText.InsertTextAtStart")
        InsertTextAtStart = False

    End Function

    Public Function InsertTextAtStart(ByRef olMailItem As Outlook.MailItem, ByVal textToInsert As String) As Boolean
        Dim olInspector As Outlook.Inspector
        Dim errLine As Int32
        Dim retval As Boolean = False

        On Error GoTo ErrHandler

        errLine = 2
        olInspector = olMailItem.GetInspector
        errLine = 2
        retval = InsertTextAtStart(olInspector, textToInsert)
        olMailItem.Save()
        olInspector = Nothing

NormalExit:
        InsertTextAtStart = retval

        Exit Function

ErrHandler:
        Dim msg As String = "Error occurred at line " & errLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "CInspectorText.InsertTextAtEnd(MailItem)")
        GoTo NormalExit
    End Function

    Public Function InsertTextAtEnd(ByRef insp As Outlook.Inspector, ByVal textToInsert As String) As Boolean
        Dim wdDoc As Word.Document
        Dim errLine As Int32

        On Error GoTo ErrHandler

        errLine = 2
        wdDoc = CType(insp.WordEditor, Word.Document)
        errLine = 4
        ' Content spans the whole body, so InsertAfter appends after its last character.
        wdDoc.Content.InsertAfter(textToInsert)

        errLine = 6
        ' Ctrl+End then End puts the caret at the end of the body, after the new text.
        System.Windows.Forms.SendKeys.Send("^{END}")
        System.Windows.Forms.SendKeys.Send("{END}")

        InsertTextAtEnd = True
        wdDoc = Nothing
        Exit Function
ErrHandler:
        Dim msg As String = "Error occurred at line " & errLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "CInspectorText.InsertTextAtEnd(Inspector)")
        InsertTextAtEnd = False

    End Function

    Public Function InsertTextAtEnd(ByRef olMailItem As Outlook.MailItem, ByVal textToInsert As String) As Boolean
        Dim olInspector As Outlook.Inspector
        Dim errLine As Int32
        Dim retval As Boolean = False

        On Error GoTo ErrHandler

        errLine = 2
        olInspector = olMailItem.GetInspector
        errLine = 2
        retval = InsertTextAtEnd(olInspector, textToInsert)
        olMailItem.Save()
        olInspector = Nothing

NormalExit:
        InsertTextAtEnd = retval

        Exit Function

ErrHandler:
        Dim msg As String = "Error occurred at line " & errLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "CInspectorText.InsertTextAtEnd(MailItem)")
        GoTo NormalExit
    End Function

    Public Function InsertTextBeforeNextEmailHeader(ByRef insp As Outlook.Inspector, ByVal textToInsert As String) As Boolean

        Dim wdDoc As Word.Document
        Dim errLine As Int32
        Dim aParagraph As Word.Range
        Dim msgText As String
        Dim paraIdx As Int32
        Dim aParaIdx As Int32
        Dim headerFound As Boolean

        On Error GoTo ErrHandler

        errLine = 2
        wdDoc = CType(insp.WordEditor, Word.Document)

        errLine = 4
        headerFound = False
        ' Word numbers paragraphs from 1. The loop stops at the first header it finds, so later
        ' headers are never touched.
        For paraIdx = 1 To wdDoc.Paragraphs.Count
            aParagraph = wdDoc.Paragraphs(paraIdx).Range
            msgText = aParagraph.Text
            ' Only a paragraph beginning with "From:" or "-----Original Message" counts as a
            ' header, and the match is case-sensitive.
            If msgText.StartsWith("From:") Or msgText.StartsWith("-----Original Message") Then
                ' Example: a header in paragraph 5 puts the text after paragraph 3. Each
                ' InsertParagraphAfter and InsertAfter widens aParagraph over what it added, so
                ' the blank paragraphs, the text and the final break follow one another in order.
                If paraIdx > 2 Then
                    'Insert the text two paragraphs before the header
                    aParaIdx = paraIdx - 2
                    aParagraph = wdDoc.Paragraphs(aParaIdx).Range()
                    Call WriteToLog("InsertTextBeforeNextEmailHeader", "index: " & paraIdx)
                    Call WriteToLog("InsertTextBeforeNextEmailHeader", "text: " & aParagraph.Text)
                    aParagraph.InsertParagraphAfter()
                    aParagraph.InsertParagraphAfter()
                    aParagraph.InsertAfter(textToInsert)
                    aParagraph.InsertParagraphAfter()
                Else
                    'Insert the text at the start
                    aParaIdx = 1
                    aParagraph = wdDoc.Paragraphs(aParaIdx).Range
                    aParagraph.InsertParagraphBefore()
                    aParagraph.InsertParagraphBefore()
                    aParagraph = Nothing
                    aParagraph = wdDoc.Paragraphs(1).Range()
                    Call WriteToLog("InsertTextBeforeNextEmailHeader", "Index: " & paraIdx)
                    Call WriteToLog("InsertTextBeforeNextEmailHeader", "Text: " & aParagraph.Text)
                    aParagraph.Text = textToInsert
                    aParagraph.InsertParagraphAfter()
                End If
                headerFound = True
                aParagraph = Nothing
                Exit For
            End If
            aParagraph = Nothing
        Next

        'If we did not find another header below, insert the text at the end.
        If Not headerFound Then
            ' With no header, the text goes to the end exactly as InsertTextAtEnd places it,
            ' keystrokes included.
            InsertTextBeforeNextEmailHeader = InsertTextAtEnd(insp, textToInsert)
        Else
            InsertTextBeforeNextEmailHeader = True
        End If

        wdDoc = Nothing

        Exit Function
ErrHandler:
        Dim msg As String = "Error occurred at line " & errLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "CInspectorText.InsertTextBeforeNextEmailHeader")
        InsertTextBeforeNextEmailHeader = False

    End Function

    Private Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
        Dim logFile As New CLog

        ' Logs under the fixed module name "DraneLor".
        logFile.SaveMessage("DraneLor", functionName, msg)
        logFile = Nothing

    End Sub

    Public Function InsertTextBeforeNextEmailHeader(ByRef olMailItem As Outlook.MailItem, ByVal textToInsert As String) As Boolean
        Dim olInspector As Outlook.Inspector
        Dim errLine As Int32
        Dim retval As Boolean = False

        On Error GoTo ErrHandler

        errLine = 2
        olInspector = olMailItem.GetInspector
        errLine = 2
        retval = InsertTextBeforeNextEmailHeader(olInspector, textToInsert)
        ' Unlike the other MailItem overloads, this one does not save the item.
        olInspector = Nothing

NormalExit:
        ' Return leaves before ErrHandler, and the handler jumps back here, so retval is returned
        ' either way.
        Return retval

ErrHandler:
        Dim msg As String = "Error occurred at line " & errLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "CInspectorText.InsertTextBeforeNextEmailHeader(MailItem)")
        GoTo NormalExit

    End Function

End Class
