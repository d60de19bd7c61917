Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

''' <summary>
''' Progress window that runs a whole batch on a background thread started at load. Depending on
''' EncOrDec, it encrypts or decrypts each entry of File from 1 to FileCount1. It can then delete
''' the source files in one of three ways: plain deletion, zero overwrite plus random rename, or
''' handing off to the program at ProDeleterPath. Every fatal condition hides the form, closes
''' mutexObject, shows a message and ends the process with End, so files after the failing one are
''' left untouched.
''' </summary>
Public Class Form2
    ''' <summary>
    ''' The thread is created when the form is constructed but only started in Form2_Load.
    ''' Button1_Click aborts it, which is why MainProcess catches ThreadAbortException.
    ''' </summary>
    Dim th As New Thread(AddressOf MainProcess)
    ''' <summary>
    ''' Holds the path currently being written or deleted. Button1_Click reads its extension after a
    ''' cancel to decide what to remove, so each phase sets it before touching a file.
    ''' </summary>
    Dim OutFileName As String
    ''' <summary>
    ''' A field rather than a local so Button1_Click can close the handle an aborted worker left
    ''' open before it deletes the partial file.
    ''' </summary>
    Dim fsOut As FileStream
    ''' <summary>
    ''' The worker's current 1-based file index, shared with the rest of the form. The progress
    ''' titles read it, and Button1_Click uses it as the upper bound of source files to delete on
    ''' cancel.
    ''' </summary>
    Dim FileCount2 As Integer

    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Load runs after the form's handle exists, which the worker's Invoke calls depend on.
        th.Start()
        ' Button1 is the only user way out, because FormClosing refuses user closes.
        Button1.Select()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Hide, Show, Activate and control updates go through Invoke, but
    ''' MsgBox is called directly from this thread. After the selected phases finish it calls
    ''' Application.Exit, so the form serves a single batch.
    ''' </summary>
    Private Sub MainProcess()
        If EncOrDec Then
            For FileCount2 = 1 To FileCount1
                ' The title shows position as current/total, for example "（ 2/5 ）" while the
                ' second of five files is processed.
                Invoke(New MethodInvoker(Sub() Me.Text = "EncSecure 暗号化処理進捗状況（ " & FileCount2 & "/" & FileCount1 & " ）"))
                Invoke(New MethodInvoker(Sub() ProgressBar1.Value = 0))
                Invoke(New MethodInvoker(Sub() Label1.Text = "0%"))

                ' This check and the following ones run before any output exists, so ending the
                ' process here leaves no partial .esa for this file.
                If Not System.IO.File.Exists(File(FileCount2)) Then
                    Me.Hide()
                    mutexObject.Close()
                    MsgBox("指定されたファイルが存在しません。" & vbNewLine & _
                           "このファイル、及び以降のファイルを処理せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                    End
                End If

                ' The first test limits the full path to 255 characters. The second keeps the
                ' UTF-8 file name within 255 bytes because its length is stored in a single Byte
                ' in the header below, where a larger count would not fit.
                If File(FileCount2).Length > 255 Or Encoding.UTF8.GetByteCount(Path.GetFileName(File(FileCount2))) > 255 Then
                    Me.Hide()
                    mutexObject.Close()
                    MsgBox("ファイルパスが長過ぎるため処理できません。" & vbNewLine & _
                           "このファイル、及び以降のファイルを処理せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                    End
                End If

                ' A fresh RijndaelManaged is built per file, with the block size equal to the key
                ' size and the IV taken from the same EncKey bytes. The decrypt branch builds its
                ' transform the same way and must stay in step with this.
                Dim encryptor As ICryptoTransform
                Dim AES As New RijndaelManaged
                AES.Key = EncKey
                AES.BlockSize = AES.KeySize
                ' The IV is assigned after BlockSize because changing the block size discards any
                ' IV already set.
                AES.IV = EncKey
                encryptor = AES.CreateEncryptor

                Dim fsIn As FileStream
                Try
                    ' Opened read-only. Any failure here is reported as the file being in use by
                    ' another application, whatever the actual cause.
                    fsIn = New FileStream(File(FileCount2), FileMode.Open, FileAccess.Read)
                Catch
                    Me.Hide()
                    mutexObject.Close()
                    MsgBox("他のアプリケーションが使用中のファイルのため処理できません。" & vbNewLine & _
                           "このファイル、及び以降のファイルを処理せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                    End
                End Try

                ' Output goes beside the source with ".esa" appended, so "report.txt" becomes
                ' "report.txt.esa". An existing file of that name stops the batch instead of being
                ' overwritten.
                OutFileName = File(FileCount2) & ".esa"
                If System.IO.File.Exists(OutFileName) Then
                    Me.Hide()
                    mutexObject.Close()
                    MsgBox("同じフォルダ内に同名の暗号化済みファイルが" & vbNewLine & _
                           "存在するため処理できません。" & vbNewLine & _
                           "このファイル、及び以降のファイルを処理せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                    End
                End If
                Dim cs As CryptoStream
                Dim FileName() As Byte
                Dim FileNameLength(0) As Byte
                Try
                    ' From the moment this file is created a cancel deletes it, since OutFileName
                    ' already ends in .esa.
                    fsOut = New FileStream(OutFileName, FileMode.Create, FileAccess.Write)
                    cs = New CryptoStream(fsOut, encryptor, CryptoStreamMode.Write)
                    ' Encrypted layout: one byte holding the UTF-8 name length, then the name
                    ' bytes, then the file content, all passed through the cipher. The decrypt
                    ' branch reads them back in this order. For example, "a.txt" gives a header
                    ' byte of 5 followed by five name bytes.
                    FileName = Encoding.UTF8.GetBytes(Path.GetFileName(File(FileCount2)))
                    FileNameLength(0) = FileName.Length
                    cs.Write(FileNameLength, 0, 1)
                    cs.Write(FileName, 0, FileName.Length)

                    ' Copies in 1024-byte chunks. ReadTotal grows by 1024 per pass whatever
                    ' readBytes was, so during the progress calculation it is the offset where the
                    ' current chunk started.
                    Dim data(1023) As Byte
                    Dim readBytes As Integer
                    Dim TotalBytes As Long
                    Dim ReadTotal As Long
                    Dim Progress As Integer
                    TotalBytes = fsIn.Length
                    ReadTotal = 0
                    Progress = 0
                    ' For a 1-byte file the divisor TotalBytes - 1 would be zero, and 0/0 gives
                    ' NaN, which cannot convert to Integer. Setting TotalBytes to 0 makes the
                    ' divisor -1, so Progress stays at or below zero and the bar is left alone,
                    ' the same as for an empty file.
                    If TotalBytes = 1 Then
                        TotalBytes = 0
                    End If
                    Do
                        readBytes = fsIn.Read(data, 0, data.Length)
                        If readBytes > 0 Then
                            cs.Write(data, 0, readBytes)
                        End If
                        ' Example with a 4096-byte file: ReadTotal is 0, 1024, 2048, 3072 and 4096
                        ' on the five passes (the last reads 0 bytes), giving 0, 25, 50, 75 and
                        ' 100 percent.
                        Progress = Int(ReadTotal / (TotalBytes - 1) * 100)
                        ' The bar only moves forward. Values of 101 or more are kept off it. For a
                        ' 1500-byte file the passes give 0, 68 and then 136, and that last value
                        ' is dropped; the bar is set to 100 after the loop anyway.
                        If Progress > ProgressBar1.Value Then
                            If Progress < 101 Then
                                Invoke(New MethodInvoker(Sub() ProgressBar1.Value = Progress))
                            End If
                            ' The label shows the bar's value rather than Progress, so it never
                            ' reads above what the bar displays.
                            Invoke(New MethodInvoker(Sub() Label1.Text = ProgressBar1.Value & "%"))
                        End If
                        ReadTotal += 1024
                    Loop While readBytes > 0

                    ' The CryptoStream is closed before fsOut because closing it writes the final
                    ' padded block into fsOut. Closing fsOut first would lose that block.
                    cs.Close()
                    fsIn.Close()
                    fsOut.Close()
                    cs = Nothing
                    fsIn = Nothing
                    fsOut = Nothing
                    Invoke(New MethodInvoker(Sub() ProgressBar1.Value = 100))
                    Invoke(New MethodInvoker(Sub() Label1.Text = "100%"))
                    ' Leaves the 100% state on screen for 100 ms before the next file resets the
                    ' bar.
                    Thread.Sleep(100)
                Catch ex As ThreadAbortException
                    Exit Sub
                Catch ex As IOException
                    Me.Hide()
                    mutexObject.Close()
                    MsgBox("ファイルの作成に失敗しました。" & vbNewLine & _
                           "対象のドライブが書き込み禁止、または容量不足です。" & vbNewLine & _
                           "このファイル、及び以降のファイルを処理せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                    End
                End Try
            Next
            ' Source-deletion phase, reached only after every file has been encrypted. With
            ' Option2 set, Option3 picks the in-place wipe or the hand-off to the external
            ' program; without Option2 the sources are deleted plainly.
            If Option1 Then
                ' Pointing OutFileName at a source file instead of the last .esa sends a cancel
                ' from here on into Button1_Click's second branch. That branch deletes the
                ' originals rather than the finished output.
                OutFileName = File(1)
                Thread.Sleep(100)
                If Option2 Then
                    If Option3 Then
                        ' A zero-filled 2048-byte buffer, used for every overwrite write and for
                        ' the dummy file.
                        Dim bytes(2047) As Byte
                        Dim writebytes As Long
                        For FileCount2 = 1 To FileCount1
                            Invoke(New MethodInvoker(Sub() ProgressBar1.Value = 0))
                            Invoke(New MethodInvoker(Sub() Label1.Text = "0%"))
                            OutFileName = File(FileCount2)
                            If Not System.IO.File.Exists(File(FileCount2)) Then
                                Me.Hide()
                                mutexObject.Close()
                                MsgBox("指定されたファイルが存在しません。" & vbNewLine & _
                                       "このファイル、及び以降のファイルを削除せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                                End
                            End If
                            ' Clears attributes such as read-only so the open for writing, and the
                            ' later Move and Delete, can succeed.
                            SetAttr(File(FileCount2), vbNormal)

                            ' The length is taken before opening, so the overwrite writes exactly
                            ' the original number of bytes and does not extend the file.
                            Dim FileLength As Long = New FileInfo(File(FileCount2)).Length
                            ' Retries until the file opens for writing or the user picks Cancel,
                            ' which ends the process. The form is hidden while the message box
                            ' shows and brought back for the retry.
                            Do
                                Try
                                    fsOut = New FileStream(File(FileCount2), FileMode.Open, FileAccess.Write)
                                    Exit Do
                                Catch
                                    Me.Hide()
                                    If MsgBox("復元防止処理の開始に失敗しました。" & vbNewLine & _
                                              "他のアプリケーションがファイルを使用中である可能性があります。", _
                                              MsgBoxStyle.RetryCancel + MsgBoxStyle.Exclamation, _
                                              "EncSecure") = MsgBoxResult.Cancel Then
                                        mutexObject.Close()
                                        End
                                    End If
                                    Me.Show()
                                    Me.Activate()
                                End Try
                            Loop

                            Invoke(New MethodInvoker(Sub() Me.Text = "EncSecure 復元防止処理進捗状況（ " & FileCount2 & "/" & FileCount1 & " ）"))
                            writebytes = 0
                            Dim Progress As Long

                            ' Writes whole 2048-byte blocks while more than 2048 bytes remain,
                            ' then the remainder. For a 5000-byte file, two blocks bring
                            ' writebytes to 4096 and the final write covers 904 bytes. A 2048-byte
                            ' file skips the loop and gets one 2048-byte write, and an empty file
                            ' gets a zero-length write.
                            Do Until (writebytes + 2048) >= FileLength
                                fsOut.Write(bytes, 0, bytes.Length)
                                ' Progress uses writebytes before the increment, so it reflects
                                ' the offset of the block just written.
                                Progress = Int(writebytes / (FileLength - 1) * 100)
                                writebytes += 2048
                                If Progress > ProgressBar1.Value Then
                                    If Progress < 101 Then
                                        Invoke(New MethodInvoker(Sub() ProgressBar1.Value = Progress))
                                    End If
                                    Invoke(New MethodInvoker(Sub() Label1.Text = ProgressBar1.Value & "%"))
                                End If
                            Loop
                            fsOut.Write(bytes, 0, FileLength - writebytes)
                            fsOut.Close()
                            Invoke(New MethodInvoker(Sub() ProgressBar1.Value = 100))
                            Invoke(New MethodInvoker(Sub() Label1.Text = "100%"))
                            Thread.Sleep(200)
                        Next

                        ' Slot 0 of File, unused by the numbered loops, is given a dummy file in
                        ' the temp folder. The rename-and-delete loop below starts at 0, so it
                        ' removes this file along with the sources.
                        File(0) = Path.GetTempPath() & "encsecure.tmp"
                        Do
                            Try
                                fsOut = New FileStream(File(0), FileMode.Create, FileAccess.Write)
                                Exit Do
                            Catch
                                Me.Hide()
                                If MsgBox("ダミーファイルの作成に失敗しました。", _
                                          MsgBoxStyle.RetryCancel + MsgBoxStyle.Exclamation, _
                                          "EncSecure") = MsgBoxResult.Cancel Then
                                    mutexObject.Close()
                                    End
                                End If
                                Me.Show()
                                Me.Activate()
                            End Try
                        Loop

                        ' Fills the dummy file with 20971520 zero bytes using the same
                        ' whole-blocks-then-remainder pattern. Because 20971520 is exactly 10240
                        ' blocks of 2048, the final write is a full 2048 bytes.
                        writebytes = 0
                        Do Until (writebytes + 2048) >= 20971520
                            fsOut.Write(bytes, 0, bytes.Length)
                            writebytes += 2048
                        Loop
                        fsOut.Write(bytes, 0, 20971520 - writebytes)
                        fsOut.Close()
                        Thread.Sleep(2000)
                        ' Each file, starting with the dummy, is renamed to a fresh random name in
                        ' its own folder and then deleted. The delete therefore acts on the random
                        ' name, not the original one.
                        For FileCount2 = 0 To FileCount1
                            OutFileName = File(FileCount2)
                            If Not System.IO.File.Exists(File(FileCount2)) Then
                                Me.Hide()
                                mutexObject.Close()
                                MsgBox("指定されたファイルが存在しません。" & vbNewLine & _
                                       "このファイル、及び以降のファイルを削除せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                                End
                            End If
                            SetAttr(File(FileCount2), vbNormal)
                            Dim FileName As String
                            ' Seeds Rnd from the system timer before any names are built.
                            Randomize()
                            ' Builds a 12-character name in which positions 1 to 8 and 10 to 12
                            ' are letters from Chr(97 + 0..25), 'a' to 'z', and position 9 is a
                            ' dot, giving a shape like "qwhzkepa.mbt". The loop repeats while that
                            ' name already exists in the folder, and writebytes is reused as the
                            ' character counter.
                            Do
                                FileName = ""
                                For writebytes = 1 To 12
                                    If writebytes = 9 Then
                                        FileName = FileName & "."
                                    Else
                                        FileName = FileName & Chr(Int(Rnd() * 26) + 97)
                                    End If
                                Next
                            Loop While System.IO.File.Exists(Path.GetDirectoryName(File(FileCount2)) & "\" & FileName)
                            System.IO.File.Move(File(FileCount2), Path.GetDirectoryName(File(FileCount2)) & "\" & FileName)
                            Thread.Sleep(100)
                            ' With a single source file, an extra second is waited between the
                            ' rename and the delete.
                            If FileCount1 = 1 Then
                                Thread.Sleep(1000)
                            End If
                            System.IO.File.Delete(Path.GetDirectoryName(File(FileCount2)) & "\" & FileName)
                        Next
                        ' This final bar update covers the whole rename phase; the bar does not
                        ' move per file during renaming.
                        Invoke(New MethodInvoker(Sub() ProgressBar1.Value = 100))
                        Invoke(New MethodInvoker(Sub() Label1.Text = ProgressBar1.Value & "%"))
                        Thread.Sleep(100)
                    Else
                        ' Before launching the external program, its file must be at most 199999
                        ' bytes and its SHA-256, as lowercase hex with BitConverter's dashes
                        ' removed, must equal one of four fixed digests. Any failure, including a
                        ' missing file, reaches the Catch through Error 1 or the I/O calls, and
                        ' the process ends without deleting anything.
                        Try
                            If New FileInfo(ProDeleterPath).Length > 199999 Then
                                Error 1
                            End If
                            Dim fs As New FileStream(ProDeleterPath, FileMode.Open, FileAccess.Read)
                            Dim sha256hash As String = BitConverter.ToString(sha256.ComputeHash(fs)). _
                                ToLower.Replace("-", String.Empty)
                            fs.Close()
                            If sha256hash <> "511d97a4e017edbba5b433f0e78cde38784e6a3662f7d9b6884ac4ec09c184e7" And _
                                sha256hash <> "5c466745d6e1a86531117194ebdc70bf0cf1bffa39495a7ad68cb80cc66321e2" And _
                                sha256hash <> "4d973b82e3e6f890018e87dbe7575b2e3cae7adfe9e7a222d4cf140211e3d331" And _
                                sha256hash <> "ad70eb722e31b3bcaa64faa86ac7c038087e349d8dfc1146c5d25fc694e26285" Then
                                Error 1
                            End If
                        Catch
                            Me.Hide()
                            mutexObject.Close()
                            MsgBox("正規の ProDeleter が見つかりません。" & vbNewLine & _
                                   "元のファイルを削除せずに処理を終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                            End
                        End Try
                        Try
                            ' The external program receives FilePath as its command line. This
                            ' form exits without waiting for it, so deleting the sources is left
                            ' to that program.
                            Process.Start(ProDeleterPath, FilePath)
                        Catch
                            Me.Hide()
                            mutexObject.Close()
                            MsgBox("ProDeleter の起動に失敗しました。" & vbNewLine & _
                                   "元のファイルを削除せずに処理を終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                            End
                        End Try
                        ' Application.Exit followed by Exit Sub skips the Application.Exit at the
                        ' end of MainProcess.
                        Application.Exit()
                        Exit Sub
                    End If
                Else
                    ' Plain deletion: each source is checked, its attributes are reset and it is
                    ' removed with File.Delete, with no overwrite.
                    For FileCount2 = 1 To FileCount1
                        OutFileName = File(FileCount2)
                        If Not System.IO.File.Exists(File(FileCount2)) Then
                            Me.Hide()
                            mutexObject.Close()
                            MsgBox("指定されたファイルが存在しません。" & vbNewLine & _
                                   "このファイル、及び以降のファイルを削除せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                            End
                        End If
                        SetAttr(File(FileCount2), vbNormal)
                        System.IO.File.Delete(File(FileCount2))
                    Next
                End If
            End If
        Else
            ' Mirrors the encrypt loop, except that bytes are pulled through the cipher from the
            ' .esa file and written plainly to the restored file.
            For FileCount2 = 1 To FileCount1
                Invoke(New MethodInvoker(Sub() Me.Text = "EncSecure 復号化処理進捗状況（ " & FileCount2 & "/" & FileCount1 & " ）"))
                Invoke(New MethodInvoker(Sub() ProgressBar1.Value = 0))
                Invoke(New MethodInvoker(Sub() Label1.Text = "0%"))

                If Not System.IO.File.Exists(File(FileCount2)) Then
                    Me.Hide()
                    mutexObject.Close()
                    MsgBox("指定されたファイルが存在しません。" & vbNewLine & _
                           "このファイル、及び以降のファイルを処理せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                    End
                End If

                ' Built the same way as the encryptor, so decryption works only when EncKey
                ' matches the key used at encryption time.
                Dim decryptor As ICryptoTransform
                Dim AES As New RijndaelManaged
                AES.Key = EncKey
                AES.BlockSize = AES.KeySize
                AES.IV = EncKey
                decryptor = AES.CreateDecryptor
                Dim fsIn As FileStream
                Try
                    fsIn = New FileStream(File(FileCount2), FileMode.Open, FileAccess.Read)
                Catch
                    Me.Hide()
                    mutexObject.Close()
                    MsgBox("他のアプリケーションが使用中のファイルのため処理できません。" & vbNewLine & _
                           "このファイル、及び以降のファイルを処理せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                    End
                End Try
                ' In read mode, decryption happens as bytes are pulled. A wrong key usually
                ' surfaces as an exception on the final block, handled by the last Catch below.
                Dim cs As New CryptoStream(fsIn, decryptor, CryptoStreamMode.Read)
                Try
                    Dim FileNameLengthByte(0) As Byte
                    ' Reads back the header written by the encrypt branch: the first decrypted
                    ' byte is the name length, 0 to 255, followed by that many name bytes. A
                    ' length of 0 gives an empty array, since FileNameByte(-1) declares no
                    ' elements.
                    cs.Read(FileNameLengthByte, 0, 1)
                    Dim FileNameLength As Integer = FileNameLengthByte(0)
                    Dim FileNameByte(FileNameLength - 1) As Byte
                    cs.Read(FileNameByte, 0, FileNameLength)
                    ' The restored file goes into the folder of the .esa file. Path.GetFileName
                    ' keeps only the part of the stored name after its last directory separator.
                    OutFileName = Path.GetDirectoryName(File(FileCount2)) & "\" & Path.GetFileName(Encoding.UTF8.GetString(FileNameByte))

                    If System.IO.File.Exists(OutFileName) Then
                        Me.Hide()
                        mutexObject.Close()
                        MsgBox("同じフォルダ内に同名のファイルが" & vbNewLine & _
                               "存在するため処理できません。" & vbNewLine & _
                               "このファイル、及び以降のファイルを処理せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                        End
                    End If

                    ' Created only after the existence check, so an existing file of that name
                    ' ends the batch instead of being replaced. OutFileName without .esa now marks
                    ' this as a partial output for Button1_Click.
                    fsOut = New FileStream(OutFileName, FileMode.Create, FileAccess.Write)
                    Dim data(1023) As Byte
                    Dim readBytes As Integer
                    ' An estimate used only by the progress bar: the encrypted file's size minus
                    ' the name length. For a file produced by the encrypt branch it also counts
                    ' the header byte and the padding, so it is at least 2 and the divisor below
                    ' is never zero.
                    Dim TotalBytes As Long = New FileInfo(File(FileCount2)).Length - FileNameLength
                    Dim ReadTotal As Long
                    Dim Progress As Integer
                    ReadTotal = 0
                    Progress = 0

                    Do
                        readBytes = cs.Read(data, 0, data.Length)
                        If readBytes > 0 Then
                            fsOut.Write(data, 0, readBytes)
                        End If
                        Progress = Int(ReadTotal / (TotalBytes - 1) * 100)
                        If Progress > ProgressBar1.Value Then
                            If Progress < 101 Then
                                Invoke(New MethodInvoker(Sub() ProgressBar1.Value = Progress))
                            End If
                            Invoke(New MethodInvoker(Sub() Label1.Text = ProgressBar1.Value & "%"))
                        End If
                        ReadTotal += 1024
                    Loop While readBytes > 0

                    cs.Close()
                    fsIn.Close()
                    fsOut.Close()
                    cs = Nothing
                    fsIn = Nothing
                    fsOut = Nothing
                    Invoke(New MethodInvoker(Sub() ProgressBar1.Value = 100))
                    Invoke(New MethodInvoker(Sub() Label1.Text = "100%"))
                    Thread.Sleep(100)
                Catch ex As ThreadAbortException
                    Exit Sub
                Catch ex As IOException
                    Me.Hide()
                    mutexObject.Close()
                    MsgBox("ファイルの作成に失敗しました。" & vbNewLine & _
                           "対象のドライブが書き込み禁止、または容量不足です。" & vbNewLine & _
                           "このファイル、及び以降のファイルを処理せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                    End
                Catch
                    Me.Hide()

                    fsIn.Close()
                    Try
                        fsOut.Close()
                        Thread.Sleep(100)
                        System.IO.File.Delete(OutFileName)
                    Catch
                    End Try

                    mutexObject.Close()
                    MsgBox("復号化に失敗しました。" & vbNewLine & _
                           "パスワード、またはキーファイルが正しくありません。" & vbNewLine & _
                           "このファイル、及び以降のファイルを処理せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                    End
                End Try
            Next
            ' Deletion phase for the .esa sources after decryption. It has the same structure as
            ' the encrypt side, with Option5, Option6 and Option7 in place of Option1, Option2 and
            ' Option3.
            If Option5 Then
                ' As on the encrypt side, this makes a cancel from here on delete the .esa
                ' sources, not the restored files.
                OutFileName = File(1)
                Thread.Sleep(100)
                If Option6 Then
                    If Option7 Then
                        Dim bytes(2047) As Byte
                        Dim writebytes As Long
                        For FileCount2 = 1 To FileCount1
                            Invoke(New MethodInvoker(Sub() ProgressBar1.Value = 0))
                            Invoke(New MethodInvoker(Sub() Label1.Text = "0%"))
                            OutFileName = File(FileCount2)
                            If Not System.IO.File.Exists(File(FileCount2)) Then
                                Me.Hide()
                                mutexObject.Close()
                                MsgBox("指定されたファイルが存在しません。" & vbNewLine & _
                                       "このファイル、及び以降のファイルを削除せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                                End
                            End If
                            SetAttr(File(FileCount2), vbNormal)

                            Dim FileLength As Long = New FileInfo(File(FileCount2)).Length
                            Do
                                Try
                                    fsOut = New FileStream(File(FileCount2), FileMode.Open, FileAccess.Write)
                                    Exit Do
                                Catch
                                    Me.Hide()
                                    If MsgBox("復元防止処理の開始に失敗しました。" & vbNewLine & _
                                              "他のアプリケーションがファイルを使用中である可能性があります。", _
                                              MsgBoxStyle.RetryCancel + MsgBoxStyle.Exclamation, _
                                              "EncSecure") = MsgBoxResult.Cancel Then
                                        mutexObject.Close()
                                        End
                                    End If
                                    Me.Show()
                                    Me.Activate()
                                End Try
                            Loop

                            Invoke(New MethodInvoker(Sub() Me.Text = "EncSecure 復元防止処理進捗状況（ " & FileCount2 & "/" & FileCount1 & " ）"))
                            writebytes = 0
                            Dim Progress As Long
                            Invoke(New MethodInvoker(Sub() ProgressBar1.Value = 0))
                            Invoke(New MethodInvoker(Sub() Label1.Text = "0%"))

                            ' Same block-then-remainder overwrite as the encrypt side; a 5000-byte
                            ' .esa gets two 2048-byte writes and one of 904.
                            Do Until (writebytes + 2048) >= FileLength
                                fsOut.Write(bytes, 0, bytes.Length)
                                Progress = Int(writebytes / (FileLength - 1) * 100)
                                writebytes += 2048
                                If Progress > ProgressBar1.Value Then
                                    If Progress < 101 Then
                                        Invoke(New MethodInvoker(Sub() ProgressBar1.Value = Progress))
                                    End If
                                    Invoke(New MethodInvoker(Sub() Label1.Text = ProgressBar1.Value & "%"))
                                End If
                            Loop
                            fsOut.Write(bytes, 0, FileLength - writebytes)
                            fsOut.Close()
                            Invoke(New MethodInvoker(Sub() ProgressBar1.Value = 100))
                            Invoke(New MethodInvoker(Sub() Label1.Text = "100%"))
                            Thread.Sleep(200)
                        Next

                        ' Same dummy temp file as the encrypt side, again stored in slot 0 so the
                        ' rename loop removes it.
                        File(0) = Path.GetTempPath() & "encsecure.tmp"
                        Do
                            Try
                                fsOut = New FileStream(File(0), FileMode.Create, FileAccess.Write)
                                Exit Do
                            Catch
                                Me.Hide()
                                If MsgBox("ダミーファイルの作成に失敗しました。", _
                                          MsgBoxStyle.RetryCancel + MsgBoxStyle.Exclamation, _
                                          "EncSecure") = MsgBoxResult.Cancel Then
                                    mutexObject.Close()
                                    End
                                End If
                                Me.Show()
                                Me.Activate()
                            End Try
                        Loop

                        writebytes = 0
                        Do Until (writebytes + 2048) >= 20971520
                            fsOut.Write(bytes, 0, bytes.Length)
                            writebytes += 2048
                        Loop
                        fsOut.Write(bytes, 0, 20971520 - writebytes)
                        fsOut.Close()
                        Thread.Sleep(2000)
                        ' Renames and deletes the dummy and every .esa source, exactly as on the
                        ' encrypt side.
                        For FileCount2 = 0 To FileCount1
                            OutFileName = File(FileCount2)
                            If Not System.IO.File.Exists(File(FileCount2)) Then
                                Me.Hide()
                                mutexObject.Close()
                                MsgBox("指定されたファイルが存在しません。" & vbNewLine & _
                                       "このファイル、及び以降のファイルを削除せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                                End
                            End If
                            SetAttr(File(FileCount2), vbNormal)
                            Dim FileName As String
                            Randomize()
                            Do
                                FileName = ""
                                For writebytes = 1 To 12
                                    If writebytes = 9 Then
                                        FileName = FileName & "."
                                    Else
                                        FileName = FileName & Chr(Int(Rnd() * 26) + 97)
                                    End If
                                Next
                            Loop While System.IO.File.Exists(Path.GetDirectoryName(File(FileCount2)) & "\" & FileName)
                            System.IO.File.Move(File(FileCount2), Path.GetDirectoryName(File(FileCount2)) & "\" & FileName)
                            Thread.Sleep(100)
                            If FileCount1 = 1 Then
                                Thread.Sleep(1000)
                            End If
                            System.IO.File.Delete(Path.GetDirectoryName(File(FileCount2)) & "\" & FileName)
                        Next
                        Invoke(New MethodInvoker(Sub() ProgressBar1.Value = 100))
                        Invoke(New MethodInvoker(Sub() Label1.Text = ProgressBar1.Value & "%"))
                        Thread.Sleep(100)
                    Else
                        ' Same size and digest gate as on the encrypt side before the external
                        ' program is started.
                        Try
                            If New FileInfo(ProDeleterPath).Length > 199999 Then
                                Error 1
                            End If
                            Dim fs As New FileStream(ProDeleterPath, FileMode.Open, FileAccess.Read)
                            Dim sha256hash As String = BitConverter.ToString(sha256.ComputeHash(fs)). _
                                ToLower.Replace("-", String.Empty)
                            fs.Close()
                            If sha256hash <> "511d97a4e017edbba5b433f0e78cde38784e6a3662f7d9b6884ac4ec09c184e7" And _
                                sha256hash <> "5c466745d6e1a86531117194ebdc70bf0cf1bffa39495a7ad68cb80cc66321e2" And _
                                sha256hash <> "4d973b82e3e6f890018e87dbe7575b2e3cae7adfe9e7a222d4cf140211e3d331" And _
                                sha256hash <> "ad70eb722e31b3bcaa64faa86ac7c038087e349d8dfc1146c5d25fc694e26285" Then
                                Error 1
                            End If
                        Catch
                            Me.Hide()
                            mutexObject.Close()
                            MsgBox("正規の ProDeleter が見つかりません。" & vbNewLine & _
                                   "元のファイルを削除せずに処理を終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                            End
                        End Try
                        Try
                            Process.Start(ProDeleterPath, FilePath)
                        Catch
                            Me.Hide()
                            mutexObject.Close()
                            MsgBox("ProDeleter の起動に失敗しました。" & vbNewLine & _
                                   "元のファイルを削除せずに処理を終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                            End
                        End Try
                        Application.Exit()
                        Exit Sub
                    End If
                Else
                    ' Plain deletion of the .esa sources without overwriting.
                    For FileCount2 = 1 To FileCount1
                        OutFileName = File(FileCount2)
                        If Not System.IO.File.Exists(File(FileCount2)) Then
                            Me.Hide()
                            mutexObject.Close()
                            MsgBox("指定されたファイルが存在しません。" & vbNewLine & _
                                   "このファイル、及び以降のファイルを削除せずに終了します。", MsgBoxStyle.Exclamation, "EncSecure")
                            End
                        End If
                        SetAttr(File(FileCount2), vbNormal)
                        System.IO.File.Delete(File(FileCount2))
                    Next
                End If
            End If
        End If
        ' Ends the application once all selected phases have completed.
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Cancel handler. It disables itself against a second click, aborts the worker and pumps
    ''' messages while waiting. The pumping lets any Invoke the worker is blocked in run on this
    ''' thread, so the worker can reach the abort.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Button1.Enabled = False
        Try
            th.Abort()
            While th.IsAlive
                Application.DoEvents()
                Thread.Sleep(1)
            End While
            ' Releases a handle the aborted worker may have left open. If fsOut is Nothing, the
            ' empty Catch absorbs the exception.
            fsOut.Close()
        Catch
        End Try

        Thread.Sleep(100)
        Try
            ' First branch: OutFileName is a partial output (an .esa while encrypting, a non-.esa
            ' while decrypting), so only that file is deleted. Second branch: OutFileName is a
            ' source set by a deletion phase. The OutFileName <> "" test stops the encrypt side
            ' from deleting anything when no output was started.
            If (EncOrDec And Path.GetExtension(OutFileName) = ".esa") Or _
                (Not EncOrDec And Path.GetExtension(OutFileName) <> ".esa") Then
                SetAttr(OutFileName, vbNormal)
                System.IO.File.Delete(OutFileName)
            ElseIf (EncOrDec And Path.GetExtension(OutFileName) <> ".esa" And OutFileName <> "") Or _
                (Not EncOrDec And Path.GetExtension(OutFileName) = ".esa") Then
                ' Deletes sources File(1) to File(FileCount2). For example, cancelling while the
                ' second of three files is overwritten deletes File(1) and File(2) and leaves
                ' File(3). FileCount1 is reused as the counter, so it no longer holds the total
                ' afterwards.
                For FileCount1 = 1 To FileCount2
                    SetAttr(File(FileCount1), vbNormal)
                    System.IO.File.Delete(File(FileCount1))
                Next
            End If
        Catch
        End Try

        Application.Exit()
    End Sub

    Private Sub Form2_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' User closes are cancelled, so the window closes only through Button1 or the worker
        ' finishing. Closes caused by Application.Exit have a different CloseReason and still go
        ' through.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
        End If
    End Sub

    'ワーカースレッドからの Hide/Show/Activate はフォームのスレッドで実行する
    Private Shadows Sub Hide()
        ' Invoke blocks the worker until the UI thread has hidden the form, so a MsgBox that
        ' follows appears only after the form is gone.
        Invoke(New MethodInvoker(AddressOf MyBase.Hide))
    End Sub

    Private Shadows Sub Show()
        Invoke(New MethodInvoker(AddressOf MyBase.Show))
    End Sub

    Private Shadows Sub Activate()
        Invoke(New MethodInvoker(AddressOf MyBase.Activate))
    End Sub
End Class
