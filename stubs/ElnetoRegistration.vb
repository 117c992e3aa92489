' Stand-in for ElnetoRegistration, the suite maker's licence and upgrade library. Its licence
' server is not rebuilt: a licence is never granted.

Namespace ElnetoRegistration
    Public Class CActivation
        Private m_section As String
        Private m_addInId As Integer

        Public Sub New(ByVal section As String, ByVal addInId As Integer)
            m_section = section
            m_addInId = addInId
        End Sub

        Public Function IsInTrialMode() As Boolean
            Return True
        End Function

        Public Function DaysLeftInTrial() As Integer
            Return 0
        End Function
    End Class

    Public Class frmTrialMode
        Inherits Form

        Public AddInId As Integer
        Public friendlyName As String
        Public AppTitle As String
        Public Section As String
        Public Engine As XDMessaging.IXDBroadcaster
        Public Activation As CActivation
    End Class

    Public Class frmSecurity
        Inherits Form

        Public AddInId As Integer

        Public Function ModuleCanRun(ByVal engine As XDMessaging.IXDBroadcaster, ByVal friendlyName As String, ByVal section As String) As Boolean
            Return False
        End Function
    End Class

    Public Class frmUpgradeAvailableEx
        Inherits Form

        Public txtMessage As New TextBox
        Public UpgradeAvailable As Boolean
    End Class

    Public Class frmUpgradeCheckComplete
        Inherits Form

        Public lblInstructions As New Label
    End Class

    Public Class CUpgrade
        Public Function IsUpgradeAvailable(ByVal engineNameAndVersion As String, ByVal commandData As String, ByVal showProgress As Boolean) As String
            Return "No"
        End Function

        Public Sub InstallUpdate(ByVal engine As XDMessaging.IXDBroadcaster, ByVal url As String, ByVal showProgress As Boolean)
        End Sub
    End Class

    Public Class CVolumeLicenses
        ' Volume licences are never decrypted here: no user is returned.
        Public Function DecryptXMLFileGetUser(ByVal key As String, ByVal fileName As String) As String
            Return ""
        End Function
    End Class
End Namespace
