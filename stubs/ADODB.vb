' Stand-in for ADODB (Microsoft ActiveX Data Objects): an in-memory Recordset, opened from a
' recordset saved as XML (Provider=MSPersist) or filled by Redemption's MAPITable.ExecSQL.

Namespace ADODB
    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Class Recordset
        Private m_names As String()
        Private m_allRows As List(Of Object())
        Private m_rows As List(Of Object())
        Private m_position As Integer
        Private m_filter As String = ""

        Public Sub New()
        End Sub

        Friend Sub New(ByVal names As String(), ByVal rows As List(Of Object()))
            m_names = names
            m_allRows = rows
            m_rows = rows
        End Sub

        ' Reads <z:row .../> elements of an MSPersist file: each attribute is a column.
        Public Sub Open(Optional ByVal source As Object = Nothing, Optional ByVal activeConnection As Object = Nothing, Optional ByVal cursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional ByVal lockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional ByVal options As Integer = -1)
            ' Only source is used here; the connection, cursor type, lock type and options are
            ' ignored. Each value stays the attribute's string, whereas ADO types the fields by
            ' the schema saved in the file.
            Dim doc As New System.Xml.XmlDocument
            doc.Load(CStr(source).Replace("\", "/"))
            Dim names As New List(Of String)
            Dim rows As New List(Of Object())
            For Each row As System.Xml.XmlElement In doc.GetElementsByTagName("row", "#RowsetSchema")
                For Each attribute As System.Xml.XmlAttribute In row.Attributes
                    If Not names.Contains(attribute.LocalName) Then names.Add(attribute.LocalName)
                Next
            Next
            For Each row As System.Xml.XmlElement In doc.GetElementsByTagName("row", "#RowsetSchema")
                Dim values(names.Count - 1) As Object
                For i As Integer = 0 To names.Count - 1
                    If row.HasAttribute(names(i)) Then values(i) = row.GetAttribute(names(i))
                Next
                rows.Add(values)
            Next
            m_names = names.ToArray()
            m_allRows = rows
            m_rows = rows
            m_position = 0
        End Sub

        Public Sub Close()
            m_rows = Nothing
            m_allRows = Nothing
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return m_rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            m_position = 0
        End Sub

        Public Sub MoveLast()
            m_position = m_rows.Count - 1
        End Sub

        Public Sub MoveNext()
            ' At the last position this stub just stays put, while ADO raises an error when
            ' MoveNext is called with EOF already True.
            If m_position < m_rows.Count Then m_position += 1
        End Sub

        ' "" shows every row; "column LIKE 'pattern'" (the pattern in quotes, * and % match any text)
        ' shows the rows whose column matches, ignoring case.
        Public Property Filter As Object
            Get
                Return m_filter
            End Get
            Set(ByVal value As Object)
                m_filter = CStr(value)
                m_position = 0
                If m_filter.Trim() = "" Then
                    m_rows = m_allRows
                    Exit Property
                End If
                Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(m_filter, "^\s*(\w+)\s+LIKE\s+'(.*)'\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                ' Only one LIKE clause is understood. Comparisons such as = or <, AND/OR, and
                ' FilterGroupEnum values are accepted by ADO but throw here.
                If Not m.Success Then Throw New System.Runtime.InteropServices.COMException("Unsupported filter: " & m_filter)
                Dim column As Integer = ColumnIndex(m.Groups(1).Value)
                Dim pattern As String = m.Groups(2).Value.Replace("%", "*").ToLower()
                m_rows = m_allRows.FindAll(Function(row) LCase(CStr(row(column) & "")) Like pattern)
            End Set
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                If m_position >= m_rows.Count Then Throw New System.Runtime.InteropServices.COMException("Either BOF or EOF is True, or the current record has been deleted.")
                Return New Fields(Me, m_rows(m_position))
            End Get
        End Property

        Friend Function ColumnIndex(ByVal name As String) As Integer
            For i As Integer = 0 To m_names.Length - 1
                If String.Compare(m_names(i), name, True) = 0 Then Return i
            Next
            Throw New System.Runtime.InteropServices.COMException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & name)
        End Function
    End Class

    ' The current row's fields, by name.
    Public Class Fields
        Private m_recordset As Recordset
        Private m_row As Object()

        Friend Sub New(ByVal recordset As Recordset, ByVal row As Object())
            m_recordset = recordset
            m_row = row
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Field
            Get
                Return New Field(m_row(m_recordset.ColumnIndex(name)))
            End Get
        End Property
    End Class

    Public Class Field
        Public ReadOnly Property Value As Object

        Friend Sub New(ByVal value As Object)
            Me.Value = value
        End Sub
    End Class
End Namespace
