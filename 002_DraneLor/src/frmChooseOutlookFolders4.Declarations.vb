Partial Class frmChooseOutlookFolders4
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets event handlers attach to these controls through Handles clauses.
    ''' </summary>
    Friend WithEvents lblMain As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents cmdClear As C1.Win.C1Input.C1Button
    Friend WithEvents lblCheckInstructions1 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents lblCheckInstructions2 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents C1SuperLabel1 As C1.Win.C1SuperTooltip.C1SuperLabel

    ''' <summary>
    ''' ByRef lets a handler swap in a different Collection for the caller, not just change its
    ''' contents.
    ''' </summary>
    Public Delegate Sub FoldersChosenEventHandler(ByRef foldersSelected As Collection)
End Class
