' Runs the forms the tests open on one UI thread, drives them step by step while they are shown,
' and catches every message box: its text is kept in Boxes and the box is answered with OK.
Public Module Ui
    Public ReadOnly Boxes As New List(Of String)
    Private m_invoker As Control
    Private m_steps As New Queue(Of Func(Of Boolean))
    Private m_deadline As DateTime

    Private Sub Start()
        If m_invoker IsNot Nothing Then Exit Sub
        Dim ready As New Threading.ManualResetEvent(False)
        Dim thread As New Threading.Thread(
            Sub()
                m_invoker = New Control()
                m_invoker.CreateControl()
                Dim timer As New Timer With {.Interval = 100}
                AddHandler timer.Tick, AddressOf Tick
                timer.Start()
                ready.Set()
                Application.Run()
            End Sub)
        thread.IsBackground = True
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.Start()
        ready.WaitOne()
    End Sub

    ' Runs action on the UI thread and waits for it; a step left undone after 30 s fails the run.
    Public Sub Run(ByVal action As Action)
        Start()
        Dim failure As Exception = Nothing
        m_invoker.Invoke(Sub()
                             Boxes.Clear()
                             m_steps.Clear()
                             m_deadline = DateTime.Now.AddSeconds(30)
                             Try
                                 action()
                             Catch ex As Exception
                                 failure = ex
                             End Try
                         End Sub)
        If failure IsNot Nothing Then Throw New Exception(failure.ToString())
        If m_steps.Count > 0 Then Throw New Exception(m_steps.Count & " step(s) never ran; boxes: " & String.Join(" | ", Boxes))
    End Sub

    ' Queues steps that run while a dialog is shown: each is retried every 100 ms until it returns True.
    Public Sub Steps(ByVal ParamArray actions() As Func(Of Boolean))
        For Each a As Func(Of Boolean) In actions
            m_steps.Enqueue(a)
        Next
    End Sub

    ' The open form of type T, or Nothing.
    Public Function Open(Of T As Form)() As T
        For Each f As Form In Application.OpenForms
            If TypeOf f Is T AndAlso f.Visible Then Return CType(f, T)
        Next
        Return Nothing
    End Function

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
            If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible Then
                Dim field As Reflection.FieldInfo = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Boxes.Add(CStr(field.GetValue(f)))
                f.DialogResult = DialogResult.OK
            End If
        Next
        If m_steps.Count > 0 Then
            Dim done As Boolean
            Try
                done = m_steps.Peek()()
            Catch ex As Exception
                Boxes.Add("Step failed: " & ex.ToString())
                done = True
            End Try
            If done Then m_steps.Dequeue()
        End If
        If m_steps.Count > 0 And DateTime.Now > m_deadline Then
            Boxes.Add("Timed out")
            For Each f As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
                If f.Modal Then f.DialogResult = DialogResult.Cancel
            Next
        End If
    End Sub
End Module
