Namespace DraneLor
Partial Class frmChooseOutlookFolders4

End Class
End Namespace
