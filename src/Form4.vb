Imports System.IO
Imports System.Security.Cryptography
''' <summary>
''' Collects either a password or a key file, hashes it with SHA-256 into the shared EncKey, and
''' closes with OK; Cancel or an idle timeout closes it with Cancel. EncOrDec picks encrypt or
''' decrypt wording, and the SecuLevel rules are enforced only when encrypting. At SecuLevel 2 or 3,
''' a password must pass length and character-class checks, and after a Form3 dialog PassMemo must
''' equal it. A key file is refused if it is one of Module1.File(1..FileCount1), is missing, or is
''' too large or too small. Timer1 is an idle countdown: almost every user action restarts it with
''' TimerCount at 0, and each tick wipes both text boxes.
''' </summary>
Public Class Form4

    ''' <summary>
    ''' One hasher serves both branches of Button2_Click, and each ComputeHash call yields a fresh
    ''' 32-byte digest.
    ''' </summary>
    Dim sha256 As New SHA256Managed()  'SHA256 インスタンス生成

    ''' <summary>
    ''' Counts Timer1 ticks since the last user action; Timer1_Tick cancels the form when this
    ''' reaches 6.
    ''' </summary>
    Dim TimerCount As Integer
    ''' <summary>
    ''' Index for the key-file scans; after a scan, a value greater than FileCount1 means the key
    ''' file matched no target.
    ''' </summary>
    Dim FileCount2 As Integer    'キーにされているファイル探し


    ''' <summary>
    ''' Decryption mode only relabels the form, since the designer texts are the encryption ones;
    ''' enabling Timer1 here starts the idle countdown as soon as the form opens.
    ''' </summary>
    Private Sub Form4_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'OpenFileDialog1.InitialDirectory にマイドキュメントのディレクトリを設定
        OpenFileDialog1.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal) 'マイドキュメント'

        'パスワードが表示されないようにする
        TextBox1.PasswordChar = "●"

        'EncOrDec が False の場合、メッセージを復号化用に変更する(デフォルトは暗号化用)
        If EncOrDec = False Then
            Me.Text = "EncSecure 復号化処理"
            Label7.Text = "このファイルは暗号化されています。"
            Label1.Text = "復号化するには、パスワードを入力、またはキーファイルを指定してください。"
        End If

        'ユーザーが操作上マウスを使わなくて済むように TextBox1 にフォーカスする
        TextBox1.Select()

        'タイマー機能活性化
        Timer1.Enabled = True
    End Sub

    Private Sub TextBox_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress, TextBox2.KeyPress
        'テキストボックスで Enter キーを押すと Button2 (OK)を押したことにする
        If e.KeyChar = ChrW(Keys.Enter) Then
            ' Marking Enter as handled stops it being treated as typed input; Button2_Click then
            ' runs the same checks as clicking OK.
            e.Handled = True
            Button2.PerformClick()
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The timer stays stopped while the modal file dialog is open, so time spent browsing
        ' cannot trigger the idle cancel; it restarts with a zero count.
        Timer1.Stop()

        'タイマーカウントリセット
        TimerCount = 0

        OpenFileDialog1.ShowDialog()

        Timer1.Start()
    End Sub

    '注意を促す Form4 (パスワード/キーファイル指定画面)内での MsgBox
    Private Sub Caution(ByVal msg As String)
        ' Both boxes are wiped on every warning, so rejected input must be entered again; the
        ' countdown restarts only after the message box is dismissed.
        TextBox1.Clear()
        TextBox2.Clear()
        MsgBox(msg, MsgBoxStyle.Exclamation, "EncSecure")
        Timer1.Stop()
        'タイマーカウントリセット
        TimerCount = 0

        Timer1.Start()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Restarting here means that validation failures and the confirmation step all begin from
        ' a fresh idle count.
        Timer1.Stop()
        'タイマーカウントリセット
        TimerCount = 0

        Timer1.Start()

        Dim IchiMoji As Integer   '一文字ずつチェック(固定小数点数)
        Dim code As Integer       'アスキーコード対象(Asc() で代入)

        Dim KiGouList As String   'Form4 で表示する記号種類一覧

        ' The rules below apply only when encrypting at level 2 or 3; when decrypting, or at level
        ' 1, the text is hashed as typed, even if it is empty.
        If RadioButton1.Checked = True Then 'パスワード入力が選択されている場合

            ' Level 2 needs at least 16 characters and level 3 at least 32, so a 20-character
            ' password passes level 2 but fails level 3.
            If SecuLevel > 1 And EncOrDec = True Then   'Form3 で選択したセキュリティレベル条件に従う

                'セキュリティレベル 2 ('16文字ならOK' という条件)をクリアしているか
                If SecuLevel = 2 And Len(TextBox1.Text) < 16 Then
                    Caution("現在のセキュリティレベル設定では、" & vbCrLf &
                    "パスワードは必ず 16 文字以上でなければなりません。")
                    TextBox1.Focus()
                    Exit Sub
                End If

                'セキュリティレベル 3 ('32文字ぴったり' という条件)をクリアしているか
                If SecuLevel = 3 And Len(TextBox1.Text) < 32 Then
                    Caution("現在のセキュリティレベル設定では、" & vbCrLf &
                    "パスワードは必ず 32 文字でなければなりません。")
                    TextBox1.Focus()
                    Exit Sub
                End If

                'アルファベット(大文字小文字両方)を含んでいるか
                For IchiMoji = 1 To 32 Step 1

                    ' Only the first 32 characters are scanned, and Mid past the end returns an
                    ' empty string, which ends the scan early. An inner loop that finishes without
                    ' a match leaves code one past its upper bound (91 here), and the check after
                    ' the scan reads that value.
                    If Mid(TextBox1.Text, IchiMoji, 1) = "" Then '文字がなくなったら if ループを抜ける(空の代入で終了されず、スペースで終了された場合用)
                        Exit For
                    Else

                        For code = 65 To 90 Step 1 ' 大文字
                            If Mid(TextBox1.Text, IchiMoji, 1) = Chr(code) Or
                            Mid(TextBox1.Text, IchiMoji, 1) = Chr(code + 32) Then '小文字は大文字のアスキーコード +32
                                Exit For
                            End If
                        Next code

                        ' A match exits early. For example, "a" matches at code = 65 through
                        ' Chr(65 + 32), so the scan stops with code = 65.
                        If code < 91 Then
                            Exit For '途中で break した場合は for IchiMoji も break
                        End If
                    End If
                Next IchiMoji

                ' Because the scan stops on the first match, code is 91 here only when no scanned
                ' character was a letter.
                If code = 91 Then
                    Caution("現在のセキュリティレベル設定では、パスワードには必ず" & vbCrLf &
                    "アルファベットを1文字以上含めなければなりません。" & vbCrLf &
                    "アルファベットとは以下のような文字のことです。" & vbCrLf & vbCrLf &
"ABCDEFGHIJKLMNOPQRSTUVWXYZ" & vbCrLf &
"abcdefghijklmnopqrstuvwxyz")
                    TextBox1.Focus()
                    Exit Sub
                End If

                '数字を含んでいるか
                For IchiMoji = 1 To 32 Step 1

                    If Mid(TextBox1.Text, IchiMoji, 1) = "" Then
                        Exit For
                    Else

                        ' This uses the same pattern for '0' to '9' (48 to 57); code = 58
                        ' afterwards means that no digit was found.
                        For code = 48 To 57 Step 1
                            If Mid(TextBox1.Text, IchiMoji, 1) = Chr(code) Then
                                Exit For
                            End If
                        Next code

                        If code < 58 Then
                            Exit For '途中で break した場合は for IchiMoji も break
                        End If
                    End If
                Next IchiMoji

                If code = 58 Then
                    Caution("現在のセキュリティレベル設定では、" & vbCrLf &
                    "パスワードには必ず数字を1文字以上含めなければなりません。" & vbCrLf &
"数字とは以下のような文字のことです。" & vbCrLf & vbCrLf &
"0123456789")
                    TextBox1.Focus()
                    Exit Sub
                End If

                '記号を含んでいるか
                For IchiMoji = 1 To 32 Step 1

                    If Mid(TextBox1.Text, IchiMoji, 1) = "" Then
                        Exit For
                    Else

                        ' Symbols are looked for in four ASCII ranges: 33–47, 58–64, 91–96 and
                        ' 123–126. Each later range is tried only if the one before found nothing,
                        ' so code values of 48, 65, 97 and finally 127 each mean none so far. A
                        ' space (32) does not count as a symbol.
                        For code = 33 To 47 Step 1
                            If Mid(TextBox1.Text, IchiMoji, 1) = Chr(code) Then
                                Exit For
                            End If
                        Next code

                        If code < 48 Then
                            Exit For
                        End If

                    End If
                Next IchiMoji

                If code = 48 Then

                    For IchiMoji = 1 To 32 Step 1

                        If Mid(TextBox1.Text, IchiMoji, 1) = "" Then
                            Exit For
                        Else

                            For code = 58 To 64 Step 1
                                If Mid(TextBox1.Text, IchiMoji, 1) = Chr(code) Then
                                    Exit For
                                End If
                            Next code

                            If code < 65 Then
                                Exit For
                            End If

                        End If
                    Next IchiMoji

                    If code = 65 Then

                        For IchiMoji = 1 To 32 Step 1

                            If Mid(TextBox1.Text, IchiMoji, 1) = "" Then
                                Exit For
                            Else

                                For code = 91 To 96 Step 1
                                    If Mid(TextBox1.Text, IchiMoji, 1) = Chr(code) Then
                                        Exit For
                                    End If
                                Next code

                                If code < 97 Then
                                    Exit For
                                End If

                            End If
                        Next IchiMoji

                        If code = 97 Then

                            For IchiMoji = 1 To 32 Step 1

                                If Mid(TextBox1.Text, IchiMoji, 1) = "" Then
                                    Exit For
                                Else

                                    For code = 123 To 126 Step 1
                                        If Mid(TextBox1.Text, IchiMoji, 1) = Chr(code) Then
                                            Exit For
                                        End If
                                    Next code

                                    If code < 127 Then
                                        Exit For
                                    End If

                                End If
                            Next IchiMoji

                            If code = 127 Then

                                ' This builds the 32 symbols shown in the warning from the same
                                ' ranges. IchiMoji 1–15 gives Chr(33)–Chr(47), 16–22 gives
                                ' Chr(58)–Chr(64), 23–28 gives Chr(91)–Chr(96), and 29–32 gives
                                ' Chr(123)–Chr(126). For example, IchiMoji 16 gives Chr(58), which
                                ' is ':'.
                                For IchiMoji = 1 To 32 Step 1

                                    If IchiMoji < 16 Then
                                        KiGouList = KiGouList & Chr(IchiMoji + 32)
                                    ElseIf IchiMoji < 23 Then
                                        KiGouList = KiGouList & Chr(IchiMoji + 42)
                                    ElseIf IchiMoji < 29 Then
                                        KiGouList = KiGouList & Chr(IchiMoji + 68)
                                    Else
                                        KiGouList = KiGouList & Chr(IchiMoji + 94)
                                    End If

                                Next IchiMoji

                                Caution("現在のセキュリティレベル設定では、" & vbCrLf &
                                "パスワードには必ず記号を1文字以上含めなければなりません。" & vbCrLf &
                                "記号とは以下のような文字のことです。" & vbCrLf & vbCrLf &
                                KiGouList)
                                TextBox1.Focus()
                                Exit Sub
                            End If
                        End If
                    End If
                End If

                ' A new Form3 is made for each attempt. Timer1 stays stopped while Form3 is open,
                ' so this form cannot time out underneath it.
                Dim MemoForm As New Form3

                Timer1.Stop()
                'タイマーカウントリセット
                TimerCount = 0

                MemoForm.Timer1.Enabled = True   'Form3のタイマーをスタートさせる

                MemoForm.ShowDialog()   'パスワードメモを開く

                Timer1.Start()

                'メモされたパスワードを消す
                If Not PassMemo = TextBox1.Text Then
                    ' A mismatch discards the password so the whole entry starts over, and an
                    ' empty PassMemo gets no second warning. PassMemo is reset on both paths, so a
                    ' later attempt never compares against an old value.
                    TextBox1.Clear()
                    If Not PassMemo = "" Then   '確認も空だった場合、ダブルで注意をしない
                        Caution("パスワードが確認と一致しません。")
                    End If
                    PassMemo = ""
                    TextBox1.Focus()
                    Exit Sub
                End If
                PassMemo = ""

            End If ' if セキュリティレベル 1

            'パスワードを AES 暗号用鍵に変換
            EncKey = sha256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(TextBox1.Text))
        End If   '/パスワードなら

        ' The checks run in this order: the level rule, not a target file, the file exists, size
        ' limits, and then hashing.
        If RadioButton2.Checked = True Then  'キーファイル指定が選択されている場合

            If SecuLevel = 3 And EncOrDec = True Then  'Form3 で'32文字のパスワード指定' にしてる場合
                Caution("現在のセキュリティ設定では、" & vbCrLf &
                    "キーファイルを指定することはできません。")
                TextBox1.Focus()
                Exit Sub
            End If


            'キーファイルが暗号化対象になっていないかチェック
            For FileCount2 = 1 To FileCount1 Step 1
                ' With FileCount1 = 0, the loop body never runs and FileCount2 ends at 1, which is
                ' greater than 0, so the file passes. With three targets and a match on the
                ' second, FileCount2 stays at 2 and the file is refused. Matching is by exact path
                ' string.
                If TextBox2.Text = Module1.File(FileCount2) Then
                    Exit For
                End If
            Next FileCount2
            If FileCount2 <= FileCount1 Then
                Caution("処理対象と同じファイルを" & vbCrLf &
                "キーファイルとして指定することはできません。")
                Button1.Focus()
                Exit Sub
            End If

            'キーファイルが存在しているかチェック
            If Not System.IO.File.Exists(TextBox2.Text) Then
                Caution("指定されたキーファイルは存在しません。")
                Button1.Focus()
                Exit Sub
            End If

            'キーファイルの容量が10MB以下かチェック
            Dim KeyFileInfo As New System.IO.FileInfo(TextBox2.Text)
            ' 10485760 bytes is 10 × 1024 × 1024. The 16-byte minimum below applies only when
            ' encrypting, so decryption accepts any file up to this size, including an empty one.
            If KeyFileInfo.Length > 10485760 Then
                Caution("指定することができるキーファイルの容量は 10MB までです。")
                Button1.Focus()
                Exit Sub
            End If
            If KeyFileInfo.Length < 16 And EncOrDec = True Then
                Caution("指定することができるキーファイルの容量は 16 バイト以上です。")
                Button1.Focus()
                Exit Sub
            End If

            'キーファイルを読み込んで SHA-256 ハッシュ値を生成、鍵とする
            '※ ファイルが大きい場合、読み込みに時間がかかることがあります。
            Me.Enabled = False

            ' The form is disabled while the whole file streams through SHA-256. The Catch
            ' re-enables it before warning; on success it stays disabled while DialogResult is set
            ' to OK. Using closes the stream on both paths.
            Try
                Using FSt As New System.IO.FileStream(TextBox2.Text,
                System.IO.FileMode.Open, System.IO.FileAccess.Read)

                    ' The digest is 32 bytes whatever the file's size.
                    EncKey = sha256.ComputeHash(FSt)   'SHA-256 に変換 (生成された EncKey の値)
                End Using
            Catch
                Me.Enabled = True
                Caution("指定されたキーファイルを読み込めません。")
                Button1.Focus()
                Exit Sub
            End Try
        End If

        'Form3に OK を返す
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

    End Sub

    'どちらかがチェックされた場合
    Private Sub RadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged, RadioButton2.CheckedChanged
        ' CheckedChanged fires for both the button being cleared and the one being set, so one
        ' switch runs this handler twice; each run restarts the countdown.
        Timer1.Stop()

        'タイマーカウントリセット
        TimerCount = 0

        Timer1.Start()

        '最も複雑なセキュリティレベルになっている & 復号化でないとき
        If RadioButton2.Checked = True And SecuLevel = 3 And EncOrDec = True Then
            ' Selecting RadioButton1 re-enters this handler, which enables the password box and
            ' disables the key-file controls before the warning appears.
            RadioButton1.Select()
            Caution("現在のセキュリティ設定では、" & vbCrLf &
                    "キーファイルを指定することはできません。")
            TextBox1.Focus()
            Exit Sub
        End If

        ' Switching mode always discards what was typed in either box.
        TextBox1.Enabled = Not RadioButton2.Checked
        Button1.Enabled = RadioButton2.Checked
        TextBox2.Enabled = RadioButton2.Checked
        TextBox1.Clear()
        TextBox2.Clear()
    End Sub


    'ファイル選択ダイアログで OK をクリックしたとき
    Private Sub OpenFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk

        'キーファイルが暗号化対象になっていないかチェック
        For FileCount2 = 1 To FileCount1 Step 1
            ' This is the same target-file scan as in Button2_Click. Setting e.Cancel keeps the
            ' file dialog open so another file can be chosen, and plain MsgBox is used instead of
            ' Caution, so the boxes are not cleared.
            If OpenFileDialog1.FileName = Module1.File(FileCount2) Then
                Exit For
            End If
        Next FileCount2
        If FileCount2 <= FileCount1 Then
            e.Cancel = True
            MsgBox("処理対象と同じファイルを" & vbCrLf &
            "キーファイルとして指定することはできません。", MsgBoxStyle.Exclamation, "EncSecure")
            Exit Sub
        End If

        TextBox2.Text = OpenFileDialog1.FileName   'OpenFileDialog1 で開いたファイルの パス を TextBox2 に設定する
    End Sub

    'キーファイルのドラッグ＆ドロップを許可
    Private Sub Form4_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        ' Only file drops are accepted; anything else shows the no-drop cursor.
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    'キーファイルのドラッグ＆ドロップ時の処理
    Private Sub Form4_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        ' Dropping more than one file at once does nothing.
        Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop, False), String())

        If files.Length = 1 Then '複数ファイルではなく一つのファイルだけ選択された場合
            ' Select raises CheckedChanged, which clears TextBox2 and, at level 3 while
            ' encrypting, switches back to RadioButton1. The path is therefore written only after
            ' that handler runs, and only if key-file mode is still selected.
            RadioButton2.Select()

            If RadioButton2.Checked Then  '２つ以上の中からキーファイルボタンを押していた場合
                TextBox2.Text = files(0)
            End If
        End If
    End Sub

    'キャンセルを押した場合
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Setting DialogResult closes a form opened with ShowDialog; this handler leaves EncKey
        ' untouched.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Every tick wipes both boxes, even before the limit, so input left idle for one interval
        ' is lost; on the sixth tick without activity the form cancels itself.
        TextBox1.Clear()
        TextBox2.Clear()
        TimerCount += 1
        If TimerCount = 6 Then
            Timer1.Enabled = False   'Timerを無効にする
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs) Handles TextBox2.TextChanged, TextBox1.TextChanged
        ' Typing in either box counts as activity and restarts the countdown from zero.
        Timer1.Stop()
        'タイマーカウントリセット
        TimerCount = 0

        Timer1.Start()
    End Sub
End Class
