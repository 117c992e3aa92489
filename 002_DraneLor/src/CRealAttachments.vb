' Counts an item's visible attachments and pairs each one with the matching Outlook attachment.
' Count turns the item into a Redemption RDO object, creating the RDO session from Outlook's MAPI
' namespace when none is set. It then fills two lists: the non-hidden RDO attachments, and, for
' items that are not RDO objects, the Outlook attachment found by AddOutlookAttachment through
' normalized file names. Item and OutlookAttachment only read those lists, so Count must run
' first. Errors are reported through YSUtil_MsgBox, using a progress marker and the m_section
' prefix.
Option Explicit On

Public Class CRealAttachments

    ''' <summary>
    ''' Prefix for the section text passed to YSUtil_MsgBox in error reports.
    ''' </summary>
    Private m_section As String
    Private m_olApp As Microsoft.Office.Interop.Outlook.Application
    ''' <summary>
    ''' Created by Count from Outlook's MAPI namespace when not set, then kept for later calls.
    ''' </summary>
    Private m_rdoSession As Redemption.RDOSession

    ''' <summary>
    ''' Filled by Count with the non-hidden RDO attachments, zero-based, in attachment order.
    ''' </summary>
    Private m_listOfRealAttachments As System.Collections.ObjectModel.Collection(Of Object)
    ''' <summary>
    ''' Holds the Outlook attachments matched to the entries above, or Nothing. It stays empty when
    ''' Count was given an RDO item.
    ''' </summary>
    Private m_listOfRealOutlookAttachments As System.Collections.ObjectModel.Collection(Of Object)

    Public Property olApp() As Microsoft.Office.Interop.Outlook.Application
        Get
            olApp = m_olApp
        End Get
        Set(ByVal vNewValue As Microsoft.Office.Interop.Outlook.Application)
            m_olApp = vNewValue
        End Set
    End Property

    Public Property Section() As String
        Get
            Section = m_section
        End Get
        Set(ByVal vNewValue As String)
            m_section = vNewValue
        End Set
    End Property

    Public Property RDOSession() As Redemption.RDOSession
        Get
            RDOSession = m_rdoSession
        End Get
        Set(ByVal vNewValue As Redemption.RDOSession)
            m_rdoSession = vNewValue
        End Set
    End Property

    Public Function Count(ByVal olItem As Object) As Integer
        On Error GoTo ErrorHandler

        Dim myNameSpace As Microsoft.Office.Interop.Outlook.NameSpace
        Dim myRDOParent As Object
        Dim myRDOAttachments As Redemption.RDOAttachments
        Dim myRDOAttachment As Redemption.RDOAttachment

        Dim nCount, i As Integer
        ' errorLine is a progress marker shown by the error handler, so a failure can be placed
        ' between the numbered steps.
        Dim errorLine As Integer = 2
        Dim olItemType As String
        Dim errorString As String
        Dim myMsgBoxResult As MsgBoxResult
        Dim sectionName As String

        ' Without an Outlook application nothing can be converted. The call returns 0 (nCount's
        ' default) and leaves the lists from an earlier call as they were.
        If m_olApp Is Nothing Then
            errorString = "Error occurred: Outlook application object not set"
            myMsgBoxResult = 0
            sectionName = ""
            YSUtil_MsgBox(errorString, myMsgBoxResult, sectionName)
            Count = nCount
            Exit Function
        End If

        errorLine = 4

        olItemType = TypeName(olItem)
        sectionName = "CRealAttachments"
        errorString = "Count"
        WriteToLog(sectionName, errorString, "TypeName: " & olItemType)

        ' When we redemption save an item, it is already a RDO item
        ' and assume the ability to cast it off as an RDO object
        If olItemType.StartsWith("RDO") Then
            myRDOParent = olItem
        Else
            ' Handing Outlook's MAPIOBJECT to the new session joins it to Outlook's logon, which
            ' GetRDOObjectFromOutlookObject needs to resolve the item.
            If m_rdoSession Is Nothing Then
                myNameSpace = m_olApp.GetNamespace("MAPI")
                m_rdoSession = TryCast(CreateObject("SSOutlook.SSRDOSession"), Redemption.RDOSession)
                m_rdoSession.MAPIOBJECT = myNameSpace.MAPIOBJECT
            End If
            errorLine = 6
            myRDOParent = m_rdoSession.GetRDOObjectFromOutlookObject(olItem)
        End If

        errorLine = 8
        nCount = 0
        ' Both lists are rebuilt on every call, so indexes taken from an earlier call no longer
        ' apply.
        m_listOfRealAttachments = New System.Collections.ObjectModel.Collection(Of Object)
        m_listOfRealOutlookAttachments = New System.Collections.ObjectModel.Collection(Of Object)

        If Not myRDOParent Is Nothing Then
            errorLine = 10
            myRDOAttachments = TryCast(myRDOParent.Attachments, Redemption.RDOAttachments)
            ' The attachment collection is walked from 1 to Count. With no attachments the body
            ' never runs, and the result is 0.
            For i = 1 To myRDOAttachments.Count
                errorLine = 12
                myRDOAttachment = myRDOAttachments(i)
                ' Hidden attachments get no entry in either list and are not counted. With three
                ' attachments and one hidden, Count returns 2, and the indexes are 0 and 1.
                If myRDOAttachment.Hidden = True Then GoTo skip
                nCount = nCount + 1
                m_listOfRealAttachments.Add(myRDOAttachment)
                WriteToLog("CRealAttachments", "Count", "RDOAttachment " & i & ": ")
                WriteToLog("CRealAttachments", "Count", "RDOAttachment.FileName: " & myRDOAttachment.FileName)
                WriteToLog("CRealAttachments", "Count", "RDOAttachment.Type: " & myRDOAttachment.Type.ToString)

                ' Each visible attachment adds its Outlook match, or Nothing where there is none,
                ' so the two lists stay index-aligned.
                If olItemType.StartsWith("RDO") Then
                    Continue For
                ElseIf olItemType.StartsWith("Safe") Then
                    ' For a type name starting with Safe, the object returned by its Item property
                    ' is searched instead.
                    Dim olItemReplacement As Object = olItem.Item
                    If Not AddOutlookAttachment(olItemReplacement, myRDOAttachment) Then m_listOfRealOutlookAttachments.Add(Nothing)
                    olItemReplacement = Nothing
                Else
                    If Not AddOutlookAttachment(olItem, myRDOAttachment) Then m_listOfRealOutlookAttachments.Add(Nothing)
                End If
skip:
                myRDOAttachment = Nothing
            Next
        End If

        Count = nCount
        olItemType = Nothing
        myRDOParent = Nothing
        myRDOAttachments = Nothing
        myNameSpace = Nothing
        Exit Function

ErrorHandler:
        ' On error the function returns 0 whatever was counted, and the lists keep the entries
        ' added before the failure.
        errorString = "Error occurred counting the attachments of a " & TypeName(olItem) & " at line " & errorLine & ".  Reason: " & Err.Description
        myMsgBoxResult = MsgBoxResult.Ok
        sectionName = m_section & ".RealAttachments.Count"
        YSUtil_MsgBox(errorString, myMsgBoxResult, sectionName)
        Exit Function

    End Function

    ''' <summary>
    ''' The index is zero-based, from 0 to the value Count returned minus 1.
    ''' </summary>
    Public Function Item(ByVal index As Integer) As Redemption.RDOAttachment
        If m_listOfRealAttachments Is Nothing Then
            YSUtil_MsgBox("Error occurred.  CRealAttachments.Count was not called first.", 0, "")
            Item = Nothing
        Else
            Item = TryCast(m_listOfRealAttachments.Item(index), Redemption.RDOAttachment)
        End If
    End Function

    ''' <summary>
    ''' Takes the same index as Item. Returns Nothing where no Outlook match was recorded.
    ''' </summary>
    Public Function OutlookAttachment(ByVal index As Integer) As Microsoft.Office.Interop.Outlook.Attachment
        If m_listOfRealOutlookAttachments Is Nothing Then
            YSUtil_MsgBox("Error occurred.  CRealAttachments.Count was not called first.", 0, "")
            OutlookAttachment = Nothing
        Else
            OutlookAttachment = TryCast(m_listOfRealOutlookAttachments.Item(index), Microsoft.Office.Interop.Outlook.Attachment)
        End If
    End Function

    ''' <summary>
    ''' Appends the first Outlook attachment whose normalized name matches, or Nothing when none
    ''' does. Returns True even when nothing matched, after a message, and False only after an error.
    ''' </summary>
    Private Function AddOutlookAttachment(ByVal olItem As Object, ByVal myRDOAttachment As Redemption.RDOAttachment) As Boolean
        On Error GoTo ErrorHandler

        Dim errorLine As Integer = 2

        AddOutlookAttachment = False

        Dim myOlAttachments As Microsoft.Office.Interop.Outlook.Attachments = TryCast(olItem.Attachments, Microsoft.Office.Interop.Outlook.Attachments)

        errorLine = 4
        Dim attachmentCount As Integer = myOlAttachments.Count
        Dim i As Integer
        Dim myOlAttachment As Microsoft.Office.Interop.Outlook.Attachment
        Dim fileName As String
        Dim foundAttachment As Boolean = False
        Dim rdoFileName As String = myRDOAttachment.FileName

        ' Replace any underscores with nothing as Outlook will get rid of them on the attachment
        ' and comma's just confuse me!
        rdoFileName = rdoFileName.Replace("_", "")
        rdoFileName = rdoFileName.Replace(",", "")
        ' Both sides get the same normalizing. So "my_file.txt" and "myfile.txt" both reach
        ' YSUtil_MakeValidFileName as "myfile.txt" and compare equal.
        rdoFileName = CYSUtil.YSUtil_MakeValidFileName(rdoFileName)

        WriteToLog("CRealAttachments", "AddOutlookAttachment", "Looking For " & rdoFileName)
        errorLine = 6

        For i = 1 To attachmentCount
            errorLine = 8
            myOlAttachment = myOlAttachments(i)
            errorLine = 9
            ' OLE attachments are named by DisplayName, all others by FileName.
            If myOlAttachment.Type = Microsoft.Office.Interop.Outlook.OlAttachmentType.olOLE Then
                fileName = myOlAttachment.DisplayName
            Else
                fileName = myOlAttachment.FileName
            End If
            '  Remove the underscores and commas from the Outlook attachment as well!
            errorLine = 10
            fileName = fileName.Replace("_", "")
            fileName = fileName.Replace(",", "")
            fileName = CYSUtil.YSUtil_MakeValidFileName(fileName)

            errorLine = 12
            WriteToLog("CRealAttachments", "AddOutlookAttachment", "Checking Outlook attachment: " & fileName)
            errorLine = 16

            ' Check for a match in the filenames
            If myOlAttachment.Type = Microsoft.Office.Interop.Outlook.OlAttachmentType.olOLE Then
                ' For OLE the match is loose: a normalized Outlook name "Doc" matches a normalized
                ' RDO name "Doc1.doc". Other types need the two normalized names to be equal.
                If rdoFileName.Contains(fileName) Then
                    m_listOfRealOutlookAttachments.Add(myOlAttachment)
                    foundAttachment = True
                    ' Leaving on the first match means every call that returns True adds exactly
                    ' one entry, either the match or the Nothing below.
                    Exit For
                End If
            Else
                If fileName = rdoFileName Then
                    m_listOfRealOutlookAttachments.Add(myOlAttachment)
                    foundAttachment = True
                    Exit For
                End If
            End If

            myOlAttachment = Nothing
        Next

        If foundAttachment = False Then
            Dim errorString As String = "Error occurred.  Real RDO attachment indicated but not found in the Outlook attachment list."
            Dim myMsgBoxResult As MsgBoxResult = MsgBoxResult.Ok
            Dim sectionName As String = m_section & ".RealAttachments.AddOutlookAttachment"
            YSUtil_MsgBox(errorString, myMsgBoxResult, sectionName)
            m_listOfRealOutlookAttachments.Add(Nothing)
        End If

        myOlAttachments = Nothing

        AddOutlookAttachment = True
        Exit Function

ErrorHandler:
        ' Four message boxes follow: the error with its marker, the item's type name, the RDO file
        ' name and the RDO type. The two string variables swap roles between calls, but in all
        ' four calls the first argument carries the text shown.
        Dim myErrorString As String = "Error occurred at line " & errorLine & ".  Reason: " & Err.Description
        Dim myAMsgBoxResult As MsgBoxResult = MsgBoxResult.Ok
        Dim mySection As String = m_section & "RealAttachments.AddOutlookAttachment"
        YSUtil_MsgBox(myErrorString, myAMsgBoxResult, mySection)
        mySection = "More information: Outlook Type Name: " & TypeName(olItem)
        myAMsgBoxResult = MsgBoxResult.Ok
        myErrorString = m_section & "RealAttachments.AddOutlookAttachment"
        YSUtil_MsgBox(mySection, myAMsgBoxResult, myErrorString)
        myErrorString = "More information: RDO File Name: " & myRDOAttachment.FileName
        myAMsgBoxResult = MsgBoxResult.Ok
        mySection = m_section & "RealAttachments.AddOutlookAttachment"
        YSUtil_MsgBox(myErrorString, myAMsgBoxResult, mySection)
        mySection = "More information: RDO Type: " & myRDOAttachment.Type.ToString
        myAMsgBoxResult = MsgBoxResult.Ok
        myErrorString = m_section & "RealAttachments.AddOutlookAttachment"
        YSUtil_MsgBox(mySection, myAMsgBoxResult, myErrorString)
        myOlAttachment = Nothing
        myOlAttachments = Nothing
        Exit Function

    End Function

End Class
