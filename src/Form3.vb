''' <summary>
''' Password prompt that puts the typed text in PassMemo and closes with OK, or clears PassMemo and
''' closes with OK if Timer1 ticks first; typing restarts the timer, and closing any other way is
''' refused.
''' </summary>
Public Class Form3

    Private Sub Form3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.TextBox1.PasswordChar = "●"c

        Me.TextBox1.Select()

    End Sub

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress

        ' Enter is swallowed and routed through Button1 so both submit paths behave alike.
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            Me.Button1.PerformClick()
        End If

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        PassMemo = Me.TextBox1.Text

        ' Stopping the timer prevents a later tick from overwriting PassMemo with an empty string.
        Me.Timer1.Enabled = False

        Me.DialogResult = System.Windows.Forms.DialogResult.OK

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        PassMemo = ""

        Me.Timer1.Enabled = False

        Me.DialogResult = System.Windows.Forms.DialogResult.OK

    End Sub

    Private Sub TextBox1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged

        ' Stop then Start resets the countdown, giving a full interval after each edit.
        If Me.Timer1.Enabled Then
            Me.Timer1.Stop()
            Me.Timer1.Start()
        End If

    End Sub

    Private Sub Form3_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' Blocks closing from the title bar, so only Button1 or Timer1 end the dialog.
        If Me.DialogResult <> System.Windows.Forms.DialogResult.OK Then
            e.Cancel = True
        End If

    End Sub

End Class
