' Shortens message text in one Execute call driven by boolean flags, all False until set. After
' trimming, the enabled steps run in a fixed order. The text is cut at the original-message
' marker, common words are swapped for chat abbreviations, repeated whitespace and blank lines are
' collapsed, inner vowels of long words are dropped, and finally whitespace is removed with word
' starts uppercased. The abbreviation and vowel steps rely on whitespace, which is why whitespace
' removal comes last.
Option Explicit On

<System.Runtime.InteropServices.ProgId("CShrinkText_NET.CShrinkText")>
Public Class CShrinkText

    Private m_takeOutOriginalMessage As Boolean
    Private m_originalMessageMarker As String
    Private m_takeOutWhiteSpace As Boolean
    Private m_takeOutBasicWhiteSpace As Boolean
    Private m_takeOutVowels As Boolean
    Private m_basicIMTranslationsWanted As Boolean

    Private Sub Class_Initialize_Renamed()
        ' Execute matches this marker exactly, letter case included.
        m_originalMessageMarker = "-----Original Message-----"
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Public Property TakeOutOriginalMessage() As Boolean
        Get
            TakeOutOriginalMessage = m_takeOutOriginalMessage
        End Get
        Set(ByVal vNewValue As Boolean)
            m_takeOutOriginalMessage = vNewValue
        End Set
    End Property

    Public Property OriginalMessageMarker() As String
        Get
            OriginalMessageMarker = m_originalMessageMarker
        End Get
        Set(ByVal vNewValue As String)
            m_originalMessageMarker = vNewValue
        End Set
    End Property

    Public Property TakeOutBasicWhiteSpace() As Boolean
        Get
            TakeOutBasicWhiteSpace = m_takeOutBasicWhiteSpace
        End Get
        Set(ByVal vNewValue As Boolean)
            m_takeOutBasicWhiteSpace = vNewValue
        End Set
    End Property

    Public Property TakeOutWhiteSpace() As Boolean
        Get
            TakeOutWhiteSpace = m_takeOutWhiteSpace
        End Get
        Set(ByVal vNewValue As Boolean)
            m_takeOutWhiteSpace = vNewValue
        End Set
    End Property

    Public Property TakeOutVowels() As Boolean
        Get
            TakeOutVowels = m_takeOutVowels
        End Get
        Set(ByVal vNewValue As Boolean)
            m_takeOutVowels = vNewValue
        End Set
    End Property

    Public Property BasicIMTranslationsWanted() As Boolean
        Get
            BasicIMTranslationsWanted = m_basicIMTranslationsWanted
        End Get
        Set(ByVal vNewValue As Boolean)
            m_basicIMTranslationsWanted = vNewValue
        End Set
    End Property

    Public Function Execute(ByRef inText As String) As String
        ' inText is trimmed into a copy and is never changed itself.
        Dim outText As String = Trim(inText)
        Dim i, j As Integer
        Dim testChar As String

        If m_takeOutOriginalMessage = True Then
            ' Keeps only the text before the first marker. For "Hi-----Original Message-----old"
            ' it is found at 3, and "Hi" is kept. A marker at position 1 leaves an empty string.
            j = InStr(1, outText, m_originalMessageMarker, CompareMethod.Binary)
            If j <> 0 Then
                outText = Mid(outText, 1, j - 1)
            End If
        End If

        ' Text compare makes these case-insensitive, so " Thank You" becomes " thx" as well. Each
        ' pattern needs a leading space, so the first word of the trimmed text is never replaced.
        ' " thank you" runs before " you ", so its "you" is not turned into "U".
        If m_basicIMTranslationsWanted = True Then
            outText = Replace(outText, " are ", " R ", 1, -1, CompareMethod.Text)
            outText = Replace(outText, " thank you", " thx", 1, -1, CompareMethod.Text)
            outText = Replace(outText, " you ", " U ", 1, -1, CompareMethod.Text)
            outText = Replace(outText, " for ", " 4 ", 1, -1, CompareMethod.Text)
            outText = Replace(outText, " thanks", " thx", 1, -1, CompareMethod.Text)
        End If

        If m_takeOutBasicWhiteSpace = True Then
            Dim k As Integer

            ' One Replace pass does not finish: three spaces become two. The loop repeats until
            ' none are left.
            j = InStr(1, outText, "  ", CompareMethod.Binary) ' remove 2 spaces
            Do While j <> 0
                outText = Replace(outText, "  ", " ", 1, -1, CompareMethod.Binary)
                j = InStr(1, outText, "  ", CompareMethod.Binary)
            Loop

            ' This runs after the space loop, so a line holding several spaces is first reduced to
            ' one and then dropped here.
            k = InStr(1, outText, vbCrLf & " " & vbCrLf, CompareMethod.Binary) ' remove line with only 1 space between two CR LFs
            Do While k <> 0
                outText = Replace(outText, vbCrLf & " " & vbCrLf, vbCrLf, 1, -1, CompareMethod.Binary)
                k = InStr(1, outText, vbCrLf & " " & vbCrLf, CompareMethod.Binary)
            Loop

            ' As with spaces, three CR LFs in a row need two passes.
            k = InStr(1, outText, vbCrLf & vbCrLf, CompareMethod.Binary) ' remove empty line
            Do While k <> 0
                outText = Replace(outText, vbCrLf & vbCrLf, vbCrLf, 1, -1, CompareMethod.Binary)
                k = InStr(1, outText, vbCrLf & vbCrLf, CompareMethod.Binary)
            Loop

            k = InStr(1, outText, vbTab & vbTab, CompareMethod.Binary) ' remove 2 tabs
            Do While k <> 0
                outText = Replace(outText, vbTab & vbTab, vbTab, 1, -1, CompareMethod.Binary)
                k = InStr(1, outText, vbTab & vbTab, CompareMethod.Binary)
            Loop
        End If

        ' Only a, e, i, o and u count as vowels. A vowel stays when whitespace is on either side
        ' of it, or when its word is 4 characters or fewer. So " about " becomes " abt ".
        If m_takeOutVowels = True Then
            Dim tempText As String
            tempText = outText
            outText = ""

            Dim afterWhitespace As Boolean
            Dim beforeWhitespace As Boolean
            Dim prevChar As String = ""
            Dim nextChar As String
            Dim lastSpace, nextSpace, wordLen As Integer

            For i = 1 To Len(tempText)
                testChar = Mid(tempText, i, 1)
                If testChar = "a" Or testChar = "A" Or _
                   testChar = "e" Or testChar = "E" Or _
                   testChar = "i" Or testChar = "I" Or _
                   testChar = "o" Or testChar = "O" Or _
                   testChar = "u" Or testChar = "U" Then
                    afterWhitespace = False
                    beforeWhitespace = False

                    If i > 1 Then
                        prevChar = Mid(tempText, i - 1, 1)
                        If prevChar = " " Or prevChar = vbCr Or prevChar = vbLf Or prevChar = vbTab Then
                            afterWhitespace = True
                        End If
                    End If

                    If i < Len(tempText) Then
                        nextChar = Mid(tempText, i + 1, 1)
                        If nextChar = " " Or nextChar = vbCr Or nextChar = vbLf Or nextChar = vbTab Then
                            beforeWhitespace = True
                        End If
                    End If

                    If afterWhitespace = True Then
                        outText = outText + testChar
                    ElseIf beforeWhitespace = True Then
                        outText = outText + testChar
                    Else
                        ' Word bounds here use spaces only. A word right after a line break is
                        ' measured from the last space before it.
                        lastSpace = InStrRev(tempText, " ", i, CompareMethod.Binary)
                        nextSpace = InStr(i, tempText, " ", CompareMethod.Binary)
                        ' With no space after it, the position past the text stands in, so the
                        ' last word counts like the others. In "hello world", "hello" gives 6-1=5
                        ' and loses its "e", and "world" gives 12-7=5 and loses its "o".
                        If nextSpace = 0 Then nextSpace = Len(tempText) + 1
                        wordLen = nextSpace - (lastSpace + 1)
                        If wordLen <= 4 Then
                            outText = outText + testChar
                        End If
                    End If
                Else
                    outText = outText + testChar
                End If
            Next

        End If

        ' Each run of spaces, CRs, LFs and tabs is dropped, and the next character is marked for
        ' uppercase. So "see you later" becomes "seeYouLater", and the first character is left as
        ' is.
        If m_takeOutWhiteSpace = True Then
            Dim tempText As String
            tempText = outText
            outText = ""
            Dim converseCase As Boolean = False

            For i = 1 To Len(tempText)
                testChar = Mid(tempText, i, 1)
                If testChar = " " Then
                    converseCase = True
                ElseIf testChar = vbCr Then
                    converseCase = True
                ElseIf testChar = vbLf Then
                    converseCase = True
                ElseIf testChar = vbTab Then
                    converseCase = True
                Else
                    If converseCase = True Then
                        ' Any code from 97 upward is uppercased, which maps a-z to A-Z.
                        If Asc(testChar) >= 97 Then
                            testChar = UCase(testChar)
                        End If
                        ' The flag resets at the first visible character, so only the start of
                        ' each word changes.
                        converseCase = False
                    End If
                    outText = outText + testChar
                End If
            Next

        End If

        Execute = outText

    End Function

End Class
