' Stand-in for Word's object model (Microsoft.Office.Interop.Word), the editor an Outlook
' inspector opens. A Document is the item's body: paragraphs end in a carriage return, ranges
' are character positions, and every change is written back to the item at once.

Namespace Microsoft.Office.Interop.Word
    Public Class Document
        Private m_item As Microsoft.Office.Interop.Outlook.OutlookItem
        Private m_application As Application

        Friend Sub New(ByVal item As Microsoft.Office.Interop.Outlook.OutlookItem)
            m_item = item
            m_application = New Application(Me)
        End Sub

        ' Word ends a paragraph in a carriage return where the item's body ends a line in CR LF.
        Friend Property Text As String
            Get
                Return m_item.Body.Replace(vbCrLf, vbCr)
            End Get
            Set(ByVal value As String)
                m_item.Body = value.Replace(vbCrLf, vbCr).Replace(vbCr, vbCrLf)
            End Set
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return m_application
            End Get
        End Property

        Public Function Range(Optional ByVal start As Object = Nothing, Optional ByVal [end] As Object = Nothing) As Range
            Dim startAt As Integer = If(start Is Nothing, 0, CInt(start))
            Return New Range(Me, startAt, If([end] Is Nothing, Text.Length, CInt([end])))
        End Function

        Public ReadOnly Property Content As Range
            Get
                Return New Range(Me, 0, Text.Length)
            End Get
        End Property

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return New Paragraphs(Me)
            End Get
        End Property
    End Class

    Public Class Paragraphs
        Private m_document As Document

        Friend Sub New(ByVal document As Document)
            m_document = document
        End Sub

        ' Each paragraph runs up to and including its carriage return; the last one may lack it.
        Private Function Bounds() As List(Of Integer)
            Dim starts As New List(Of Integer)
            Dim text As String = m_document.Text
            starts.Add(0)
            For i As Integer = 0 To text.Length - 1
                If text(i) = ControlChars.Cr And i + 1 < text.Length Then starts.Add(i + 1)
            Next
            starts.Add(text.Length)
            Return starts
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Bounds().Count - 1
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Paragraph
            Get
                Dim starts As List(Of Integer) = Bounds()
                Return New Paragraph(New Range(m_document, starts(index - 1), starts(index)))
            End Get
        End Property
    End Class

    Public Class Paragraph
        Private m_range As Range

        Friend Sub New(ByVal range As Range)
            m_range = range
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Return m_range
            End Get
        End Property
    End Class

    Public Class Range
        Private m_document As Document
        Private m_start As Integer
        Private m_end As Integer

        Friend Sub New(ByVal document As Document, ByVal start As Integer, ByVal [end] As Integer)
            m_document = document
            m_start = start
            m_end = [end]
        End Sub

        ' Setting the text replaces what the range covers; the range then covers the new text.
        Public Property Text As String
            Get
                Return m_document.Text.Substring(m_start, m_end - m_start)
            End Get
            Set(ByVal value As String)
                m_document.Text = m_document.Text.Remove(m_start, m_end - m_start).Insert(m_start, value)
                m_end = m_start + value.Length
            End Set
        End Property

        ' The inserts grow the range over what they add.
        Public Sub InsertAfter(ByVal text As String)
            m_document.Text = m_document.Text.Insert(m_end, text)
            m_end += text.Length
        End Sub

        Public Sub InsertBefore(ByVal text As String)
            m_document.Text = m_document.Text.Insert(m_start, text)
            m_end += text.Length
        End Sub

        Public Sub InsertParagraphAfter()
            InsertAfter(ControlChars.Cr)
        End Sub

        Public Sub InsertParagraphBefore()
            InsertBefore(ControlChars.Cr)
        End Sub
    End Class

    Public Class Application
        Private m_selection As Selection

        Friend Sub New(ByVal document As Document)
            m_selection = New Selection(document)
        End Sub

        Public ReadOnly Property Selection As Selection
            Get
                Return m_selection
            End Get
        End Property
    End Class

    ' The caret: it starts at the beginning of the document and moves past what is typed.
    Public Class Selection
        Private m_document As Document

        Friend Sub New(ByVal document As Document)
            m_document = document
        End Sub

        Public Property Start As Integer

        Public Sub TypeText(ByVal text As String)
            m_document.Text = m_document.Text.Insert(Start, text)
            Start += text.Length
        End Sub
    End Class
End Namespace
