' Stand-in for the suite's Outlook add-in (the "engine") in its dealings with Tutis: registers on
' "OutlookCommand", optionally starts Tutis, waits for its "0<handle>", sends each command given
' (the arguments, else the lines of standard input) on "TutisCommand" and prints every reply as it
' comes, until nothing has happened for the quiet time or the Tutis it started has ended.
' Usage: mono Engine.exe [--start path/Tutis.exe] [--quiet seconds] [command ...]

Imports XDMessaging

Module Engine
    Private m_ready As New Threading.ManualResetEvent(False)
    Private m_lastActivity As DateTime = DateTime.Now

    Function Main(ByVal args() As String) As Integer
        Dim commands As New List(Of String)
        Dim tutisPath As String = ""
        Dim quiet As Integer = 5
        For i As Integer = 0 To args.Length - 1
            If args(i) = "--start" Then
                i += 1
                tutisPath = args(i)
            ElseIf args(i) = "--quiet" Then
                i += 1
                quiet = CInt(args(i))
            Else
                commands.Add(args(i))
            End If
        Next

        Dim client As New XDMessagingClient
        Dim listener As IXDListener = client.Listeners.GetListenerForMode(XDTransportMode.Compatibility)
        listener.RegisterChannel("OutlookCommand")
        AddHandler listener.MessageReceived, AddressOf Heard
        Dim broadcaster As IXDBroadcaster = client.Broadcasters.GetBroadcasterForMode(XDTransportMode.Compatibility, False)

        Dim tutis As Process = Nothing
        If tutisPath <> "" Then
            Dim start As New ProcessStartInfo("mono", """" & tutisPath & """") With {.UseShellExecute = False}
            start.EnvironmentVariables("MONO_IOMAP") = "all"
            tutis = Process.Start(start)
            Console.WriteLine("started Tutis, process " & tutis.Id)
        End If

        ' A command sent before Tutis listens would be lost.
        If Not m_ready.WaitOne(30000) Then
            Console.WriteLine("no ready message from Tutis")
            listener.Dispose()
            Return 1
        End If
        If commands.Count > 0 Then
            For Each command As String In commands
                Send(broadcaster, command)
            Next
        Else
            Dim line As String = Console.ReadLine()
            Do While line IsNot Nothing
                Send(broadcaster, line)
                line = Console.ReadLine()
            Loop
        End If

        Do Until (DateTime.Now - m_lastActivity).TotalSeconds >= quiet
            If tutis IsNot Nothing AndAlso tutis.HasExited Then
                Console.WriteLine("Tutis ended, exit code " & tutis.ExitCode)
                Exit Do
            End If
            Threading.Thread.Sleep(200)
        Loop
        listener.Dispose()
        Return 0
    End Function

    Private Sub Send(ByVal broadcaster As IXDBroadcaster, ByVal command As String)
        Console.WriteLine("sent " & command)
        broadcaster.SendToChannel("TutisCommand", command)
        m_lastActivity = DateTime.Now
    End Sub

    Private Sub Heard(ByVal sender As Object, ByVal e As XDMessaging.Entities.Listeners.XDMessageEventArgs)
        Dim reply As String = e.DataGram.Message
        m_lastActivity = DateTime.Now
        Select Case Left(reply, 1)
            Case "0"
                Console.WriteLine("0 ready, window " & Mid(reply, 2))
                m_ready.Set()
            Case "6"
                Console.WriteLine("6 disable " & Mid(reply, 2))
            Case "7"
                Console.WriteLine("7 focus back")
            Case Else
                Console.WriteLine("? " & reply)
        End Select
    End Sub
End Module
