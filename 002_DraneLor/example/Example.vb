Imports Outlook = Microsoft.Office.Interop.Outlook
Imports DraneLor

' The library's example: does the Outlook add-in's part for the folder dialogs. It makes Outlook (the
' stand-in) with a second store and a few nested folders, opens one chooser and prints what the caller
' got back; the caller's list starts with Projects\Beta. Words: none for PickOutlookFolders, "1" for PickOutlookFolders1, "4", "5" or "history"
' for the ShowIt of frmChooseOutlookFolders4, 5 or WithHistory; "multi" lets several folders be chosen.
Module Example
    Private m_chosen As IEnumerable

    <STAThread>
    Sub Main(ByVal args() As String)
        Dim app As New Outlook.Application
        Dim ns As Outlook.NameSpace = app.GetNamespace("MAPI")
        ns.AddStore("C:\Mail\Archive.pst")
        Dim projects As Outlook.MAPIFolder = ns.Folders.Item(1).Folders.Add("Projects")
        projects.Folders.Add("Alpha").Folders.Add("Old")
        Dim beta As Outlook.MAPIFolder = projects.Folders.Add("Beta")
        ns.Folders.Item(2).Folders.Add("2019")

        Dim multi As Boolean = args.Contains("multi")
        Dim folders As New Dictionary(Of String, CFolder)
        folders.Add(beta.EntryID & ":" & beta.StoreID, New CFolder With {.Name = beta.Name, .EntryId = beta.EntryID, .StoreId = beta.StoreID})
        Dim result As Boolean
        Select Case If(args.Length > 0, args(0), "")
            Case "1"
                result = New CExtendedMAPIProperties().PickOutlookFolders1(app, multi, folders, "Choose a folder")
            Case "4"
                Dim form As New frmChooseOutlookFolders4 With {.Application = app, .SingleFolderOnly = Not multi, .folderList = New Collection From {folders.Values(0)}, .MainLabel = "Choose a folder"}
                AddHandler form.FoldersChosen, Sub(ByRef chosen As Collection) m_chosen = chosen
                result = form.ShowIt()
            Case "5"
                Dim form As New frmChooseOutlookFolders5 With {.Application = app, .SingleFolderOnly = Not multi, .folderList = New Collection From {folders.Values(0)}, .MainLabel = "Choose a folder"}
                AddHandler form.FoldersChosen, Sub(ByRef chosen As Collection) m_chosen = chosen
                result = form.ShowIt()
            Case "history"
                Dim form As New frmChooseOutlookFoldersWithHistory With {.Application = app, .SingleFolderOnly = Not multi, .folderList = folders, .MainLabel = "Choose a folder"}
                AddHandler form.FoldersChosen, Sub(ByRef chosen As Dictionary(Of String, CFolder)) m_chosen = chosen.Values
                result = form.ShowIt()
            Case Else
                result = New CExtendedMAPIProperties().PickOutlookFolders(app, multi, folders, "Choose a folder")
        End Select

        For Each f As CFolder In If(m_chosen, folders.Values)
            Console.WriteLine(f.Name & vbTab & f.EntryId & vbTab & f.StoreId)
        Next
        Console.WriteLine("Returned " & result)
    End Sub
End Module
