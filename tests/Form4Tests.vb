Imports System.Text

Public Class Form4Tests
    ''' <summary>
    ''' Each test gets its own randomly named temp folder.
    ''' </summary>
    Private ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly Target As String = Path.Combine(Dir, "target.txt")
    Private Result As DialogResult

    Sub New()
        'Sub Main と同じように処理対象を設定する
        System.IO.File.WriteAllText(Target, "target")
        ' This gives two slots with slot 0 unused, matching Main when it is given one argument.
        ReDim File(1)
        File(1) = Target
        FileCount1 = 1
        EncOrDec = True
        SecuLevel = 1
        ' Starting from Nothing lets the tests show that a cancelled dialog never sets a key.
        EncKey = Nothing
    End Sub

    Private Function Show(ByVal ParamArray Steps() As Action(Of Form)) As List(Of String)
        ' Result is set on the UI thread and is read only after Run returns.
        Return Answer.Run(Sub() Result = New Form4().ShowDialog(), Steps)
    End Function

    Private Function Sha256Of(ByVal Data() As Byte) As Byte()
        Return Security.Cryptography.SHA256.Create().ComputeHash(Data)
    End Function

    Private Function KeyFileOf(ByVal Size As Integer) As String
        Dim Name As String = Path.Combine(Dir, "key" & Size)
        ' The key file is Size bytes long, every byte 7.
        System.IO.File.WriteAllBytes(Name, Enumerable.Repeat(CByte(7), Size).ToArray())
        Return Name
    End Function

    <Fact>
    Sub KeyIsTheSha256OfThePasswordOrOfTheKeyFile()
        ' The password is hashed from its UTF-8 bytes, so non-ASCII text works.
        Show(Answer.Type("パスワード"))
        Assert.Equal(DialogResult.OK, Result)
        Assert.Equal(Sha256Of(Encoding.UTF8.GetBytes("パスワード")), EncKey)

        Dim Key As String = KeyFileOf(16)
        Show(Answer.KeyFile(Key))
        Assert.Equal(DialogResult.OK, Result)
        Assert.Equal(Sha256Of(System.IO.File.ReadAllBytes(Key)), EncKey)

        '復号化では 16 バイト未満のキーファイルも使える
        EncOrDec = False
        ' A 15-byte key file is refused when encrypting (see KeyFilesAreRefused) but is accepted
        ' here for decryption.
        Key = KeyFileOf(15)
        Show(Answer.KeyFile(Key))
        Assert.Equal(Sha256Of(System.IO.File.ReadAllBytes(Key)), EncKey)
    End Sub

    <Fact>
    Sub KeyFilesAreRefused()
        ' Refused while encrypting: the target file itself, a missing path, a file of 10,485,761
        ' bytes (10 MiB plus one) and a file of 15 bytes.
        For Each Key As String In {Target, Path.Combine(Dir, "missing"), KeyFileOf(10485761), KeyFileOf(15)}
            ' Each refusal shows one message box and leaves Form4 open, and Form4 is then
            ' cancelled.
            Assert.Equal({"Form4", "MessageBoxForm", "Form4"}, Show(Answer.KeyFile(Key), Answer.CloseBox, Answer.Cancel))
            Assert.Equal(DialogResult.Cancel, Result)
        Next

        'セキュリティレベル 3 ではキーファイルを選べない (Mono では選んだときに両方のボタンの CheckedChanged で 2 回、OK で 1 回注意される)
        SecuLevel = 3
        Assert.Equal({"Form4", "MessageBoxForm", "MessageBoxForm", "MessageBoxForm", "Form4"},
                     Show(Answer.KeyFile(KeyFileOf(16)), Answer.CloseBox, Answer.CloseBox, Answer.CloseBox, Answer.Cancel))
        Assert.Equal(DialogResult.Cancel, Result)
        ' No key was set.
        Assert.Null(EncKey)
    End Sub

    <Fact>
    Sub PasswordRulesOfLevels2And3()
        SecuLevel = 2
        Dim Steps As New List(Of Action(Of Form))
        ' The accepted "abcdefghijklmn1~" is 16 characters long with a letter, a digit and a
        ' symbol. Against it, these are 15 characters long, lack a letter, lack a digit, or lack a
        ' symbol.
        For Each Refused As String In {"abcdefghijklm1!", "1234567890123!!!", "abcdefghijklmno!", "abcdefghijklmno1"}
            Steps.Add(Answer.Type(Refused))
            Steps.Add(Answer.CloseBox)
        Next
        Steps.Add(Answer.Type("abcdefghijklmn1~"))
        ' The second entry goes to Form3 as the confirmation.
        Steps.Add(Answer.Type("abcdefghijklmn1~"))
        ' Every refusal returns to Form4, and Form3 appears only once a password is accepted.
        Assert.Equal({"Form4", "MessageBoxForm", "Form4", "MessageBoxForm", "Form4", "MessageBoxForm", "Form4", "MessageBoxForm", "Form4", "Form3"},
                     Show(Steps.ToArray()))
        Assert.Equal(DialogResult.OK, Result)
        Assert.Equal(Sha256Of(Encoding.UTF8.GetBytes("abcdefghijklmn1~")), EncKey)

        SecuLevel = 3
        ' 26 letters, five digits and @ make 32 characters; Substring(1) drops one to leave 31,
        ' which level 3 refuses.
        Dim Good As String = "abcdefghijklmnopqrstuvwxyz01234@"
        Assert.Equal({"Form4", "MessageBoxForm", "Form4", "Form3"},
                     Show(Answer.Type(Good.Substring(1)), Answer.CloseBox, Answer.Type(Good), Answer.Type(Good)))
        Assert.Equal(DialogResult.OK, Result)

        '記号は [ ～ ` の範囲でもよい
        Assert.Equal({"Form4", "Form3"}, Show(Answer.Type("abcdefghijklmnopqrstuvwxyz01234_"), Answer.Type("abcdefghijklmnopqrstuvwxyz01234_")))
        Assert.Equal(DialogResult.OK, Result)
    End Sub

    <Fact>
    Sub ConfirmationMismatchOrTimeoutIsRefused()
        SecuLevel = 2
        Dim Good As String = "abcdefghijklmn1!"
        ' A 10 ms interval makes Form3's timer fire almost at once, which sends the flow back to
        ' Form4.
        Dim TimeOut As Action(Of Form) = Sub(f) CType(f, Form3).Timer1.Interval = 10
        ' The confirmation ends in ? instead of !, so the mismatch shows a message and returns to
        ' Form4.
        Assert.Equal({"Form4", "Form3", "MessageBoxForm", "Form4", "Form3", "Form4"},
                     Show(Answer.Type(Good), Answer.Type("abcdefghijklmn1?"), Answer.CloseBox,
                          Answer.Type(Good), TimeOut, Answer.Cancel))
        Assert.Equal(DialogResult.Cancel, Result)
        Assert.Null(EncKey)
    End Sub

    <Fact>
    Sub IdleForm4IsCancelled()
        Answer.Run(Sub()
                       Dim Idle As New Form4
                       ' With no steps given, the 20 ms timer alone closes Form4 as Cancel.
                       Idle.Timer1.Interval = 20
                       Result = Idle.ShowDialog()
                   End Sub)
        Assert.Equal(DialogResult.Cancel, Result)
        Assert.Null(EncKey)
    End Sub
End Class
