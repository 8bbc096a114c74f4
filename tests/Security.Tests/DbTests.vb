Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' 代替 SQL Server を起動し、データベースからキーと区分を読むジョブを試す（U10, U11, J2）。
''' </summary>
Public Class DbTests
    Implements IDisposable

    Private ReadOnly SJIS As Encoding = Encoding.GetEncoding(932)
    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it afterwards, so each test gets its
    ''' own folder, port and server process.
    ''' </summary>
    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "db_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Togo As String = Path.Combine(Work, "togo")
    Private ReadOnly Port As Integer
    Private ReadOnly Server As Process

    Public Sub New()
        Directory.CreateDirectory(Togo)
        ' Port 0 lets the system pick a free port; the listener is stopped again so the server can
        ' bind that port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test output folder to the folder holding the solution file. Trimming
        ' the slash first makes GetDirectoryName go to the parent, for example ".../bin/Debug/"
        ' becomes ".../bin".
        While Not File.Exists(Path.Combine(root, "Security.slnx"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        End While
        ' Arguments follow the server's order: port, data folder, user, password.
        Dim psi As New ProcessStartInfo("dotnet", String.Join(" ", Path.Combine(root, "stubs/SqlServer/Server/bin/Debug/net10.0/SqlServer.dll"), Port, Path.Combine(Work, "data"), "sa", "Secret1"))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Server = Process.Start(psi)
        ' Waits for the server's first output line, which it prints only after it starts
        ' listening, so connections made afterwards are not refused.
        Server.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
        ' J2 sets the current directory inside Togo, so it is moved out before the work folder is
        ' deleted recursively.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Work, True)
    End Sub

    ''' <summary>
    ''' The index of each key is its KBN; an empty string adds no row for that KBN, and every key
    ''' gets the end date 20991231.
    ''' </summary>
    Private Sub Prepare(part As String, ParamArray keys As String())
        Setup.WriteSettings(part, Togo, Port, "sa", "Secret1")
        Setup.CreateTables(part, Togo)
        For kbn As Integer = 0 To keys.Length - 1
            If keys(kbn) <> "" Then Setup.AddKey(part, Togo, kbn, Setup.EncryptKey(part, keys(kbn)), 20991231)
        Next
    End Sub

    ' モード K の画面でのボタンの位置（ウィンドウ内の x 座標、y は 146）
    Private Shared ReadOnly Buttons As New Dictionary(Of String, Integer) From {{"暗号化", 535}, {"復号", 616}, {"終了", 697}}

    ''' <summary>
    ''' 利用者と同じく UENCRPT.exe /T を起動し、入力と出力は UENCRPT.ini から読ませる。
    ''' button（暗号化/復号）を押して完了メッセージを閉じ（"" なら押さない）、終了 を押す。
    ''' 終了後の UENCRPT.ini を返す。
    ''' </summary>
    Private Function RunModeK(input As String, output As String, button As String) As String
        Dim ini As String = Path.Combine(Work, "UENCRPT.ini")
        ' The password setting starts as OFF, so U11 can see the application switch it on.
        File.WriteAllText(ini, "[SettingInfo]" & vbCrLf & "InputPath=" & input & vbCrLf & "OutputPath=" & output & vbCrLf & "Password=OFF" & vbCrLf, SJIS)
        Dim psi As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UENCRPT.exe") & " /T " & Togo)
        psi.UseShellExecute = False
        ' The working directory is the folder where UENCRPT.ini was just written.
        psi.WorkingDirectory = Work
        Using app As Process = Process.Start(psi)
            ' With --sync, xdotool waits until a visible window with this name exists and prints
            ' its id.
            Dim win As String = Xdo("search --sync --onlyvisible --name UENCRPT").Trim()
            If button <> "" Then
                Xdo("mousemove --window " & win & " " & Buttons(button) & " 146 click 1")
                ' The anchors match only a window titled exactly OK, the completion message.
                Dim ok As String = Xdo("search --sync --onlyvisible --name ^OK$").Trim()
                Xdo("mousemove --window " & ok & " 10 10 click 1")
            End If
            Xdo("mousemove --window " & win & " " & Buttons("終了") & " 146 click 1")
            Assert.True(app.WaitForExit(20000))
        End Using
        Return File.ReadAllText(ini, SJIS)
    End Function

    Private Shared Function Xdo(args As String) As String
        ' The pause before every xdotool call gives the user interface time to react to the
        ' previous step.
        Threading.Thread.Sleep(300)
        Dim psi As New ProcessStartInfo("xdotool", args)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Using p As Process = Process.Start(psi)
            Dim result As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return result
        End Using
    End Function

    <Fact>
    Public Sub U10_ModeKUsesTheDatabaseKeys()
        ' Keys by KBN are 1 = inputKey1 and 3 = folderKey3, with no rows for 0 or 2. Decrypting
        ' docs.zip directly with folderKey3 shows that the folder key read from the database was
        ' used.
        Prepare("UENCRPT", "", "inputKey1", "", "folderKey3")
        Dim src As String = Path.Combine(Work, "src")
        Directory.CreateDirectory(Path.Combine(src, "docs"))
        File.WriteAllText(Path.Combine(src, "a.txt"), "入力ファイル", SJIS)
        File.WriteAllText(Path.Combine(src, "docs", "b.txt"), "フォルダ", SJIS)
        Dim enc As String = Path.Combine(Work, "enc")
        Dim back As String = Path.Combine(Work, "back")
        Directory.CreateDirectory(enc)
        Directory.CreateDirectory(back)

        RunModeK(Path.Combine(src, "a.txt"), enc, "暗号化")
        RunModeK(Path.Combine(src, "docs"), enc, "暗号化")
        Dim ec As New UENCRPT.EncryptCommon
        Assert.True(ec.DecryptDirectory(Path.Combine(enc, "docs.zip"), Path.Combine(Work, "check"), "folderKey3"))
        RunModeK(Path.Combine(enc, "a.txt.$uenc"), back, "復号")
        RunModeK(Path.Combine(enc, "docs.zip"), back, "復号")
        Assert.Equal("入力ファイル", File.ReadAllText(Path.Combine(back, "a.txt"), SJIS))
        ' The folder's file is restored straight into the output folder, not under a docs
        ' subfolder.
        Assert.Equal("フォルダ", File.ReadAllText(Path.Combine(back, "b.txt"), SJIS))
    End Sub

    <Fact>
    Public Sub U11_NoInputFileKeyForcesThePasswordOn()
        ' KBN 1 has no key. No action button is pressed, only exit, and the returned ini must now
        ' say Password=ON.
        Prepare("UENCRPT", "sysKey0", "", "", "folderKey3")
        Assert.Contains("Password=ON" & vbCrLf, RunModeK(Work, Work, ""))
    End Sub

    <Fact>
    Public Sub J2_InitEncryptFromTheDatabases()
        Prepare("JalvaVex", "sys0", "inp1", "out2", "fol3")
        ' A second KBN 1 row ends today, yet the expected input key is still inp1, so that row
        ' must not be the one chosen.
        Setup.AddKey("JalvaVex", Togo, 1, Setup.EncryptKey("JalvaVex", "expired"), CInt(Today.ToString("yyyyMMdd")))
        Setup.AddKubun("JalvaVex", Togo, 3, 1, 2)
        Dim ec As New JalvaVex.EncryptCommon
        ' The first InitEncrypt call passes no folder and runs with Togo as the current directory;
        ' the later calls pass Togo explicitly.
        Environment.CurrentDirectory = Togo
        Using d As New Dialogs()
            ' A first argument of -1 makes the expected classes come from the KZ71KBN row added
            ' above (3, 1, 2), and no dialog message may appear.
            Assert.True(ec.InitEncrypt(-1, 0, 0, Nothing, Nothing, Nothing, Nothing))
            Assert.Empty(d.Messages)
        End Using
        Dim k1, k2, k3 As Integer
        Dim sys As String = "", inp As String = "", out As String = "", fol As String = ""
        Assert.True(ec.GetEncryptKey(JalvaVexTests.FixedKey, k1, k2, k3, sys, inp, out, fol))
        Assert.Equal({3, 1, 2}, {k1, k2, k3})
        Assert.Equal({"sys0", "inp1", "out2", "fol3"}, {sys, inp, out, fol})

        ' 復号できないキー、設定のパスワード違いは拒否される
        Setup.AddKey("JalvaVex", Togo, 2, New Byte() {1, 2, 3}, 20991231)
        Using d As New Dialogs()
            Assert.False(New JalvaVex.EncryptCommon().InitEncrypt(2, 2, 2, Nothing, Nothing, Nothing, Nothing, Togo))
            ' The settings are rewritten with a wrong password, so the server refuses the login.
            Setup.WriteSettings("JalvaVex", Togo, Port, "sa", "wrong")
            Assert.False(New JalvaVex.EncryptCommon().InitEncrypt(2, 2, 2, Nothing, Nothing, Nothing, Nothing, Togo))
            ' Each of the two failed calls shows the same message once.
            Assert.Equal({"暗号化キーの取得に失敗しました。", "暗号化キーの取得に失敗しました。"}, d.Messages)
        End Using
    End Sub

End Class
