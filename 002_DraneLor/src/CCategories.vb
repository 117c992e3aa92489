''' <summary>
''' Splits the semicolon-separated text assigned through List into trimmed, non-empty entries, kept
''' in order in a collection that Count and Item read. Each assignment to List clears and rebuilds
''' the collection, and the raw text is returned unchanged.
''' </summary>
<System.Runtime.InteropServices.ProgIdAttribute("CCategories_NET.CCategories")> _
Public Class CCategories
    Private m_list As String
    Private m_categories As System.Collections.ObjectModel.Collection(Of Object)

    Private Sub Class_Initialize_Renamed()
        m_categories = New System.Collections.ObjectModel.Collection(Of Object)()
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        m_categories = Nothing
    End Sub

    Public Property List() As String
        Get
            List = m_list
        End Get
        Set(ByVal Value As String)
            m_list = Value
            ProcessKeywords()
        End Set
    End Property

    ''' <summary>
    ''' Walks the text one semicolon at a time. For example, "a; b;;c" gives "a" and "b" from the
    ''' pieces before the semicolons at positions 2 and 5, skips the empty piece before position 6,
    ''' and takes "c" after the loop.
    ''' </summary>
    Private Sub ProcessKeywords()
        'NOTE: This assumes that all
        'carriage returns and line
        'feeds have been removed.
        Dim semicolonIndex As Integer
        Dim sCategory As String
        Dim index As Integer

        m_categories.Clear()
        index = 1
        semicolonIndex = InStr(index, m_list, ";")
        Do Until semicolonIndex = 0
            'Extract the next result.
            sCategory = Trim(Mid(m_list, index, semicolonIndex - index))
            If sCategory <> "" Then
                If sCategory <> ";" Then
                    'Add to collection.
                    m_categories.Add(sCategory)
                End If
            End If
            'Process the next keyword.
            index = semicolonIndex + 1
            semicolonIndex = InStr(index, m_list, ";")
        Loop
        'Extract the last keyword.
        sCategory = Trim(Mid(m_list, index, Len(m_list) - index + 1))
        If sCategory <> "" Then
            If sCategory <> ";" Then
                'Add to collection.
                m_categories.Add(sCategory)
            End If
        End If


    End Sub


    Public Function Count() As Integer
        Count = m_categories.Count
    End Function

    Public Function Item(ByRef index As Integer) As String
        Dim sCategory As String

        sCategory = ""
        If Not (m_categories Is Nothing) Then
            ' The collection is zero-based, so entries run from 0 to Count - 1, and an index at or
            ' past Count returns an empty string.
            If m_categories.Count > index Then
                sCategory = m_categories.Item(index)
            End If
        End If

        Item = sCategory

    End Function

    Public Sub Initialize(ByRef olVersion As String)
        'No longer used.  Here for backward compatibility.
        MsgBox("Warning: A retired function has been called.")
    End Sub

End Class
