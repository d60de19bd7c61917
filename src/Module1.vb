Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading

Module Module1
    Public EncOrDec As Boolean       '暗号化なら True、復号化なら False
    Public FileCount1 As Integer     '処理対象ファイル数
    Public File() As String          '処理対象ファイル (File(0) は Form2 のダミーファイル用)
    Public EncKey() As Byte          'AES 暗号用鍵
    Public SecuLevel As Integer      'セキュリティレベル (1～3)
    Public PassMemo As String        'Form3 で確認入力されたパスワード

    Public Option1 As Boolean        '暗号化後、元のファイルを削除する
    Public Option2 As Boolean        '削除時に復元防止処理を行う
    Public Option3 As Boolean        '復元防止処理を EncSecure 自身で行う (False なら ProDeleter に任せる)
    Public Option5 As Boolean        '復号化後、暗号化ファイルを削除する
    Public Option6 As Boolean        '削除時に復元防止処理を行う
    Public Option7 As Boolean        '復元防止処理を EncSecure 自身で行う (False なら ProDeleter に任せる)
    Public ProDeleterPath As String  'ProDeleter のパス
    Public FilePath As String        'ProDeleter に渡す引数 (処理対象のパスを " で囲み、空白で区切ったもの)

    Public mutexObject As Mutex      '多重起動防止
    Public sha256 As New SHA256Managed()  'SHA256 インスタンス生成

    Sub Main(ByVal CmdArgs() As String)
        '多重起動を防止する
        Dim createdNew As Boolean
        mutexObject = New Mutex(True, "EncSecure", createdNew)
        If Not createdNew Then
            ' When the mutex already existed, this thread was not given ownership of it, so it is
            ' only closed; calling ReleaseMutex without owning it would throw.
            mutexObject.Close()
            MsgBox("EncSecure は既に起動しています。", MsgBoxStyle.Exclamation, "EncSecure")
            Exit Sub
        End If

        '設定を読み込む
        Dim Settings = ConfigurationManager.AppSettings
        ' A setting that cannot be converted makes CInt or CBool throw, so Main stops before any
        ' dialog is shown.
        SecuLevel = CInt(Settings("SecuLevel"))
        Option1 = CBool(Settings("Option1"))
        Option2 = CBool(Settings("Option2"))
        Option3 = CBool(Settings("Option3"))
        Option5 = CBool(Settings("Option5"))
        Option6 = CBool(Settings("Option6"))
        Option7 = CBool(Settings("Option7"))
        ProDeleterPath = Settings("ProDeleterPath")

        'コマンドライン引数から処理対象のファイルを受け取る
        FileCount1 = CmdArgs.Length
        If FileCount1 = 0 Then
            ' Here this thread created the mutex as its owner, so it must release it before
            ' closing it.
            mutexObject.ReleaseMutex()
            mutexObject.Close()
            MsgBox("処理するファイルが指定されていません。" & vbNewLine & _
                   "ファイルを EncSecure にドラッグ＆ドロップしてください。", MsgBoxStyle.Exclamation, "EncSecure")
            Exit Sub
        End If
        ' Slot 0 is left empty; with two arguments File has indices 0 to 2, and File(1) and
        ' File(2) hold the full paths of CmdArgs(0) and CmdArgs(1).
        ReDim File(FileCount1)
        For FileCount2 As Integer = 1 To FileCount1
            File(FileCount2) = Path.GetFullPath(CmdArgs(FileCount2 - 1))
        Next
        ' Only slots 1 to FileCount1 are joined, so for a and b FilePath becomes "a" "b", each
        ' path in quotes, as StartTests checks.
        FilePath = """" & String.Join(""" """, File, 1, FileCount1) & """"

        '暗号化ファイル (.esa) なら復号化する
        EncOrDec = Path.GetExtension(File(1)) <> ".esa"

        ' Only File(1)'s extension set EncOrDec above, so every file is handled in that one mode.
        ' Form2 runs only after Form4 returns OK, by which point Form4 has set EncKey, as
        ' Form4Tests checks.
        Dim KeyForm As New Form4
        If KeyForm.ShowDialog() = DialogResult.OK Then
            Application.Run(New Form2)
        End If
        ' Reached both after Form2's message loop ends and after Form4 is cancelled, so the owned
        ' mutex is released on both paths.
        mutexObject.ReleaseMutex()
        mutexObject.Close()
    End Sub
End Module
