Imports XDMessaging

' Tutis's frmMain as the program starts it, with this test in the Outlook add-in's place.
Public Class TutisTests
    Private Shared m_form As Tutis.frmMain
    Private Shared m_replies As New Concurrent.BlockingCollection(Of String)
    Private Shared m_engine As IXDBroadcaster

    ' Starts frmMain once for all the tests here, listening on OutlookCommand as the add-in does.
    Private Shared Sub StartTutis()
        If m_form IsNot Nothing Then Exit Sub
        Dim client As New XDMessagingClient
        ' Made off the test's thread, whose context would not keep the replies in order.
        Dim listener As IXDListener = Threading.Tasks.Task.Run(Function() client.Listeners.GetListenerForMode(XDTransportMode.Compatibility)).Result
        listener.RegisterChannel("OutlookCommand")
        AddHandler listener.MessageReceived, Sub(sender, e) m_replies.Add(e.DataGram.Message)
        m_engine = client.Broadcasters.GetBroadcasterForMode(XDTransportMode.Compatibility, False)
        Ui.Run(Sub()
                   m_form = New Tutis.frmMain
                   m_form.Show()
               End Sub)
        Assert.Empty(Ui.Boxes)
    End Sub

    Private Shared Function NextReply() As String
        Dim reply As String = Nothing
        m_replies.TryTake(reply, 10000)
        Return reply
    End Function

    <Fact>
    Public Sub StartGivesFocusBackThenReportsReadyOnBothChannels()
        StartTutis()
        Dim ready As String = "0" & m_form.Handle.ToString()
        Assert.Equal("7", NextReply())
        Assert.Equal(ready, NextReply())
        m_engine.SendToChannel("TutisCommand", "0")
        Assert.Equal(ready, NextReply())
        m_engine.SendToChannel("BinaryChannel1", "0")
        Assert.Equal(ready, NextReply())
    End Sub
End Class
