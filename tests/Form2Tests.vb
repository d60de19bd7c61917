Imports System.Text

Public Class Form2Tests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own empty, randomly named
    ''' temp folder.
    ''' </summary>
    Private ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private OffThread As Boolean   'ワーカースレッドから表示が変更された
    Private ReadOnly a As String = Path.Combine(Dir, "a.txt"), b As String = Path.Combine(Dir, "b.txt")

    Sub New()
        System.IO.File.WriteAllText(a, "hello")
        System.IO.File.WriteAllText(b, "world")
        EncKey = Security.Cryptography.SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("secret"))
        ' These options are shared module fields, so each test starts with every delete option
        ' turned off.
        Option1 = False : Option2 = False : Option3 = False
        Option5 = False : Option6 = False : Option7 = False
    End Sub

    'Sub Main と Form4 が設定したように処理対象を設定して Form2 を動かし、表示がフォームのスレッドで変更されたことを確かめる
    Private Function Process(ByVal Encrypt As Boolean, ByVal Targets() As String, ByVal ParamArray Steps() As Action(Of Form)) As List(Of String)
        EncOrDec = Encrypt
        FileCount1 = Targets.Length
        ' Prepending Nothing fills slot 0, so Targets(0) lands in File(1), as in Main.
        File = New String() {Nothing}.Concat(Targets).ToArray()
        Dim Seen As List(Of String) = Answer.Run(Sub()
                                                     Dim Progress As New Form2
                                                     ' InvokeRequired is True only when the change comes
                                                     ' from a thread other than the form's; Or keeps any
                                                     ' earlier True.
                                                     AddHandler Progress.TextChanged, Sub() OffThread = OffThread Or Progress.InvokeRequired
                                                     AddHandler Progress.Label1.TextChanged, Sub() OffThread = OffThread Or Progress.InvokeRequired
                                                     Application.Run(Progress)
                                                 End Sub, Steps)
        Assert.False(OffThread)
        Return Seen
    End Function

    Private Function FilesLeft() As String()
        ' Sorting the names makes the comparison independent of the order the directory returns
        ' them in.
        Return Directory.GetFiles(Dir).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Sub CancelRemovesTheHalfWrittenOutput()
        Dim Big As String = Path.Combine(Dir, "big.bin")
        Using fs As New FileStream(Big, FileMode.Create)
            ' The file is 64 MiB (67,108,864 bytes) so that processing is still running when the
            ' first step clicks Button1, about 300 ms in.
            fs.SetLength(64 * 1048576)
        End Using
        Assert.Equal({"Form2"}, Process(True, {Big}, Sub(f) CType(f, Form2).Button1.PerformClick()))
        ' No big.bin.esa remains after the cancel.
        Assert.Equal({"a.txt", "b.txt", "big.bin"}, FilesLeft())

        '出力ファイル名が決まる前のキャンセルでは元のファイルを残す
        Answer.Run(Sub()
                       Dim Early As New Form2
                       ' The click comes during Load, before Form2 has picked an output name.
                       AddHandler Early.Load, Sub() Early.Button1.PerformClick()
                       Application.Run(Early)
                   End Sub)
        Assert.Equal({"a.txt", "b.txt", "big.bin"}, FilesLeft())
    End Sub

    <Fact>
    Sub PlainDeleteAfterEncryptionAndAfterDecryption()
        Option1 = True
        Process(True, {a, b})
        ' With Option1 set, the originals are deleted, leaving only the .esa files.
        Assert.Equal({"a.txt.esa", "b.txt.esa"}, FilesLeft())

        Option5 = True
        ' Option1 stays True from above; decryption with Option5 removes the .esa files and
        ' restores the originals.
        Process(False, {a & ".esa", b & ".esa"})
        Assert.Equal({"a.txt", "b.txt"}, FilesLeft())
        Assert.Equal("hello", System.IO.File.ReadAllText(a))
    End Sub

    <Fact>
    Sub WipeAfterEncryptionAndAfterDecryption()
        Dim Dummy As String = Path.GetTempPath() & "encsecure.tmp"
        Option1 = True : Option2 = True : Option3 = True
        Process(True, {a, b})
        Assert.Equal({"a.txt.esa", "b.txt.esa"}, FilesLeft())
        ' Wiping done by EncSecure itself must not leave this temp file behind.
        Assert.False(System.IO.File.Exists(Dummy))

        Option5 = True : Option6 = True : Option7 = True
        Process(False, {a & ".esa", b & ".esa"})
        Assert.Equal({"a.txt", "b.txt"}, FilesLeft())
        Assert.Equal("world", System.IO.File.ReadAllText(b))
        Assert.False(System.IO.File.Exists(Dummy))
    End Sub
End Class
