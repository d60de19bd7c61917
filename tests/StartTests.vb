Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' All tests share Module1's fields and the EncSecure mutex, so the assembly runs them one at a
''' time.
''' </summary>
Public Class StartTests
    Private ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    <Fact>
    Sub MainEncryptsTheGivenFilesAndDecryptsThemBack()
        Dim a As String = Path.Combine(Dir, "a.txt"), b As String = Path.Combine(Dir, "b.txt")
        System.IO.File.WriteAllText(a, "hello")
        System.IO.File.WriteAllText(b, "world")

        ' Only Form4 gets a step; Form2 finishes by itself.
        Assert.Equal({"Form4"}, Answer.Run(Sub() Module1.Main({a, b}), Answer.Type("secret")))
        Assert.True(EncOrDec)
        Assert.Equal(1, SecuLevel)
        Assert.Equal("""" & a & """ """ & b & """", FilePath)

        '暗号化ファイル: Rijndael (鍵とブロック 256 ビット、IV = 鍵) で、名前の長さ 1 バイト、名前、内容
        Dim Key() As Byte = Security.Cryptography.SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("secret"))
        ' A 256-bit block takes a 32-byte IV, which is why the 32-byte key can also serve as the
        ' IV.
        Dim AES As New RijndaelManaged With {.BlockSize = 256, .Key = Key, .IV = Key}
        ' Only the first 32-byte block is decrypted. Its padding is stripped, leaving 1 + 5 + 5 =
        ' 11 bytes: Chr(5) for the five-character name "a.txt", then the name, then hello.
        Dim Plain() As Byte = AES.CreateDecryptor().TransformFinalBlock(System.IO.File.ReadAllBytes(a & ".esa"), 0, 32)
        Assert.Equal(Encoding.UTF8.GetBytes(Chr(5) & "a.txthello"), Plain)

        ' Deleting the originals means decryption must recreate them.
        System.IO.File.Delete(a)
        System.IO.File.Delete(b)
        Assert.Equal({"Form4"}, Answer.Run(Sub() Module1.Main({a & ".esa", b & ".esa"}), Answer.Type("secret")))
        Assert.False(EncOrDec)
        Assert.Equal("hello", System.IO.File.ReadAllText(a))
        Assert.Equal("world", System.IO.File.ReadAllText(b))
    End Sub

    <Fact>
    Sub MainEndsWithAMessageWithoutFilesOrWhenAlreadyRunningAndWhenForm4IsCancelled()
        Dim a As String = Path.Combine(Dir, "a.txt")
        System.IO.File.WriteAllText(a, "hello")

        Assert.Equal({"MessageBoxForm"}, Answer.Run(Sub() Module1.Main({}), Answer.CloseBox))

        ' A mutex held here makes createdNew False in Main.
        Using Running As New Mutex(True, "EncSecure")
            Assert.Equal({"MessageBoxForm"}, Answer.Run(Sub() Module1.Main({a}), Answer.CloseBox))
            ' The mutex is released before disposal because this thread owns it.
            Running.ReleaseMutex()
        End Using

        Assert.Equal({"Form4"}, Answer.Run(Sub() Module1.Main({a}), Answer.Cancel))
        ' Cancelling Form4 leaves only a.txt, with no .esa file.
        Assert.Equal({"a.txt"}, Directory.GetFiles(Dir).Select(AddressOf Path.GetFileName))
    End Sub
End Class
