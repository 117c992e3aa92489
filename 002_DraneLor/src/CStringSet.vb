' Holds distinct strings in a Collection keyed "0", "1" and so on, in insertion order. Add skips
' duplicates and returns True either way. Contains rebuilds those keys to compare against every
' entry. This works because nothing removes entries, so the keys stay contiguous from 0 to Size
' minus 1.
Option Explicit On

<System.Runtime.InteropServices.ProgId("CStringSet_NET.CStringSet")>
Public Class CStringSet
    Private m_set As Collection
    Private m_index As Integer
    Private Sub Class_Initialize_Renamed()
        m_set = New Collection
        m_index = 0
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        m_set = Nothing
    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    Public Function Size() As Integer
        Size = m_set.Count
    End Function

    Public Function Add(ByRef theString As String) As Boolean
        Add = True
        If Contains(theString) = True Then Exit Function
        m_set.Add(theString, CStr(m_index))
        m_index = m_index + 1
    End Function

    Public Function Contains(ByRef theString As String) As Boolean
        Dim index As Int32

        Contains = False

        For index = 0 To m_set.Count - 1
            If theString = m_set.Item(CStr(index)) Then
                Contains = True
            End If
        Next

    End Function

End Class
