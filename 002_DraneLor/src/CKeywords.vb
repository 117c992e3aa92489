' Turns a delimited keyword list into lower-case phrases, removing surrounding spaces, quotes and
' a trailing line break. Setting either KeywordList or KeywordListDelimiter reruns
' ProcessKeywords, which rebuilds the phrase collection from scratch, so the two may be set in
' either order. PhraseCount and PhraseItem then read the result. The delimiter defaults to CRLF,
' giving one phrase per line.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

<ProgId("CKeywords_NET.CKeywords")> Public Class CKeywords

#Region " Class Variables "
    Private m_keywordListDelimiter As String
    Private m_keywordList As String
    Private m_phraseList As System.Collections.ObjectModel.Collection(Of Object)

#End Region

#Region " Lifetime "

    Private Sub Class_Initialize_Renamed()
        m_phraseList = New System.Collections.ObjectModel.Collection(Of Object)
        m_keywordListDelimiter = vbCrLf
    End Sub


    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()
        m_phraseList = Nothing
    End Sub

#End Region

#Region " Properties "
    Public Property KeywordListDelimiter() As String
        Get
            KeywordListDelimiter = m_keywordListDelimiter
        End Get
        Set(ByVal Value As String)
            m_keywordListDelimiter = Value
            ProcessKeywords()
        End Set
    End Property

    Public Property KeywordList() As String
        Get
            KeywordList = m_keywordList
        End Get
        Set(ByVal Value As String)
            m_keywordList = Value
            ProcessKeywords()
        End Set
    End Property

#End Region

#Region " Functions "

    ''' <summary>
    ''' Example: "'red apple'" gives startAt 2 and endAt 11. The closing quote moves endAt to 10,
    ''' and Mid returns the 9 characters "red apple". Each end is checked on its own, so a ' or " at
    ''' either end is removed even when the two differ.
    ''' </summary>
    Private Function Unquote(ByRef text As String) As String
        'Remove quotes surrounding a phrase, plus a trailing line break
        Dim startAt As Int32
        Dim endAt As Int32
        Dim txtLen As Int32
        Dim subText As String

        startAt = 1
        txtLen = Len(text)
        If txtLen = 0 Then
            Return text
        End If

        subText = Mid(text, 1, 1)
        If subText = "'" Or subText = Chr(34) Then
            startAt = 2
        End If
        endAt = txtLen
        subText = Right(text, 2)
        If subText = vbCrLf Then
            ' The line break is dropped before the closing quote is checked, so a quoted phrase
            ' followed by CRLF still loses both quotes.
            endAt = endAt - 2
        End If
        ' A lone quote gives startAt 2 and endAt 1, leaving nothing.
        If endAt < startAt Then Return NULL_STRING
        subText = Mid(text, endAt, 1)
        If subText = "'" Or subText = Chr(34) Then
            endAt = endAt - 1
        End If

        Unquote = Mid(text, startAt, endAt - startAt + 1)

    End Function

    Private Sub ProcessKeywords()
        Dim phraseStart As Int32
        Dim delimiterPos As Int32
        Dim phrase As String

        m_phraseList.Clear()
        phraseStart = 1
        ' Binary comparison makes the delimiter match case-sensitive.
        delimiterPos = InStr(phraseStart, m_keywordList, m_keywordListDelimiter, CompareMethod.Binary)
        Do Until delimiterPos = 0
            ' Trim runs before Unquote, so spaces inside quotes survive for every phrase but the
            ' last, which is trimmed again below. Example: with delimiter ",", "Red, 'Blue Sky'"
            ' gives "red" and "blue sky".
            phrase = LCase(Trim(Mid(m_keywordList, phraseStart, delimiterPos - phraseStart)))
            phrase = Unquote(phrase)
            If phrase <> NULL_STRING Then
                If phrase <> m_keywordListDelimiter Then
                    m_phraseList.Add(phrase)
                End If
            End If
            phraseStart = delimiterPos + Len(m_keywordListDelimiter)
            delimiterPos = InStr(phraseStart, m_keywordList, m_keywordListDelimiter, CompareMethod.Binary)
        Loop

        ' The text after the last delimiter is the final phrase, or the whole list when there is
        ' no delimiter. An empty list adds nothing.
        phrase = LCase(Trim(Mid(m_keywordList, phraseStart, Len(m_keywordList) - phraseStart + 1)))

        phrase = Unquote(phrase)
        If phrase <> NULL_STRING Then
            If phrase <> m_keywordListDelimiter Then
                m_phraseList.Add(Trim(phrase))
            End If
        End If

    End Sub

    Public Function PhraseCount() As Int32
        PhraseCount = m_phraseList.Count()
    End Function

    ''' <summary>
    ''' Index is zero-based. An index at or above PhraseCount returns NULL_STRING.
    ''' </summary>
    Public Function PhraseItem(ByRef index As Int32) As String
        PhraseItem = NULL_STRING
        If m_phraseList.Count <= index Then
        Else
            PhraseItem = m_phraseList.Item(index)
        End If

    End Function

#End Region


End Class
