Imports System.Threading

'テストからダイアログに答える: プログラムを UI スレッドで動かし、一番上に開いているフォームに用意した操作を順に行う
Friend Class Answer
    'Mono では Application.Exit の終了通知が最初の UI スレッドに届くため、全ての実行を同じスレッドで行う
    Private Shared ReadOnly Work As New Concurrent.BlockingCollection(Of Action)
    ''' <summary>
    ''' Once set, every later Run throws at once, because the single UI thread is still busy with
    ''' the unfinished job.
    ''' </summary>
    Private Shared Stuck As Boolean   '終わらないプログラムが UI スレッドを塞いでいる

    Private ReadOnly Steps As Queue(Of Action(Of Form))
    ''' <summary>
    ''' A Forms timer ticks on the thread that creates it, and only while that thread pumps
    ''' messages. The instance is created inside the job, so its ticks come from the dialogs'
    ''' message loops on the UI thread.
    ''' </summary>
    Private WithEvents Timer1 As New System.Windows.Forms.Timer With {.Interval = 300}
    Private ReadOnly Seen As New List(Of String)   '操作したフォームの型名

    Private Sub New(ByVal Steps() As Action(Of Form))
        Me.Steps = New Queue(Of Action(Of Form))(Steps)
        Timer1.Start()
    End Sub

    Shared Sub New()
        ' One background consumer runs the queued jobs one at a time, in the order they were
        ' added, and does not keep the test process alive.
        Dim UiThread As New Thread(Sub()
                                       For Each Job As Action In Work.GetConsumingEnumerable()
                                           Job()
                                       Next
                                   End Sub) With {.IsBackground = True}
        UiThread.Start()
    End Sub

    'Program を動かし、操作したフォームの型名を返す
    Public Shared Function Run(ByVal Program As Action, ByVal ParamArray Steps() As Action(Of Form)) As List(Of String)
        Dim Ans As Answer = Nothing
        Dim Failure As Exception = Nothing
        If Stuck Then Throw New TimeoutException("前のプログラムが終了していません。")
        Dim Done As New ManualResetEvent(False)
        ' Ans and Failure are set on the UI thread and are read below only after Done is
        ' signalled.
        Work.Add(Sub()
                     Ans = New Answer(Steps)
                     Try
                         Program()
                     Catch ex As Exception
                         Failure = ex
                     End Try
                     ' Stopping the timer keeps leftover steps from acting on the forms of the
                     ' next run.
                     Ans.Timer1.Stop()
                     'ワーカースレッドの Application.Exit が遅れて送る終了通知を、次の実行の前に受け取っておく
                     Thread.Sleep(500)
                     Application.DoEvents()
                     Done.Set()
                 End Sub)
        ' On timeout the job may still be running, so Stuck is set to refuse later runs.
        If Not Done.WaitOne(60000) Then
            Stuck = True
            Throw New TimeoutException("プログラムが終了しません。")
        End If
        If Failure IsNot Nothing Then Throw New Exception("プログラムが例外で終了しました。", Failure)
        ' Seen lists only the steps that were actually performed; steps that were never used are
        ' not reported.
        Return Ans.Seen
    End Function

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        If Steps.Count = 0 Then
            Timer1.Stop()
            Exit Sub
        End If
        Dim Top As Form = Nothing
        ' OpenForms lists forms in the order they were opened, so the last visible one is taken as
        ' the top form, for example a message box opened from Form4.
        For Each f As Form In Application.OpenForms
            If f.Visible Then Top = f
        Next
        ' When no form is visible, the step stays queued for the next tick.
        If Top Is Nothing Then Exit Sub
        Dim StepNow As Action(Of Form) = Steps.Dequeue()
        Seen.Add(Top.GetType().Name)
        ' The form's name is recorded before its step runs, and the step is posted to run after
        ' this handler returns.
        Top.BeginInvoke(New MethodInvoker(Sub() StepNow(Top)))
    End Sub

    'メッセージボックスを閉じる
    Public Shared ReadOnly CloseBox As Action(Of Form) = Sub(f) f.Close()

    'Form4 のキャンセルを押す
    Public Shared ReadOnly Cancel As Action(Of Form) = Sub(f) CType(f, Form4).Button3.PerformClick()

    'Form4 または Form3 にパスワードを入力して OK を押す
    Public Shared Function Type(ByVal Password As String) As Action(Of Form)
        Return Sub(f)
                   ' One step serves both dialogs: Form3 confirms with Button1, and Form4 accepts
                   ' with Button2.
                   If TypeOf f Is Form3 Then
                       CType(f, Form3).TextBox1.Text = Password
                       CType(f, Form3).Button1.PerformClick()
                   Else
                       CType(f, Form4).TextBox1.Text = Password
                       CType(f, Form4).Button2.PerformClick()
                   End If
               End Sub
    End Function

    'Form4 でキーファイルを指定して OK を押す
    Public Shared Function KeyFile(ByVal FileName As String) As Action(Of Form)
        Return Sub(f)
                   ' Selects the key-file option before filling in the path and pressing OK.
                   CType(f, Form4).RadioButton2.Checked = True
                   CType(f, Form4).TextBox2.Text = FileName
                   CType(f, Form4).Button2.PerformClick()
               End Sub
    End Function
End Class
