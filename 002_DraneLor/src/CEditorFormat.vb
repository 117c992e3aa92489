Imports Microsoft.Office.Interop

''' <summary>
''' Decides whether an Outlook item is composed as "HTML", "TEXT" or "RTF". GetEditorFormat reads
''' the item's BodyFormat and, when that gives no known format, calls GetEditorType, which asks an
''' inspector for its editor type. GetEditorFormatRDO maps a Redemption message's numeric BodyFormat
''' instead. m_insp holds the inspector between calls: GetEditorType closes any leftover one before
''' taking another, and m_insp_Close clears it when Outlook closes it.
''' </summary>
<System.Runtime.InteropServices.ProgIdAttribute("CEditorFormat_NET.CEditorFormat")> _
Public Class CEditorFormat

    Private WithEvents m_insp As Outlook.Inspector

    Public Function GetEditorFormat(ByRef olMailItem As Object) As String
        On Error GoTo HandleErrors

        Dim sFormat As String
        Dim err_description As String
        Dim olBodyFormat As Integer
        Dim thismethod As String = "GetEditorFormat"
        Dim lineNumber As Integer = 2

        lineNumber = 3
        sFormat = "RTF"
        lineNumber = 4
        Dim msg As String = "TypeName(Item): " & TypeName(olMailItem)
        Dim olClass As Outlook.OlObjectClass = olMailItem.Class
        WriteToLog(thismethod, msg)
        msg = "Class: " & olClass
        WriteToLog(thismethod, msg)
        ' Only these four type names have their body format read; any other item returns the
        ' initial "RTF".
        If CYSUtil.OutlookTypeName(olMailItem) = "MailItem" Or CYSUtil.OutlookTypeName(olMailItem) = "PostItem" _
                Or CYSUtil.OutlookTypeName(olMailItem) = "SafeMailItem" Or CYSUtil.OutlookTypeName(olMailItem) = "SafePostItem" Then

            lineNumber = 5
            sFormat = "HTML"
            msg = "Obtaining .BodyFormat"
            WriteToLog(thismethod, msg)
            olBodyFormat = olMailItem.BodyFormat
            msg = "Using Outlook 2007 or better.  BodyFormat: " _
                & olBodyFormat
            WriteToLog(thismethod, msg)
            lineNumber = 6
            ' The three known formats map directly, and any other value, such as
            ' olFormatUnspecified, is resolved by GetEditorType.
            If olBodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
                sFormat = "HTML"
            ElseIf olBodyFormat = Outlook.OlBodyFormat.olFormatPlain Then
                sFormat = "TEXT"
            ElseIf olBodyFormat = Outlook.OlBodyFormat.olFormatRichText Then
                sFormat = "RTF"
            Else
                'olFormatUnspecified
                sFormat = GetEditorType(olMailItem)
            End If
        End If

        msg = "Email Format: " & sFormat
        WriteToLog(thismethod, msg)
        GetEditorFormat = sFormat
        Exit Function

HandleErrors:
        ' Reports the last progress marker reached and returns sFormat as it stood, e.g. "RTF" if
        ' the failure came before the type check passed.
        err_description = "Error occurred.  Last Line Number: " & lineNumber & ";  Reason: " & Err.Description

        YSUtil_MsgBox(err_description, 0, m_section & ".GetEditorFormat")
        GetEditorFormat = sFormat

    End Function

    Private Function GetEditorType(ByRef olMailItem As Object) As String
        'Use m_insp object.
        On Error GoTo HandleErrors

        Dim sFormat As String
        Dim olApp As Outlook.Application
        Dim bClose As Boolean
        Dim msg As String = "GetEditorFormat"
        Dim title As String
        Dim lineNumber As Integer = 2

        sFormat = "RTF"
        lineNumber = 4
        ' This overwrites the "RTF" above, so "TEXT" is returned when no inspector is found or its
        ' editor type matches none of the three checks.
        sFormat = "TEXT"
        bClose = False

        lineNumber = 6
        ' An inspector still held from an earlier call is closed without saving before a new one
        ' is taken.
        If Not m_insp Is Nothing Then
            CType(m_insp, Outlook._Inspector).Close(Outlook.OlInspectorClose.olDiscard)
            m_insp = Nothing
        End If

        lineNumber = 8
        ' MapInspector is saved as False before the lookup and True after it, so it stays False if
        ' getting the inspector raises an error.
        SaveSetting(GetAppTitle(), m_section, "MapInspector", False)

        olApp = olMailItem.Application

        ' An active inspector is used as it is and left open; only one opened here through
        ' GetInspector is marked for closing by bClose.
        m_insp = olApp.ActiveInspector()
        olApp = Nothing

        If m_insp Is Nothing Then

            lineNumber = 9
            title = "GetEditorFormat"
            msg = "Opening mailitem inspector"
            WriteToLog(title, msg)
            m_insp = olMailItem.GetInspector
            bClose = True
        Else
            title = "GetEditorFormat"
            msg = "Opening active inspector"
            WriteToLog(title, msg)
        End If
        SaveSetting(GetAppTitle(), m_section, "MapInspector", True)


        lineNumber = 10

        If Not m_insp Is Nothing Then

            title = "GetEditorFormat"
            msg = "Getting inspector type"
            WriteToLog(title, msg)
            lineNumber = 12
            If m_insp.EditorType = Outlook.OlEditorType.olEditorRTF Then
                sFormat = "RTF"
            End If
            If m_insp.EditorType = Outlook.OlEditorType.olEditorText Then
                sFormat = "TEXT"
            End If
            If m_insp.EditorType = Outlook.OlEditorType.olEditorHTML Then
                sFormat = "HTML"
            End If

            lineNumber = 14

            If bClose = True Then
                title = "GetEditorFormat"
                msg = "Closing inspector"
                WriteToLog(title, msg)
                ' olDiscard drops any changes in that window, and DoEvents then processes pending
                ' messages before the reference is released.
                CType(m_insp, Outlook._Inspector).Close(Outlook.OlInspectorClose.olDiscard)
                System.Windows.Forms.Application.DoEvents()
            End If
            m_insp = Nothing
        Else
            title = "GetEditorFormat"
            msg = "No inspector found"
            WriteToLog(title, msg)
        End If

        lineNumber = 16
        title = "GetEditorFormat"
        msg = "Editor Type: " & sFormat
        WriteToLog(title, msg)
        GetEditorType = sFormat
        Exit Function

HandleErrors:
        ' Errors here are only logged and cleared, and the format found so far goes back to
        ' GetEditorFormat.
        title = "GetEditorFormat"
        msg = "Error: " & Err.Description
        WriteToLog(title, msg)
        Err.Clear()
        GetEditorType = sFormat

    End Function

    Public Function GetEditorFormatRDO(ByRef myRDOMail As Redemption.RDOMail) As String
        On Error GoTo HandleErrors

        Dim sFormat As String
        Dim olBodyFormat As String
        Dim lineNumber As Integer = 2

        olBodyFormat = myRDOMail.BodyFormat
        sFormat = "HTML"

        ' 1 gives "TEXT", 2 "HTML" and 3 "RTF"; any other value keeps the default "HTML".
        Select Case olBodyFormat
            Case 1
                sFormat = "TEXT"
            Case 2
                sFormat = "HTML"
            Case 3
                sFormat = "RTF"
        End Select

        lineNumber = 4
        Dim title As String = "GetEditorFormat"
        Dim msg As String = "Email Format: " & sFormat
        WriteToLog(title, msg)
        GetEditorFormatRDO = sFormat
        Exit Function

HandleErrors:
        msg = "Error occurred.  Last Line Number: " & lineNumber & ";  Reason: " & Err.Description

        YSUtil_MsgBox(msg, 0, m_section & ".GetEditorFormatRDO")
        GetEditorFormatRDO = sFormat

    End Function

    ''' <summary>
    ''' Drops the reference when Outlook closes the held inspector, so GetEditorType does not close
    ''' it a second time.
    ''' </summary>
    Private Sub m_insp_Close() Handles m_insp.Close
        Dim title As String = "m_insp_close"
        Dim msg As String = "Clearing insp"

        WriteToLog(title, msg)
        m_insp = Nothing
    End Sub

    Private Sub WriteToLog(ByRef title As String, ByRef msg As String)
        Dim logObject As New CLog()
        logObject.SaveMessage("EditorFormat", title, msg, False)
        logObject = Nothing
    End Sub

End Class
