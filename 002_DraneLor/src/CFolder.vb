' Holds the three strings remembered for one folder: a display name and two ids. CFolders fills
' them from numbered XML slots and writes them back, escaping only the name, and it matches
' entries by Name alone.
Imports System.Runtime.InteropServices

<ProgId("CFolder_NET.CFolder")> Public Class CFolder

#Region " Class Variables "
    Private m_name As String
    Private m_entryId As String
    Private m_storeId As String
#End Region

#Region " Properties "

    Public Property Name() As String
        Get
            Name = m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Public Property EntryId() As String
        Get
            EntryId = m_entryId
        End Get
        Set(ByVal Value As String)
            m_entryId = Value
        End Set
    End Property

    Public Property StoreId() As String
        Get
            StoreId = m_storeId
        End Get
        Set(ByVal Value As String)
            m_storeId = Value
        End Set
    End Property

#End Region


End Class
