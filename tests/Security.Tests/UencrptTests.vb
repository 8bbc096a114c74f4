Imports System.Drawing
Imports System.Text
Imports Ionic.Zip

''' <summary>
''' UENCRPT の画面を利用者と同じ操作で動かす（U1, U3, U5～U9, U12, U13）。
''' </summary>
Public Class UencrptTests
    Implements IDisposable

    Private ReadOnly SJIS As Encoding = Encoding.GetEncoding(932)
    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "uencrpt_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly InDir As String = Path.Combine(Work, "in")
    Private ReadOnly OutDir As String = Path.Combine(Work, "out")
    ''' <summary>
    ''' Kept in a field so that Dispose closes the form even when an assert fails part-way.
    ''' </summary>
    Private Main As UENCRPT.FormMain

    Public Sub New()
        Directory.CreateDirectory(InDir)
        Directory.CreateDirectory(OutDir)
        Environment.CurrentDirectory = Work
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form is disposed before Work is deleted.
        If Not IsNothing(Main) Then Main.Dispose()
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Work, True)
    End Sub

    Private Function OpenMain() As UENCRPT.FormMain
        Main = New UENCRPT.FormMain
        ' Show, not ShowDialog, so the test keeps control while the form's Load code still runs.
        Main.Show()
        Return Main
    End Function

    Private Function Ctl(Of T As Control)(name As String) As T
        Return Dialogs.Find(Of T)(Main, name)
    End Function

    ''' <summary>
    ''' 入力・出力を指定してボタンを押し、現れた画面に応答する。メッセージの本文を返す。
    ''' </summary>
    Private Function Run(input As String, output As String, button As String, ParamArray answers As Action(Of Form)()) As List(Of String)
        ' The paths are typed into the boxes as a user would type them; the Dialogs instance must
        ' exist before the click, because the click blocks until its dialogs close.
        Ctl(Of TextBox)("txtInputFile").Text = input
        Ctl(Of TextBox)("txtOutputFolder").Text = output
        Using d As New Dialogs(answers)
            Ctl(Of Button)(button).PerformClick()
            ' The list is read before Using disposes d, and it stays usable afterwards because
            ' Dispose only stops the timer.
            Return d.Messages
        End Using
    End Function

    Private Shared Function Password(pw As String) As Action(Of Form)
        ' This answer fits the password dialog: it fills txtPassword and presses btnOK.
        Return Sub(f As Form)
                   Dialogs.Find(Of TextBox)(f, "txtPassword").Text = pw
                   Dialogs.Find(Of Button)(f, "btnOK").PerformClick()
               End Sub
    End Function

    Private Function NewFile(name As String, text As String) As String
        Dim p As String = Path.Combine(InDir, name)
        File.WriteAllText(p, text, SJIS)
        Return p
    End Function

    <Fact>
    Public Sub U1_StartInModeJ()
        Dim f As New UENCRPT.FormMain
        ' The height is taken before Show, because the form is expected to be 30 pixels shorter
        ' once it is shown with the password checkbox hidden.
        Dim height As Integer = f.Height
        Main = f
        f.Show()
        Assert.False(Ctl(Of CheckBox)("chkUsePassword").Visible)
        Assert.Equal(height - 30, f.Height)
        Dim strip As StatusStrip = Ctl(Of StatusStrip)("StatusStrip1")
        Assert.Equal(Now.ToString("yyyy/MM/dd"), strip.Items("tsslDate").Text)
        strip.Items("tsslTime").Text = ""
        ' The private tick handler is called directly, so the test does not wait for the form's
        ' own timer; the regex accepts a one- or two-digit hour.
        Dialogs.Invoke(f, "_timer_Tick", f, EventArgs.Empty)
        Assert.Matches("^\d{1,2}:\d\d$", strip.Items("tsslTime").Text)
    End Sub

    <Fact>
    Public Sub U2_PathsReadOnStartAndWrittenOnClose()
        Dim ini As String = Path.Combine(Work, "UENCRPT.ini")
        ' The drive and path are stored apart, and the form is expected to join them into one
        ' text.
        IO.File.WriteAllText(ini, "[SettingInfo]" & vbCrLf & "InputDrive=C:" & vbCrLf & "InputPath=\入力\a.txt" & vbCrLf &
                             "OutputDrive=D:" & vbCrLf & "OutputPath=\out" & vbCrLf & "Password=ON" & vbCrLf, SJIS)
        OpenMain()
        Assert.Equal("C:\入力\a.txt", Ctl(Of TextBox)("txtInputFile").Text)
        Assert.Equal("D:\out", Ctl(Of TextBox)("txtOutputFolder").Text)
        Assert.True(Ctl(Of CheckBox)("chkUsePassword").Checked)
        Ctl(Of TextBox)("txtInputFile").Text = "E:\新\b.txt"
        Ctl(Of TextBox)("txtOutputFolder").Text = OutDir
        Main.Close()
        ' On close, the input is split again into drive E: and its path, the output folder is
        ' written whole with an empty drive, and the trailing CRLF leaves a final empty element.
        Assert.Equal({"[SettingInfo]", "InputDrive=E:", "InputPath=\新\b.txt", "OutputDrive=", "OutputPath=" & OutDir, "Password=ON", ""},
                     IO.File.ReadAllText(ini, SJIS).Split({vbCrLf}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub U3_InputChosenByTypingDroppingOrBrowsing()
        Dim file As String = NewFile("a.txt", "x")
        OpenMain()
        Dim input As TextBox = Ctl(Of TextBox)("txtInputFile")
        ' An upper-case .ZIP name must enable only decryption, while a folder enables only
        ' encryption.
        input.Text = Path.Combine(InDir, "b.ZIP")
        Assert.False(Ctl(Of Button)("btnEncrypt").Enabled)
        Assert.True(Ctl(Of Button)("btnDecrypt").Enabled)

        Dim drop As New DataObject(DataFormats.FileDrop, New String() {InDir})
        ' OnDragDrop is protected, so it is called through reflection with FileDrop data holding
        ' the folder path.
        Dialogs.Invoke(Main, "OnDragDrop", New DragEventArgs(drop, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        Assert.Equal(InDir, input.Text)
        Assert.True(Ctl(Of Button)("btnEncrypt").Enabled)
        Assert.False(Ctl(Of Button)("btnDecrypt").Enabled)

        ' 参照: 初期フォルダの下のファイルを選んで OK、次はキャンセル
        input.Text = Path.Combine(InDir, "none.txt")
        Using d As New Dialogs(Sub(f As Form)
                                   Dim tv As TreeView = f.Controls.OfType(Of TreeView)().First()
                                   ' The answer expects the tree to open with InDir, the folder of
                                   ' the typed path, already selected, and it picks the child
                                   ' whose Tag is the full file path.
                                   tv.SelectedNode = tv.SelectedNode.Nodes.Cast(Of TreeNode)().First(Function(n) CStr(n.Tag) = file)
                                   Assert.Equal("フォルダまたはファイルを選択してください。", f.Text)
                                   CType(f.AcceptButton, Button).PerformClick()
                               End Sub)
            Ctl(Of Button)("btnRefInputFile").PerformClick()
            Assert.Empty(d.Messages)
        End Using
        Assert.Equal(file, input.Text)
        ' With no answers, Dialogs cancels the browse dialog, and the input text must stay as it
        ' was.
        Using d As New Dialogs()
            Ctl(Of Button)("btnRefInputFile").PerformClick()
        End Using
        Assert.Equal(file, input.Text)
    End Sub

    <Fact>
    Public Sub U5_EncryptFileWithPassword()
        Dim file As String = NewFile("a.txt", "暗号化するテキスト")
        OpenMain()
        Dim messages As List(Of String) = Run(file, OutDir, "btnEncrypt", Password("pass1"))
        Assert.Equal({"暗号化を完了しました。"}, messages)
        Assert.True(IO.File.Exists(Path.Combine(OutDir, "a.txt.$uenc")))
        ' The output goes only to OutDir, and the source file is kept unchanged.
        Assert.False(IO.File.Exists(file & ".$uenc"))
        Assert.Equal("暗号化するテキスト", IO.File.ReadAllText(file, SJIS))
    End Sub

    <Fact>
    Public Sub U6_EncryptFolderWithPasswordReplacesOldZip()
        Dim src As String = Path.Combine(InDir, "docs")
        Directory.CreateDirectory(src)
        IO.File.WriteAllText(Path.Combine(src, "a.txt"), "A")
        Dim zipPath As String = Path.Combine(OutDir, "docs.zip")
        ' The old file is not a valid zip, so reading it as one below proves that it was replaced.
        IO.File.WriteAllText(zipPath, "old")
        OpenMain()
        Assert.Equal({"暗号化を完了しました。"}, Run(src, OutDir, "btnEncrypt", Password("pass1")))
        Using zip As ZipFile = ZipFile.Read(zipPath)
            Dim entry As ZipEntry = zip.Entries.First(Function(e) e.FileName.EndsWith("a.txt"))
            ' Entries of a password-protected folder are expected to use WinZip AES-256.
            Assert.Equal(EncryptionAlgorithm.WinZipAes256, entry.Encryption)
        End Using
    End Sub

    <Fact>
    Public Sub U7_DecryptFileWithPassword()
        Dim file As String = NewFile("a.txt", "復号するテキスト")
        Dim back As String = Path.Combine(Work, "back")
        Directory.CreateDirectory(back)
        OpenMain()
        Run(file, OutDir, "btnEncrypt", Password("pass1"))
        Dim messages As List(Of String) = Run(Path.Combine(OutDir, "a.txt.$uenc"), back, "btnDecrypt", Password("pass1"))
        Assert.Equal({"復号を完了しました。"}, messages)
        ' The decrypted file takes the encrypted name without the .$uenc suffix.
        Assert.Equal("復号するテキスト", IO.File.ReadAllText(Path.Combine(back, "a.txt"), SJIS))
    End Sub

    <Fact>
    Public Sub U8_DecryptZipWithPassword()
        Dim src As String = Path.Combine(InDir, "docs")
        Directory.CreateDirectory(Path.Combine(src, "sub"))
        IO.File.WriteAllText(Path.Combine(src, "sub", "b.txt"), "B")
        Dim back As String = Path.Combine(Work, "back")
        Directory.CreateDirectory(back)
        OpenMain()
        Run(src, OutDir, "btnEncrypt", Password("pass1"))
        Assert.Equal({"復号を完了しました。"}, Run(Path.Combine(OutDir, "docs.zip"), back, "btnDecrypt", Password("pass1")))
        Assert.Equal("B", IO.File.ReadAllText(Path.Combine(back, "sub", "b.txt")))
    End Sub

    <Fact>
    Public Sub U8_ZipEntryOutsideTheFolderIsRefused()
        Dim zipPath As String = Path.Combine(Work, "evil.zip")
        Using zip As New ZipFile()
            ' With the right password and AES encryption, the archive can only be refused because
            ' of its entry path.
            zip.Password = "k"
            zip.Encryption = EncryptionAlgorithm.WinZipAes256
            zip.AddEntry("../evil.txt", "E")
            zip.Save(zipPath)
        End Using
        ' UENCRPT has its own EncryptCommon, which is called directly here without the main form.
        Dim ec As New UENCRPT.EncryptCommon
        Using d As New Dialogs()
            Assert.False(ec.DecryptDirectory(zipPath, OutDir, "k"))
            Assert.Equal({"ファイル(" & zipPath & ")の解凍に失敗しました。"}, d.Messages)
        End Using
        Assert.False(IO.File.Exists(Path.Combine(Work, "evil.txt")))
    End Sub

    <Fact>
    Public Sub U9_PasswordDialogRefusesBadEntries()
        Dim fpw As New UENCRPT.FormPassword
        Dim box As TextBox = Dialogs.Find(Of TextBox)(fpw, "txtPassword")
        Dim ok As Button = Dialogs.Find(Of Button)(fpw, "btnOK")
        fpw.Show()
        Using d As New Dialogs()
            box.Text = ""
            ' Validation runs when the OK button is entered, so the protected OnEnter is called
            ' once for each value.
            Dialogs.Invoke(ok, "OnEnter", EventArgs.Empty)
            box.Text = "ｐａｓｓ"
            Dialogs.Invoke(ok, "OnEnter", EventArgs.Empty)
            ' 半角記号は = : ; < > ? も受け付ける
            box.Text = "pw=:;<>?"
            Dialogs.Invoke(ok, "OnEnter", EventArgs.Empty)
            ' Only two messages appear, so the half-width symbols in the third value were
            ' accepted.
            Assert.Equal({"パスワードを入力してください。", "半角の数字、英字、記号を入力してください。"}, d.Messages)
        End Using
        ' After the refusals, focus must be back on the password box.
        Assert.Same(box, fpw.ActiveControl)
        fpw.Dispose()
    End Sub

    <Fact>
    Public Sub U9_CancelAndWrongPasswordGiveNoOutput()
        Dim file As String = NewFile("a.txt", "x")
        OpenMain()
        ' Cancelling the password dialog must open no message box and write no file.
        Assert.Empty(Run(file, OutDir, "btnEncrypt", Sub(f As Form) Dialogs.Find(Of Button)(f, "btnCancel").PerformClick()))
        Assert.Empty(Directory.GetFiles(OutDir))
        Run(file, OutDir, "btnEncrypt", Password("pass1"))
        Dim back As String = Path.Combine(Work, "back")
        Directory.CreateDirectory(back)
        Dim enc As String = Path.Combine(OutDir, "a.txt.$uenc")
        Dim failed As String = "ファイル(" & enc & ")の復号に失敗しました。"
        Dim messages As List(Of String) = Run(enc, back, "btnDecrypt", Password("wrong"))
        ' 誤ったパスワードでもパディングが偶然正しければ復号できてしまうため、元の内容が戻らないことを確認する
        If messages.Contains(failed) Then
            Assert.Equal({failed}, messages)
            Assert.Empty(Directory.GetFiles(back))
        Else
            Assert.NotEqual("x", IO.File.ReadAllText(Path.Combine(back, "a.txt"), SJIS))
        End If
    End Sub

    <Fact>
    Public Sub U12_KeyboardAndFocusColours()
        OpenMain()
        Dim input As TextBox = Ctl(Of TextBox)("txtInputFile")
        Dim encrypt As Button = Ctl(Of Button)("btnEncrypt")
        Dim endButton As Button = Ctl(Of Button)("btnEnd")
        input.Text = Path.Combine(InDir, "a.txt")
        input.Select()
        ' OnKeyDown is protected; Ctrl+Home is expected to move focus to the encrypt button.
        Dialogs.Invoke(Main, "OnKeyDown", New KeyEventArgs(Keys.Home Or Keys.Control))
        Assert.Same(encrypt, Main.ActiveControl)
        Assert.Equal(Color.White, input.BackColor)
        Assert.NotEqual(Color.RoyalBlue, encrypt.BackColor)
        ' Ctrl+End is expected to move focus to the end button, and the encrypt button then turns
        ' RoyalBlue.
        Dialogs.Invoke(Main, "OnKeyDown", New KeyEventArgs(Keys.End Or Keys.Control))
        Assert.Same(endButton, Main.ActiveControl)
        Assert.Equal(Color.RoyalBlue, encrypt.BackColor)
        ' Shift+Enter must move focus away from the end button.
        Dialogs.Invoke(Main, "OnKeyDown", New KeyEventArgs(Keys.Enter Or Keys.Shift))
        Assert.NotSame(endButton, Main.ActiveControl)
        endButton.PerformClick()
        ' Pressing the end button closes the form, and a form shown modeless is disposed when it
        ' closes.
        Assert.True(Main.IsDisposed)
    End Sub

    <Fact>
    Public Sub U13_MissingInputOrOutputIsRefused()
        Dim file As String = NewFile("a.txt", "x")
        OpenMain()
        Assert.Equal({"指定されたファイルまたはフォルダが見つかりません。"}, Run(Path.Combine(InDir, "none.txt"), OutDir, "btnEncrypt"))
        Assert.Equal({"指定されたフォルダが見つかりません。"}, Run(file, Path.Combine(Work, "none"), "btnEncrypt"))
        ' After either refusal, nothing may be written to the output folder.
        Assert.Empty(Directory.GetFiles(OutDir))
    End Sub

End Class
