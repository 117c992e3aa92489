' Stand-in for ElnetoRegistration, the suite maker's licence and upgrade library. Its licence
' server is not rebuilt: a licence is never granted. A module's trial runs TrialDays days from a
' start date recorded in the settings (application "ElnetoSoftware", the module's section, key
' TrialStartDate, yyyy-MM-dd) the first time it is asked about. The upgrade server is replaced by
' a local versions file named by the setting ElnetoSoftware\ElnetoSoftware\UpgradeVersionsFile:
' one line per module, fields split by "|": name, latest version, friendly name, download
' location (a file path), whether the upgrade needs a licence (Yes/No), message ("~" = new line).

Namespace ElnetoRegistration
    Public Class CActivation
        Public Const TrialDays As Integer = 30
        Private m_section As String

        Public Sub New(ByVal section As String, ByVal addInId As Integer)
            m_section = section
        End Sub

        ' No licence is ever granted here, so every module stays in trial mode.
        Public Function IsInTrialMode() As Boolean
            Return True
        End Function

        Public Function DaysLeftInTrial() As Integer
            Dim started As String = GetSetting("ElnetoSoftware", m_section, "TrialStartDate", "")
            If started = "" Then
                started = Today.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                SaveSetting("ElnetoSoftware", m_section, "TrialStartDate", started)
            End If
            Dim startDate As Date
            ' A start date that cannot be read, or one after today, counts as run out.
            If Not DateTime.TryParseExact(started, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, startDate) Then Return 0
            Dim used As Integer = CInt((Today - startDate).TotalDays)
            If used < 0 Then Return 0
            Return Math.Max(0, TrialDays - used)
        End Function
    End Class

    ' A plain window with a message and one button; the forms below fill it in.
    Public Class frmMessage
        Inherits Form

        Protected m_message As New Label With {.Dock = DockStyle.Fill, .Padding = New Padding(10)}
        Protected m_buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}

        Public Sub New()
            ClientSize = New Drawing.Size(420, 140)
            StartPosition = FormStartPosition.CenterScreen
            Controls.Add(m_message)
            Controls.Add(m_buttons)
            AddButton("OK", DialogResult.OK)
        End Sub

        Protected Function AddButton(ByVal text As String, ByVal result As DialogResult) As Button
            Dim button As New Button With {.Text = text, .Name = text, .DialogResult = result}
            AddHandler button.Click, Sub() If Not Modal Then Close()
            m_buttons.Controls.Add(button)
            Return button
        End Function
    End Class

    ' Tells that a module's trial has ended; no licence can be registered here.
    Public Class frmTrialMode
        Inherits frmMessage

        Public AddInId As Integer
        Public friendlyName As String
        Public AppTitle As String
        Public Section As String
        Public Engine As XDMessaging.IXDBroadcaster
        Public Activation As CActivation

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            Text = friendlyName & " - trial"
            m_message.Text = "Trial of " & friendlyName & ": " & Activation.DaysLeftInTrial() & " days left. No licence is registered, and none can be here."
            MyBase.OnLoad(e)
        End Sub
    End Class

    Public Class frmSecurity
        Inherits frmMessage

        Public AddInId As Integer

        ' Allows the module while its trial lasts; once it has run out, shows itself and refuses.
        Public Function ModuleCanRun(ByVal engine As XDMessaging.IXDBroadcaster, ByVal friendlyName As String, ByVal section As String) As Boolean
            Dim activation As New CActivation(section, AddInId)
            If Not activation.IsInTrialMode() OrElse activation.DaysLeftInTrial() > 0 Then Return True
            Text = friendlyName & " - trial ended"
            m_message.Text = "The trial of " & friendlyName & " has ended and no licence is registered: it will not run."
            Show()
            Return False
        End Function
    End Class

    Public Class frmUpgradeAvailableEx
        Inherits frmMessage

        Public txtMessage As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill}
        Public UpgradeAvailable As Boolean

        Public Sub New()
            Text = "Upgrade"
            Controls.Remove(m_message)
            Controls.Add(txtMessage)
            txtMessage.BringToFront()
            AddButton("No", DialogResult.No)
            AddButton("Yes", DialogResult.Yes)
        End Sub

        ' Yes and No when an upgrade is offered, OK alone otherwise.
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            For Each button As Button In m_buttons.Controls
                button.Visible = (button.DialogResult = DialogResult.OK) Xor UpgradeAvailable
            Next
            MyBase.OnLoad(e)
        End Sub
    End Class

    Public Class frmUpgradeCheckComplete
        Inherits frmMessage

        Public ReadOnly Property lblInstructions As Label
            Get
                Return m_message
            End Get
        End Property
    End Class

    Public Class CUpgrade
        ' Answers from the versions file for the module named in engineNameAndVersion ("name-vX.Y").
        Public Function IsUpgradeAvailable(ByVal engineNameAndVersion As String, ByVal commandData As String, ByVal showProgress As Boolean) As String
            Dim cut As Integer = engineNameAndVersion.LastIndexOf("-v")
            Dim name As String = engineNameAndVersion.Substring(0, cut)
            Dim current As Version = Version.Parse(engineNameAndVersion.Substring(cut + 2))
            For Each line As String In System.IO.File.ReadAllLines(GetSetting("ElnetoSoftware", "ElnetoSoftware", "UpgradeVersionsFile", ""))
                Dim fields() As String = line.Split("|"c)
                If fields.Length < 6 OrElse fields(0) <> name Then Continue For
                If Version.Parse(fields(1)) <= current Then Return "No"
                If fields(4) = "Yes" AndAlso New CActivation(name, 0).IsInTrialMode() Then
                    Return "UpgradeAvailable=No|UserMessage=" & fields(2) & " " & fields(1) & " needs a licence, and none is registered."
                End If
                Return "UpgradeAvailable=Yes|UpgradeableAddInName=" & fields(0) & "|UpgradeableAddInFriendlyName=" & fields(2) & "|UpgradeableURL=" & fields(3) & "|UserMessage=" & fields(5)
            Next
            Return "No"
        End Function

        ' Copies the file at url into <temp>/ElnetoSoftware/Downloads and adds a line to Downloads.log there.
        Public Sub InstallUpdate(ByVal engine As XDMessaging.IXDBroadcaster, ByVal url As String, ByVal showProgress As Boolean)
            Dim folder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ElnetoSoftware", "Downloads")
            Dim target As String = System.IO.Path.Combine(folder, url.Substring(url.LastIndexOfAny({"/"c, "\"c}) + 1))
            System.IO.Directory.CreateDirectory(folder)
            System.IO.File.Copy(url, target, True)
            System.IO.File.AppendAllText(System.IO.Path.Combine(folder, "Downloads.log"), Now.ToString("s") & vbTab & url & vbTab & target & vbNewLine)
        End Sub
    End Class

    Public Class CVolumeLicenses
        ' Volume licences are never decrypted here: no user is returned.
        Public Function DecryptXMLFileGetUser(ByVal key As String, ByVal fileName As String) As String
            Return ""
        End Function
    End Class
End Namespace
