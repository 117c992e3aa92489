' Stand-in for XDMessaging (messages between processes on one machine), in its Compatibility
' mode: each listener registered on a channel has a mailbox folder under
' <temp>/XDMessaging/<channel>/, a broadcaster drops one message file into every mailbox of the
' channel, and the listener polls its mailboxes and raises MessageReceived on the thread that
' created it. A message sent while nobody listens is lost.

Namespace XDMessaging
    Public Enum XDTransportMode
        HighPerformanceUI
        Compatibility
        RemoteNetwork
    End Enum

    Public Interface IXDListener
        Inherits IDisposable
        Event MessageReceived(ByVal sender As Object, ByVal e As XDMessaging.Entities.Listeners.XDMessageEventArgs)
        Sub RegisterChannel(ByVal channelName As String)
    End Interface

    Public Interface IXDBroadcaster
        Sub SendToChannel(ByVal channelName As String, ByVal message As String)
    End Interface

    Public Class XDMessagingClient
        Public ReadOnly Property Listeners As New Listeners
        Public ReadOnly Property Broadcasters As New Broadcasters
    End Class

    Public Class Listeners
        ''' <summary>
        ''' The mode is ignored in this stub, and every mode gets the same file-mailbox listener; in
        ''' XDMessaging the mode chooses the transport.
        ''' </summary>
        Public Function GetListenerForMode(ByVal mode As XDTransportMode) As IXDListener
            Return New MailboxListener()
        End Function
    End Class

    Public Class Broadcasters
        ''' <summary>
        ''' Both mode and propagateNetwork are ignored here, so every broadcaster only drops files
        ''' into local mailboxes; in XDMessaging the mode chooses the transport and propagateNetwork
        ''' can also forward messages beyond the machine.
        ''' </summary>
        Public Function GetBroadcasterForMode(ByVal mode As XDTransportMode, Optional ByVal propagateNetwork As Boolean = False) As IXDBroadcaster
            Return New MailboxBroadcaster()
        End Function
    End Class

    Friend Module Mailboxes
        Public Function ChannelFolder(ByVal channelName As String) As String
            Return System.IO.Path.Combine(System.IO.Path.GetTempPath(), "XDMessaging", channelName)
        End Function
    End Module

    Friend Class MailboxBroadcaster
        Implements IXDBroadcaster

        Private Shared m_sent As Integer

        Public Sub SendToChannel(ByVal channelName As String, ByVal message As String) Implements IXDBroadcaster.SendToChannel
            Dim folder As String = ChannelFolder(channelName)
            If Not System.IO.Directory.Exists(folder) Then Exit Sub
            ' Named by time and then by this sender's own count, so a mailbox reads them in order.
            Dim name As String = DateTime.UtcNow.Ticks.ToString("D19") & "-" & Threading.Interlocked.Increment(m_sent).ToString("D10") & "-" & Guid.NewGuid().ToString("N")
            For Each mailbox As String In System.IO.Directory.GetDirectories(folder)
                ' Written aside, then moved in, so the listener never reads half a message.
                Dim partFile As String = System.IO.Path.Combine(mailbox, name & ".tmp")
                Try
                    System.IO.File.WriteAllText(partFile, message, System.Text.Encoding.UTF8)
                    System.IO.File.Move(partFile, System.IO.Path.Combine(mailbox, name & ".msg"))
                Catch ex As System.IO.IOException
                    ' The listener went away meanwhile.
                End Try
            Next
        End Sub
    End Class

    Friend Class MailboxListener
        Implements IXDListener

        Public Event MessageReceived(ByVal sender As Object, ByVal e As XDMessaging.Entities.Listeners.XDMessageEventArgs) Implements IXDListener.MessageReceived

        Private m_mailboxes As New Dictionary(Of String, String)
        Private m_context As System.Threading.SynchronizationContext = System.Threading.SynchronizationContext.Current
        Private m_polling As Boolean = True
        Private m_lock As New Object

        ' A thread of its own polls every 100 ms.
        Public Sub New()
            Dim poller As New System.Threading.Thread(Sub()
                                                          Do While m_polling
                                                              System.Threading.Thread.Sleep(100)
                                                              Poll()
                                                          Loop
                                                      End Sub)
            poller.IsBackground = True
            poller.Start()
        End Sub

        Public Sub RegisterChannel(ByVal channelName As String) Implements IXDListener.RegisterChannel
            SyncLock m_lock
                If m_mailboxes.ContainsKey(channelName) Then Exit Sub
                Dim mailbox As String = System.IO.Path.Combine(ChannelFolder(channelName), Process.GetCurrentProcess().Id & "-" & Guid.NewGuid().ToString("N"))
                System.IO.Directory.CreateDirectory(mailbox)
                m_mailboxes(channelName) = mailbox
            End SyncLock
        End Sub

        Private Sub Poll()
            Dim received As New List(Of XDMessaging.Entities.Listeners.XDMessageEventArgs)
            SyncLock m_lock
                For Each channel As KeyValuePair(Of String, String) In m_mailboxes
                    If Not System.IO.Directory.Exists(channel.Value) Then Continue For
                    Dim files() As String = System.IO.Directory.GetFiles(channel.Value, "*.msg")
                    Array.Sort(files, StringComparer.Ordinal)
                    For Each messageFile As String In files
                        Try
                            Dim message As String = System.IO.File.ReadAllText(messageFile, System.Text.Encoding.UTF8)
                            System.IO.File.Delete(messageFile)
                            received.Add(New XDMessaging.Entities.Listeners.XDMessageEventArgs(New XDMessaging.Entities.Listeners.DataGram(message)))
                        Catch ex As System.IO.IOException
                        End Try
                    Next
                Next
            End SyncLock
            For Each e As XDMessaging.Entities.Listeners.XDMessageEventArgs In received
                If m_context Is Nothing Then
                    RaiseEvent MessageReceived(Me, e)
                Else
                    m_context.Post(Sub(args As Object) RaiseEvent MessageReceived(Me, CType(args, XDMessaging.Entities.Listeners.XDMessageEventArgs)), e)
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock m_lock
                m_polling = False
                For Each mailbox As String In m_mailboxes.Values
                    Try
                        System.IO.Directory.Delete(mailbox, True)
                    Catch ex As System.IO.IOException
                    End Try
                Next
                m_mailboxes.Clear()
            End SyncLock
        End Sub
    End Class
End Namespace

Namespace XDMessaging.Entities.Listeners
    Public Class DataGram
        Public ReadOnly Property Message As String

        Public Sub New(ByVal message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class XDMessageEventArgs
        Inherits EventArgs

        Public ReadOnly Property DataGram As DataGram

        Public Sub New(ByVal dataGram As DataGram)
            Me.DataGram = dataGram
        End Sub
    End Class
End Namespace
