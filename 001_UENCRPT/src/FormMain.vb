' Runs the main encrypt and decrypt window: the user picks an input file or folder and an output
' folder, and the click handlers call the shared ec object and then move its result into the
' output folder. The form has two modes. Mode "J" is the default. Mode "K" is chosen by a "/T
' <path>" command-line pair, and that path is passed on to ec. Load reads the last-used paths and
' the password setting from UENCRPT.ini, and FormClosed writes them back. The extension of the
' input path decides which of the encrypt and decrypt buttons is enabled. A one-minute timer keeps
' the date and time in the status bar current.
Imports System.IO

Public Class FormMain

    ''' <summary>
    ''' Win32 API declaration used only in FormClosed to write the SettingInfo keys back to
    ''' UENCRPT.ini.
    ''' </summary>
    Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" _
        Alias "WritePrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As String,
                                           ByVal lpString As String, _
                                           ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Shared helper that every Enter/Leave handler below calls to change and restore a control's
    ''' colour as focus moves.
    ''' </summary>
    Dim forcusCtrl As New ForcusControl

    Dim ec As New EncryptCommon

    ''' <summary>
    ''' Both the encrypt and decrypt handlers append this constant to the typed password before
    ''' passing it to ec, so any change to it must apply to both paths.
    ''' </summary>
    Private Const FIXED_SYSTEM_KEY As String = "YOUR_FIXED_SYSTEM_KEY"
    'タイマー
    Private Const INTERVAL_TIME As Integer = 60000
    ''' <summary>
    ''' Created in code in FormMain_Load rather than on the designer; its Tick is wired there with
    ''' AddHandler.
    ''' </summary>
    Private _timer As Timer

    ''' <summary>
    ''' "J" unless the command line carries "/T &lt;path&gt;", in which case it is "K". Load, both
    ''' click handlers and FormClosed branch on it.
    ''' </summary>
    Dim ScreenMode As String
    ''' <summary>
    ''' Set only in mode "K"; passed to ec.CheckInputFileRecord in Load and to ec.InitEncrypt in the
    ''' no-password paths.
    ''' </summary>
    Dim ParamTogoIniPath As String

#Region "Keydown"

    ''' <summary>
    ''' Enter moves focus to the next control, and Shift+Enter moves it back, because Not e.Shift is
    ''' the forward flag. Ctrl+Home jumps to whichever action button is usable, and Ctrl+End jumps
    ''' to the end button. e.Handled is set only when focus actually moved.
    ''' </summary>
    Private Sub FormMain_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        'switch(キー)
        Select Case e.KeyCode
            '// Enter
            Case Keys.Enter
                '// 標準Enter機能をOOFにして、SHIFT+Enterを追加;
                '//-------------------------------------------------------
                If Me.SelectNextControl(Me.ActiveControl, Not e.Shift, True, True, True) Then
                    e.Handled = True
                End If
                '// HOME
            Case Keys.Home
                ' Tries btnEncrypt first and falls back to btnDecrypt; since TextChanged enables
                ' exactly one of them, this lands on the active action.
                If e.Control = True Then
                    If btnEncrypt.CanSelect = True Then
                        btnEncrypt.Select()
                        e.Handled = True

                    ElseIf btnDecrypt.CanSelect = True Then
                        btnDecrypt.Select()
                        e.Handled = True
                    End If
                End If

                '// END
            Case Keys.End
                If e.Control = True Then
                    If btnEnd.CanSelect = True Then
                        btnEnd.Select()
                        e.Handled = True
                    End If
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Each Enter/Leave pair below only forwards its control to forcusCtrl so the focused control
    ''' is highlighted.
    ''' </summary>
    Private Sub btnRefOutputFolder_Enter(sender As Object, e As EventArgs) Handles btnRefOutputFolder.Enter
        forcusCtrl.GetFocusColor(btnRefOutputFolder)
    End Sub
    Private Sub btnRefOutputFolder_Leave(sender As Object, e As EventArgs) Handles btnRefOutputFolder.Leave
        forcusCtrl.LostFocusColor(btnRefOutputFolder)
    End Sub
    Private Sub btnEncrypt_Enter(sender As Object, e As EventArgs) Handles btnEncrypt.Enter
        forcusCtrl.GetFocusColor(btnEncrypt)
    End Sub
    Private Sub btnEncrypt_Leave(sender As Object, e As EventArgs) Handles btnEncrypt.Leave
        forcusCtrl.LostFocusColor(btnEncrypt)
    End Sub
    Private Sub btnDecrypt_Enter(sender As Object, e As EventArgs) Handles btnDecrypt.Enter
        forcusCtrl.GetFocusColor(btnDecrypt)
    End Sub
    Private Sub btnDecrypt_Leave(sender As Object, e As EventArgs) Handles btnDecrypt.Leave
        forcusCtrl.LostFocusColor(btnDecrypt)
    End Sub
    Private Sub btnEnd_Enter(sender As Object, e As EventArgs) Handles btnEnd.Enter
        forcusCtrl.GetFocusColor(btnEnd)
    End Sub
    Private Sub btnEnd_Leave(sender As Object, e As EventArgs) Handles btnEnd.Leave
        forcusCtrl.LostFocusColor(btnEnd)
    End Sub
    Private Sub btnRefInputFile_Enter(sender As Object, e As EventArgs) Handles btnRefInputFile.Enter
        forcusCtrl.GetFocusColor(btnRefInputFile)
    End Sub
    Private Sub btnRefInputFile_Leave(sender As Object, e As EventArgs) Handles btnRefInputFile.Leave
        forcusCtrl.LostFocusColor(btnRefInputFile)
    End Sub

#End Region
    Private Sub btnEnd_Click(sender As Object, e As EventArgs) Handles btnEnd.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The first tick is timed to land on a minute boundary, after which the interval is put back
    ''' to a full minute so later ticks stay aligned.
    ''' </summary>
    Private Sub _timer_Tick(ByVal sender As Object, _
                            ByVal e As EventArgs)

        '日時更新処理
        DateTimeDsp()
        'タイマーのインターバルを1分に再設定
        If _timer.Interval <> INTERVAL_TIME Then
            ' Only the first tick after Load has a shorter interval; every later tick finds 60000
            ' already set.
            _timer.Interval = INTERVAL_TIME
        End If
    End Sub

    ''' <summary>
    ''' "H:mm" gives a 24-hour clock with no leading zero on the hour, so 9:05 in the morning shows
    ''' as 9:05 and the evening as 21:05.
    ''' </summary>
    Private Sub DateTimeDsp()
        'ステータスバーのラベルに日付時刻を表示
        tsslDate.Text = Now.ToString("yyyy/MM/dd")
        tsslTime.Text = Now.ToString("H:mm")
    End Sub

    ''' <summary>
    ''' Shows the clock, starts the timer, picks the screen mode from the command line, fills the
    ''' two path boxes from UENCRPT.ini, and then adjusts the password checkbox for the mode.
    ''' </summary>
    Private Sub FormMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        '日時表示
        DateTimeDsp()
        'タイマーの設定
        _timer = New Timer()
        AddHandler _timer.Tick, AddressOf _timer_Tick
        ' Waits until the next whole minute: at 10:15:42.300 the interval is 60000 - (42*1000 +
        ' 300) = 17700 ms, so the first tick fires at 10:16:00.
        _timer.Interval = INTERVAL_TIME - ((DateTime.Now.Second * 1000) + DateTime.Now.Millisecond)
        _timer.Enabled = True

        ' コマンドライン引数を取得する 
        Dim cmds As String() = System.Environment.GetCommandLineArgs()

        ScreenMode = "J"
        '戻とのコマンドライン引数を取得する
        If cmds.Length > 2 Then
            ' GetCommandLineArgs puts the program path at index 0, so "/T" must be the first real
            ' argument and the ini path the second. For example, "UENCRPT.exe /T C:\x.ini" gives
            ' cmds(1) = "/T" and cmds(2) = "C:\x.ini".
            If cmds(1) = "/T" Then
                ParamTogoIniPath = cmds(2)
                ScreenMode = "K"
            End If
        End If

        ' Each value starts empty, so a missing UENCRPT.ini leaves both path boxes blank and the
        ' password checkbox unchecked.
        Dim InitInputDrive, InitInputPath, InitOutputDrive, InitOutputPath, UsePassword As String

        InitInputDrive = ""
        InitInputPath = ""
        InitOutputDrive = ""
        InitOutputPath = ""
        UsePassword = ""

        'UENCRPT.iniを読み込む
        If File.Exists(".\UENCRPT.ini") = True Then
            ' The path ".\UENCRPT.ini" is relative, so it is resolved against the process's
            ' current directory, not necessarily the program's folder. A Nothing result from
            ' GetIniFile is replaced with an empty string.
            InitInputDrive = ec.GetIniFile(".\UENCRPT.ini", "SettingInfo", "InputDrive")
            If IsNothing(InitInputDrive) Then
                InitInputDrive = ""
            End If
            InitInputPath = ec.GetIniFile(".\UENCRPT.ini", "SettingInfo", "InputPath")
            If IsNothing(InitInputDrive) Then
                InitInputPath = ""
            End If
            InitOutputDrive = ec.GetIniFile(".\UENCRPT.ini", "SettingInfo", "OutputDrive")
            If IsNothing(InitOutputDrive) Then
                InitOutputDrive = ""
            End If
            InitOutputPath = ec.GetIniFile(".\UENCRPT.ini", "SettingInfo", "OutputPath")
            If IsNothing(InitOutputPath) Then
                InitOutputPath = ""
            End If
            UsePassword = ec.GetIniFile(".\UENCRPT.ini", "SettingInfo", "Password")
            If IsNothing(UsePassword) Then
                UsePassword = "OFF"
            End If
        End If

        ' The drive and path are stored as separate keys and joined here. "C:" and "\data\a.txt"
        ' rebuild to "C:\data\a.txt", mirroring the split done in FormClosed.
        txtInputFile.Text = InitInputDrive & InitInputPath
        txtOutputFolder.Text = InitOutputDrive & InitOutputPath
        chkUsePassword.Checked = IIf(UsePassword = "ON", True, False)

        ' In mode "J" the password option is hidden and the layout is pulled up by 30 pixels: the
        ' form and panel1 shrink, and panel2 moves up by the same amount.
        If ScreenMode = "J" Then
            chkUsePassword.Visible = False
            Me.Height = Me.Height - 30
            panel1.Height = panel1.Height - 30
            panel2.Top = panel2.Top - 30
        ElseIf ScreenMode = "K" Then
            ' In mode "K", when the check on the /T ini path returns False, a password is forced
            ' by checking the box and locking it.
            If ec.CheckInputFileRecord(ParamTogoIniPath) = False Then
                chkUsePassword.Checked = True
                chkUsePassword.Enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Saves the current paths and, in mode "K" only, the password choice. Blank boxes leave their
    ''' existing ini entries untouched.
    ''' </summary>
    Private Sub FormMain_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If txtInputFile.Text.Trim <> "" Then
            ' Splits on the drive colon: "C:\data\a.txt" gives "C" and "\data\a.txt", which are
            ' stored as InputDrive "C:" and InputPath "\data\a.txt".
            Dim InputFile() As String = txtInputFile.Text.Split(":")
            If InputFile.Count >= 2 Then
                Call WritePrivateProfileString("SettingInfo", "InputDrive", InputFile(0) & ":", ".\UENCRPT.ini")
                Call WritePrivateProfileString("SettingInfo", "InputPath", InputFile(1), ".\UENCRPT.ini")
            Else
                ' A path with no colon, such as "\\server\share\a.txt", becomes one element and is
                ' stored whole as InputPath with an empty drive.
                If InputFile.Count >= 1 Then
                    Call WritePrivateProfileString("SettingInfo", "InputDrive", "", ".\UENCRPT.ini")
                    Call WritePrivateProfileString("SettingInfo", "InputPath", InputFile(0), ".\UENCRPT.ini")
                End If
            End If
        End If
        '-------------------------------------------------------------
        If txtOutputFolder.Text.Trim <> "" Then
            Dim OutputFolder() As String = txtOutputFolder.Text.Split(":")
            If OutputFolder.Count >= 2 Then
                Call WritePrivateProfileString("SettingInfo", "OutputDrive", OutputFolder(0) & ":", ".\UENCRPT.ini")
                Call WritePrivateProfileString("SettingInfo", "OutputPath", OutputFolder(1), ".\UENCRPT.ini")
            Else
                If OutputFolder.Count >= 1 Then
                    Call WritePrivateProfileString("SettingInfo", "OutputDrive", "", ".\UENCRPT.ini")
                    Call WritePrivateProfileString("SettingInfo", "OutputPath", OutputFolder(0), ".\UENCRPT.ini")
                End If
            End If
        End If
        '-------------------------------------------------------------------------
        If ScreenMode = "K" Then
            ' Written only in mode "K", where the checkbox is visible; in mode "J" the stored
            ' Password value is left as it was.
            Dim Password As String
            Password = IIf(chkUsePassword.Checked = True, "ON", "OFF")
            Call WritePrivateProfileString("SettingInfo", "Password", Password, ".\UENCRPT.ini")
        End If
    End Sub

#Region "Drapdrop"

    ''' <summary>
    ''' Only file-list drops get the Copy cursor; any other data is refused, so DragDrop sees only
    ''' FileDrop data.
    ''' </summary>
    Private Sub FormMain_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        'ドラッグされているデータがファイルかチェックする
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            'ファイルの場合はCopyのカーソルにする
            e.Effect = DragDropEffects.Copy
        Else
            'ファイル以外は受け付けない
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Only the first dropped item is used. Setting the text raises TextChanged, which switches the
    ''' encrypt and decrypt buttons for the new path.
    ''' </summary>
    Private Sub FormMain_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        'ドロップされたファイルを取得する
        Dim fileName As String() = CType(e.Data.GetData(DataFormats.FileDrop, False), String())
        If fileName.Length > 0 Then
            ' Focus moves to the box first so its Enter handler recolours it before the text
            ' changes.
            txtInputFile.Focus()
            txtInputFile.Text = fileName(0)
        End If
    End Sub

#End Region

    Private Sub txtInputFile_Enter(sender As Object, e As EventArgs) Handles txtInputFile.Enter
        forcusCtrl.GetFocusColor(txtInputFile)
    End Sub
    Private Sub txtInputFile_Leave(sender As Object, e As EventArgs) Handles txtInputFile.Leave
        forcusCtrl.LostFocusColor(txtInputFile)
    End Sub
    ''' <summary>
    ''' Chooses the action from the extension. For example, "a.txt.$uenc" or "proj.zip" enables
    ''' decrypt only, while "a.txt" or a folder path with no extension enables encrypt only. The
    ''' enabled button is coloured RoyalBlue.
    ''' </summary>
    Private Sub txtInputFile_TextChanged(sender As Object, e As EventArgs) Handles txtInputFile.TextChanged

        Dim Extension As String = System.IO.Path.GetExtension(txtInputFile.Text).ToLower

        If Extension = ".$uenc" Or Extension = ".zip" Then
            btnEncrypt.Enabled = False
            btnEncrypt.BackColor = System.Drawing.SystemColors.Control
            btnDecrypt.Enabled = True
            btnDecrypt.BackColor = System.Drawing.Color.RoyalBlue
        Else
            btnEncrypt.Enabled = True
            btnEncrypt.BackColor = System.Drawing.Color.RoyalBlue
            btnDecrypt.Enabled = False
            btnDecrypt.BackColor = System.Drawing.SystemColors.Control
        End If
    End Sub

    ''' <summary>
    ''' Opens the folder browser, starting at the folder of the current input path, and copies a
    ''' non-empty result into the input box.
    ''' </summary>
    Private Sub btnRefInputFile_Click(sender As Object, e As EventArgs) Handles btnRefInputFile.Click

        Dim InitInputFileName, InitInputDirectoryName As String
        InitInputFileName = ""
        InitInputDirectoryName = ""
        ' The Path methods can throw on text that is not a valid path, so each one falls back to
        ' an empty string instead of stopping the handler.
        Try
            InitInputFileName = System.IO.Path.GetFileName(txtInputFile.Text)
        Catch ex As Exception
            InitInputFileName = ""
        End Try
        Try
            InitInputDirectoryName = System.IO.Path.GetDirectoryName(txtInputFile.Text)
        Catch ex As Exception
            InitInputDirectoryName = ""
        End Try

        'フォルダブラウザ設定
        Dim fb As New FolderBrowser(Me.Handle)
        'ダイアログボックスのタイトルを設定してください
        fb.Title = "フォルダまたはファイルを選択してください。"
        'Vistaスタイルを適用します
        fb.NewUI = True
        'ツリーに表示するフォルダ属性を設定します。
        fb.ShowStatus = True
        '初期表示位置とカレントディレクトリを設定します。
        Dim strPath As String = fb.Browse(FolderBrowser.START_LOCATION.SL_DRIVES, InitInputDirectoryName)

        ' An empty result from Browse leaves the current input path unchanged.
        If strPath <> "" Then
            txtInputFile.Text = strPath
        End If

    End Sub

    ''' <summary>
    ''' Opens the standard folder dialog pre-selected on the current output folder; the box changes
    ''' only when the user clicks OK.
    ''' </summary>
    Private Sub btnRefOutputFolder_Click(sender As Object, e As EventArgs) Handles btnRefOutputFolder.Click

        Dim fbd As New FolderBrowserDialog()
        'ダイアログの説明を表示する（初期値はない）
        fbd.Description = "フォルダを指定してください。"
        'ルートフォルダを指定する
        'デフォルトでデスクトップ
        fbd.RootFolder = Environment.SpecialFolder.Desktop
        '初期表示するフォルダを指定する
        fbd.SelectedPath = txtOutputFolder.Text
        'ユーザーが新しいフォルダを作成できるようにする
        fbd.ShowNewFolderButton = True

        If fbd.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            txtOutputFolder.Text = fbd.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Checks both paths, then encrypts in one of two ways. With no password (mode "K" with the box
    ''' unchecked), it calls ec.InitEncrypt with the /T path. Otherwise it asks for a password.
    ''' Single files and folders are handled separately in each case.
    ''' </summary>
    Private Sub btnEncrypt_Click(sender As Object, e As EventArgs) Handles btnEncrypt.Click

        ' The input may be a file or a folder; the output must be an existing folder. These checks
        ' also ensure both strings are non-empty before the Substring calls further down.
        If Not IO.File.Exists(txtInputFile.Text) And Not IO.Directory.Exists(txtInputFile.Text) Then
            MessageBox.Show("指定されたファイルまたはフォルダが見つかりません。", "確認画面", MessageBoxButtons.OK)
            Exit Sub
        End If

        If Not IO.Directory.Exists(txtOutputFolder.Text) Then
            MessageBox.Show("指定されたフォルダが見つかりません。", "確認画面", MessageBoxButtons.OK)
            Exit Sub
        End If

        ' Takes the no-password path only in mode "K" with the box unchecked. Mode "J" always goes
        ' to the password dialog in the Else branch.
        If ScreenMode = "K" And chkUsePassword.Checked = False Then
            '暗号化初期処理には 2 / 2 / 2を渡す
            If ec.InitEncrypt(2, 2, 2,,,,, ParamTogoIniPath) = False Then
                Exit Sub
            End If
            'ステータスバー
            ToolStripStatusLabel1.Text = "暗号化中・・・"
            ToolStripStatusLabel1.BackColor = Color.Pink
            ' For a file, a True result from ec.EncryptFile is followed by moving the path input &
            ' ".$uenc" into the output folder.
            If File.Exists(txtInputFile.Text) Then
                If ec.EncryptFile(txtInputFile.Text, "I") = False Then
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End If

                Dim strSrc, strDst As String
                Dim strFile As String

                Try
                    ' For example, "C:\in\a.txt" with output "D:\out" gives source
                    ' "C:\in\a.txt.$uenc" and destination "D:\out\a.txt.$uenc".
                    strSrc = txtInputFile.Text & ".$uenc"
                    strFile = System.IO.Path.GetFileName(strSrc)
                    strDst = System.IO.Path.Combine(txtOutputFolder.Text, strFile)
                    'コピーを実行する
                    If strSrc.ToLower <> strDst.ToLower Then
                        ' Reached only when source and destination differ ignoring case, so an
                        ' output folder equal to the input's folder skips the copy. Copy with
                        ' overwrite followed by Delete acts as a move that replaces an existing
                        ' file of the same name.
                        IO.File.Copy(strSrc, strDst, True)
                        Try
                            IO.File.Delete(strSrc)
                        Catch ex As Exception
                            MessageBox.Show("ファイルの削除に失敗しました。", "確認画面", MessageBoxButtons.OK)
                            ToolStripStatusLabel1.Text = ""
                            ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                            Exit Sub
                        End Try
                    End If

                Catch ex As Exception
                    MessageBox.Show("ファイルのコピーに失敗しました。", "確認画面", MessageBoxButtons.OK)
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End Try

            Else
                Dim strSrc As String = txtInputFile.Text
                Dim strDst As String = txtOutputFolder.Text

                ' Both paths are given a trailing backslash so the name step below treats the
                ' source as a folder.
                If strDst.Substring(strDst.Length - 1) <> "\" Then
                    strDst = strDst & "\"
                End If
                If strSrc.Substring(strSrc.Length - 1) <> "\" Then
                    strSrc = strSrc & "\"
                End If

                ' "C:\data\proj\" becomes "C:\data\proj" through GetDirectoryName, then "proj"
                ' through GetFileName, so the archive is named "D:\out\proj.zip".
                strDst = strDst & System.IO.Path.GetFileName(IO.Path.GetDirectoryName(strSrc)) & ".zip"

                If ec.EncryptDirectory(strSrc, strDst) = False Then
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End If
            End If

            MessageBox.Show("暗号化を完了しました。", "確認画面", MessageBoxButtons.OK)
            ToolStripStatusLabel1.Text = ""
            ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control

        Else
            ' The password dialog is shown modally and disposed on both the cancel path and the
            ' continue path, after its text has been read.
            Dim fpw As New FormPassword

            fpw.lblTitle.Text = "ファイル／フォルダを暗号化します。"
            ' Typed passwords are capped at 10 characters when encrypting; the decrypt dialog sets
            ' no limit.
            fpw.txtPassword.MaxLength = 10
            ' Only Cancel stops the operation; any other dialog result goes on with whatever text
            ' was entered.
            If fpw.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
                fpw.Dispose()
                Exit Sub
            End If


            ' The password sent to ec is the typed text followed by FIXED_SYSTEM_KEY, and the
            ' decrypt handler builds it the same way.
            Dim strPassword As String = fpw.txtPassword.Text & FIXED_SYSTEM_KEY
            fpw.Dispose()

            'ステータスバー
            ToolStripStatusLabel1.Text = "暗号化中・・・"
            ToolStripStatusLabel1.BackColor = Color.Pink
            If File.Exists(txtInputFile.Text) Then
                If ec.EncryptFile(txtInputFile.Text, "I", strPassword) = False Then
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End If

                Dim strSrc, strDst As String
                Dim strFile As String

                Try
                    strSrc = txtInputFile.Text & ".$uenc"
                    strFile = System.IO.Path.GetFileName(strSrc)
                    strDst = System.IO.Path.Combine(txtOutputFolder.Text, strFile)
                    'コピーを実行する
                    If strSrc.ToLower <> strDst.ToLower Then
                        IO.File.Copy(strSrc, strDst, True)
                        Try
                            IO.File.Delete(strSrc)
                        Catch ex As Exception
                            MessageBox.Show("ファイルの削除に失敗しました。", "確認画面", MessageBoxButtons.OK)
                            ToolStripStatusLabel1.Text = ""
                            ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                            Exit Sub
                        End Try
                    End If

                Catch ex As Exception
                    MessageBox.Show("ファイルのコピーに失敗しました。", "確認画面", MessageBoxButtons.OK)
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End Try
            Else
                Dim strSrc As String = txtInputFile.Text
                Dim strDst As String = txtOutputFolder.Text

                If strDst.Substring(strDst.Length - 1) <> "\" Then
                    strDst = strDst & "\"
                End If
                If strSrc.Substring(strSrc.Length - 1) <> "\" Then
                    strSrc = strSrc & "\"
                End If

                strDst = strDst & System.IO.Path.GetFileName(IO.Path.GetDirectoryName(strSrc)) & ".zip"

                Try
                    ' Removes any earlier archive with the same name before the call. File.Delete
                    ' does not throw when the file is absent, so this fails only when an existing
                    ' file cannot be removed.
                    IO.File.Delete(strDst)
                Catch ex As Exception
                    MessageBox.Show("ファイルの削除に失敗しました。", "確認画面", MessageBoxButtons.OK)
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End Try


                If ec.EncryptDirectory(strSrc, strDst, strPassword) = False Then
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End If
            End If

            MessageBox.Show("暗号化を完了しました。", "確認画面", MessageBoxButtons.OK)
            ToolStripStatusLabel1.Text = ""
            ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
        End If
    End Sub

    ''' <summary>
    ''' Mirrors btnEncrypt_Click. A ".$uenc" input is handed to ec.DecryptFile, and the resulting
    ''' file is moved to the output folder. A ".zip" input is handed to ec.DecryptDirectory together
    ''' with the output folder.
    ''' </summary>
    Private Sub btnDecrypt_Click(sender As Object, e As EventArgs) Handles btnDecrypt.Click

        If Not IO.File.Exists(txtInputFile.Text) And Not IO.Directory.Exists(txtInputFile.Text) Then
            MessageBox.Show("指定されたファイルまたはフォルダが見つかりません。", "確認画面", MessageBoxButtons.OK)
            Exit Sub
        End If

        If Not IO.Directory.Exists(txtOutputFolder.Text) Then
            MessageBox.Show("指定されたフォルダが見つかりません。", "確認画面", MessageBoxButtons.OK)
            Exit Sub
        End If

        If ScreenMode = "K" And chkUsePassword.Checked = False Then
            '復号化初期処理には 2 / 2 / 2を渡す
            If ec.InitEncrypt(2, 2, 2,,,,, ParamTogoIniPath) = False Then
                Exit Sub
            End If

            ' TextChanged enables this button only for these two extensions, so the branches below
            ' cover every input that can reach them.
            Dim Extension As String = System.IO.Path.GetExtension(txtInputFile.Text).ToLower

            'ステータスバー
            ToolStripStatusLabel1.Text = "復号中・・・"
            ToolStripStatusLabel1.BackColor = Color.Pink
            If Extension = ".$uenc" Then
                '単一ファイル復号化処理を実行する
                If ec.DecryptFile(txtInputFile.Text, "I") = False Then
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End If

                Dim strSrc, strDst As String
                Dim strFile As String

                Try
                    strSrc = txtInputFile.Text
                    ' Removes the 6 characters of ".$uenc": "C:\in\a.txt.$uenc" becomes
                    ' "C:\in\a.txt". That path is then moved to "D:\out\a.txt" in the same way as
                    ' in encryption.
                    strSrc = strSrc.Substring(0, strSrc.Length - 6)
                    strFile = System.IO.Path.GetFileName(strSrc)
                    strDst = System.IO.Path.Combine(txtOutputFolder.Text, strFile)
                    'コピーを実行する
                    If strSrc.ToLower <> strDst.ToLower Then
                        IO.File.Copy(strSrc, strDst, True)
                        Try
                            IO.File.Delete(strSrc)
                        Catch ex As Exception
                            MessageBox.Show("ファイルの削除に失敗しました。", "確認画面", MessageBoxButtons.OK)
                            ToolStripStatusLabel1.Text = ""
                            ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                            Exit Sub
                        End Try
                    End If

                Catch ex As Exception
                    MessageBox.Show("ファイルのコピーに失敗しました。", "確認画面", MessageBoxButtons.OK)
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End Try

            ElseIf Extension = ".zip" Then

                ' For archives, no move step follows; the output folder is passed straight to
                ' ec.DecryptDirectory.
                Dim strSrc As String = txtInputFile.Text
                Dim strDst As String = txtOutputFolder.Text

                If ec.DecryptDirectory(strSrc, strDst) = False Then
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End If
            End If

            MessageBox.Show("復号を完了しました。", "確認画面", MessageBoxButtons.OK)
            ToolStripStatusLabel1.Text = ""
            ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control

        Else
            ' Unlike the encrypt dialog, no MaxLength is set here, but FIXED_SYSTEM_KEY is
            ' appended in the same way.
            Dim fpw As New FormPassword

            fpw.lblTitle.Text = "暗号化されたファイル／フォルダを復号します。"
            If fpw.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
                fpw.Dispose()
                Exit Sub
            End If


            Dim strPassword As String = fpw.txtPassword.Text & FIXED_SYSTEM_KEY
            fpw.Dispose()

            Dim Extension As String = System.IO.Path.GetExtension(txtInputFile.Text).ToLower

            'ステータスバー
            ToolStripStatusLabel1.Text = "復号中・・・"
            ToolStripStatusLabel1.BackColor = Color.Pink
            If Extension = ".$uenc" Then
                If ec.DecryptFile(txtInputFile.Text, "I", strPassword) = False Then
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End If

                Dim strSrc, strDst As String
                Dim strFile As String

                Try
                    strSrc = txtInputFile.Text
                    ' Uses the same suffix stripping and move as the no-password branch, with the
                    ' password passed to ec.DecryptFile.
                    strSrc = strSrc.Substring(0, strSrc.Length - 6)
                    strFile = System.IO.Path.GetFileName(strSrc)
                    strDst = System.IO.Path.Combine(txtOutputFolder.Text, strFile)
                    'コピーを実行する
                    If strSrc.ToLower <> strDst.ToLower Then
                        IO.File.Copy(strSrc, strDst, True)
                        Try
                            IO.File.Delete(strSrc)
                        Catch ex As Exception
                            MessageBox.Show("ファイルの削除に失敗しました。", "確認画面", MessageBoxButtons.OK)
                            ToolStripStatusLabel1.Text = ""
                            ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                            Exit Sub
                        End Try
                    End If

                Catch ex As Exception
                    MessageBox.Show("ファイルのコピーに失敗しました。", "確認画面", MessageBoxButtons.OK)
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End Try

            ElseIf Extension = ".zip" Then
                ' Same as the no-password archive branch, with the combined password added.
                Dim strSrc As String = txtInputFile.Text
                Dim strDst As String = txtOutputFolder.Text
                If ec.DecryptDirectory(strSrc, strDst, strPassword) = False Then
                    ToolStripStatusLabel1.Text = ""
                    ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
                    Exit Sub
                End If
            End If

            MessageBox.Show("復号を完了しました。", "確認画面", MessageBoxButtons.OK)
            ToolStripStatusLabel1.Text = ""
            ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
        End If

    End Sub

#Region "Overrides"

    ''' <summary>
    ''' Marks Shift+Enter on this button as an input key so it reaches the key-down handling instead
    ''' of dialog-key processing. Other keys are forwarded to the form's OnPreviewKeyDown. The same
    ''' pattern repeats for btnDecrypt and btnEnd.
    ''' </summary>
    Private Sub btnEncrypt_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles btnEncrypt.PreviewKeyDown
        If e.KeyCode = Keys.Enter And e.Modifiers = Keys.Shift Then
            e.IsInputKey = True
        Else
            Me.OnPreviewKeyDown(e)
        End If
    End Sub

    Private Sub btnDecrypt_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles btnDecrypt.PreviewKeyDown
        If e.KeyCode = Keys.Enter And e.Modifiers = Keys.Shift Then
            e.IsInputKey = True
        Else
            Me.OnPreviewKeyDown(e)
        End If
    End Sub

    Private Sub btnEnd_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles btnEnd.PreviewKeyDown
        If e.KeyCode = Keys.Enter And e.Modifiers = Keys.Shift Then
            e.IsInputKey = True
        Else
            Me.OnPreviewKeyDown(e)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Same colour handling as the other Enter/Leave pairs, applied to the output folder box.
    ''' </summary>
    Private Sub txtOutputFolder_Enter(sender As Object, e As EventArgs) Handles txtOutputFolder.Enter
        forcusCtrl.GetFocusColor(txtOutputFolder)
    End Sub
    Private Sub txtOutputFolder_Leave(sender As Object, e As EventArgs) Handles txtOutputFolder.Leave
        forcusCtrl.LostFocusColor(txtOutputFolder)
    End Sub

End Class
