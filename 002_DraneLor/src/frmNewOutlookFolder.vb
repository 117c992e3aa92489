Option Strict Off
Option Explicit On

''' <summary>
''' Asks for the name of a new folder of type FolderTypeName under FolderParentName; the choosers
''' read NewOutlookFolderName when ShowDialog returns OK.
''' </summary>
Public Class frmNewOutlookFolder
    Public FolderTypeName As String = ""
    Public FolderParentName As String = ""
    Public LangStrings As Dictionary(Of String, String)

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property NewOutlookFolderName() As String
        Get
            Return Trim(txtFolderName.Text)
        End Get
    End Property

    Private Sub frmNewOutlookFolder_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblMain.Text = "Name of the new " & FolderTypeName & " in """ & FolderParentName & """:"
    End Sub
End Class
