Imports System.IO.MemoryMappedFiles
Imports System.Reflection
Imports System.Text
Imports Ionic.Zip
Imports JalvaVex

''' <summary>
''' JalvaVex の EncryptCommon を呼び出し側のプログラムと同じように使う（J1, J3～J11）。
''' </summary>
Public Class JalvaVexTests
    Implements IDisposable

    ''' <summary>
    ''' Japanese test text is written and read with code page 932, so the comparisons after
    ''' decryption are made on the same encoding.
    ''' </summary>
    Private ReadOnly SJIS As Encoding = Encoding.GetEncoding(932)
    ''' <summary>
    ''' xUnit creates a new instance for each Fact, so each test gets its own GUID-named folder.
    ''' </summary>
    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "jalvavex_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Ec As New EncryptCommon
    ''' <summary>
    ''' Created as a field, so its polling covers the whole test: any message box EncryptCommon
    ''' opens is confirmed with OK and its text is kept for the asserts.
    ''' </summary>
    Private ReadOnly Boxes As New Dialogs()

    Public Sub New()
        Directory.CreateDirectory(Work)
        ' The current directory is process-wide, which is one reason the assembly turns off test
        ' parallelization; J3 writes Kenpo.ini only in this folder.
        Environment.CurrentDirectory = Work
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Boxes.Dispose()
        ' The process moves out of Work first, because Windows will not delete the folder that is
        ' the current directory.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Work, True)
    End Sub

    Private Function NewFile(name As String, text As String) As String
        Dim p As String = Path.Combine(Work, name)
        File.WriteAllText(p, text, SJIS)
        Return p
    End Function

    Private Sub Init(k1 As Integer, k2 As Integer, k3 As Integer)
        ' Asserting the result here makes a test stop at setup when InitEncrypt refuses the keys.
        Assert.True(Ec.InitEncrypt(k1, k2, k3, "sysKey", "inpKey", "outKey", "folKey"))
    End Sub

    ' 呼び出し側が持つ固定キー（クラスの定数をそのまま渡す）
    Friend Shared ReadOnly Property FixedKey As String
        Get
            ' FIXED_KEY is a private Shared field, so it is read through reflection with a Nothing
            ' target; the tests then pass exactly the value the class holds.
            Return CStr(GetType(EncryptCommon).GetField("FIXED_KEY", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing))
        End Get
    End Property

    <Fact>
    Public Sub J1_InitEncryptWithKeysGiven()
        Init(1, 2, 3)
        Dim k1, k2, k3 As Integer
        Dim sys As String = "", inp As String = "", out As String = "", fol As String = ""
        ' With the fixed key, the ByRef outputs return the three numbers and four key strings that
        ' Init gave to InitEncrypt.
        Assert.True(Ec.GetEncryptKey(FixedKey, k1, k2, k3, sys, inp, out, fol))
        Assert.Equal({1, 2, 3}, {k1, k2, k3})
        Assert.Equal({"sysKey", "inpKey", "outKey", "folKey"}, {sys, inp, out, fol})
    End Sub

    <Fact>
    Public Sub J3_DoEncryptFileByKindAndKubun()
        Dim save As String = Path.Combine(Work, "save")
        File.WriteAllText(Path.Combine(Work, "Kenpo.ini"), "[FILESAVE]" & vbCrLf & "Drive=" & vbCrLf & "Path=" & save & vbCrLf, SJIS)
        Init(1, 2, 3)
        Dim m As String = NewFile("m.txt", "M")
        Dim i As String = NewFile("i.txt", "入力")
        Dim o As String = NewFile("o.txt", "O")
        Assert.True(Ec.DoEncryptFile(m, "M"))
        Assert.False(File.Exists(m))
        Assert.True(Ec.DoEncryptFile(i, "I"))
        Assert.False(File.Exists(i))
        Assert.True(Ec.DecryptFile(i & ".$uenc", Nothing, "inpKey"))
        Assert.Equal("入力", File.ReadAllText(i, SJIS))
        Assert.True(Ec.DoEncryptFile(o, "O"))
        Assert.False(File.Exists(o))
        Assert.Equal("O", File.ReadAllText(Path.Combine(save, "o.txt")))

        ' Messages holds only one entry after this, which shows that none of the earlier calls
        ' opened a message box.
        Init(0, 0, 0)
        Assert.True(Ec.DoEncryptFile(m, "M"))
        Assert.False(Ec.DoEncryptFile(o, "X"))
        Assert.Equal({"暗号化の種別が不正です。"}, Boxes.Messages)
    End Sub

    <Fact>
    Public Sub J4_EncryptAndDecryptFileByKindOrKey()
        Init(2, 2, 2)
        Dim s As String = NewFile("s.ini", "設定")
        ' Kind S adds the .$uencs suffix; this test then decrypts that file successfully with kind
        ' M.
        Assert.True(Ec.EncryptFile(s, "S", Nothing))
        File.Delete(s)
        Assert.True(Ec.DecryptFile(s & ".$uencs", "M", Nothing))
        Assert.Equal("設定", File.ReadAllText(s, SJIS))
        For Each kind As String In {"M", "I", "O"}
            Dim f As String = NewFile(kind & ".txt", "本文" & kind)
            Assert.True(Ec.EncryptFile(f, kind, Nothing))
            File.Delete(f)
            Assert.True(Ec.DecryptFile(f & ".$uenc", kind, Nothing))
            Assert.Equal("本文" & kind, File.ReadAllText(f, SJIS))
        Next
        Dim k As String = NewFile("k.txt", "K")
        ' No kind is given here, so only the explicit key string is used.
        Assert.True(Ec.EncryptFile(k, Nothing, "explicit"))
        File.Delete(k)
        ' 誤ったキーでもパディングが偶然正しければ復号できてしまうため、元の内容が戻らないことを確認する
        If Ec.DecryptFile(k & ".$uenc", Nothing, "wrong") Then
            Assert.NotEqual("K", File.ReadAllText(k, SJIS))
        Else
            Assert.Equal({"ファイル(" & k & ".$uenc)の復号化に失敗しました。"}, Boxes.Messages)
            Assert.False(File.Exists(k))
        End If
        ' The correct key still works after the failed attempt, so a failed decryption must leave
        ' the .$uenc file in place.
        Assert.True(Ec.DecryptFile(k & ".$uenc", Nothing, "explicit"))
    End Sub

    <Fact>
    Public Sub J5_DirectoryToZipAndBack()
        Init(2, 2, 2)
        Dim src As String = Path.Combine(Work, "src")
        Directory.CreateDirectory(Path.Combine(src, "sub"))
        File.WriteAllText(Path.Combine(src, "sub", "a.txt"), "A")
        File.WriteAllText(Path.Combine(src, "sub", "日本語名.txt"), "日本語")
        Dim zipPath As String = Path.Combine(Work, "src.zip")
        Assert.True(Ec.EncryptDirectory(src, zipPath, Nothing))
        Dim dst As String = Path.Combine(Work, "dst")
        ' The wrong key must fail before dst is filled, because the next call extracts into the
        ' same folder.
        Assert.False(Ec.DecryptDirectory(zipPath, dst, "wrong"))
        ' Passing Nothing uses the key set by Init, and both the subfolder and the Japanese file
        ' name have to survive the round trip.
        Assert.True(Ec.DecryptDirectory(zipPath, dst, Nothing))
        Assert.Equal("A", File.ReadAllText(Path.Combine(dst, "sub", "a.txt")))
        Assert.Equal("日本語", File.ReadAllText(Path.Combine(dst, "sub", "日本語名.txt")))
    End Sub

    <Fact>
    Public Sub J5_ZipEntryOutsideTheTargetAbortsTheWholeArchive()
        Dim zipPath As String = Path.Combine(Work, "evil.zip")
        Using zip As New ZipFile()
            zip.AddEntry("ok.txt", "OK")
            ' This entry would land in Work, one level above dst.
            zip.AddEntry("../evil.txt", "E")
            zip.Save(zipPath)
        End Using
        Dim dst As String = Path.Combine(Work, "dst")
        Assert.False(Ec.DecryptDirectory(zipPath, dst, "k"))
        ' The check on ok.txt requires that no entry is written at all when any entry points
        ' outside the target.
        Assert.False(File.Exists(Path.Combine(dst, "ok.txt")))
        Assert.False(File.Exists(Path.Combine(Work, "evil.txt")))
    End Sub

    <Fact>
    Public Sub J6_DeleteDirectory()
        Dim dir As String = Path.Combine(Work, "d")
        Directory.CreateDirectory(Path.Combine(dir, "sub"))
        File.WriteAllText(Path.Combine(dir, "sub", "a.txt"), "A")
        Assert.True(Ec.DeleteDirectory(dir))
        Assert.False(Directory.Exists(dir))
        ' A folder that no longer exists still counts as deleted, but an empty path fails, and its
        ' message shows empty parentheses.
        Assert.True(Ec.DeleteDirectory(dir))
        Assert.False(Ec.DeleteDirectory(""))
        Assert.Equal({"ディレクトリ()の削除に失敗しました。"}, Boxes.Messages)
    End Sub

    <Fact>
    Public Sub J7_StringsAndBase64()
        Init(2, 2, 2)
        Assert.Equal("文字列", Ec.DecryptString(Ec.EncryptString("文字列", "k"), "k"))
        ' A different key must return some other text and not throw, or the assert could not
        ' compare.
        Assert.NotEqual("文字列", Ec.DecryptString(Ec.EncryptString("文字列", "k"), "other"))
        Dim b64 As String = Ec.EncryptBase64("base64", Nothing)
        Assert.Equal("base64", Ec.DecryptBase64(b64, "sysKey"))
        ' Nothing and "sysKey" both decrypt, so Nothing stands for the system key given to
        ' InitEncrypt.
        Assert.Equal("base64", Ec.DecryptBase64(b64, Nothing))
    End Sub

    <Fact>
    Public Sub J8_GetDecryptIniFile()
        Dim ini As String = NewFile("TOGO.ini", "[TOGODB]" & vbCrLf & "DbName=TOGO" & vbCrLf & "[KW21DB]" & vbCrLf & "DbName=KW21" & vbCrLf)
        Assert.True(Ec.EncryptFile(ini, "S", Nothing))
        File.Delete(ini)
        ' GetDecryptIniFile is given the plain file name after that file was deleted, and it reads
        ' the values from the encrypted copy.
        Assert.Equal("KW21", Ec.GetDecryptIniFile(ini, "KW21DB", "DbName"))
        Assert.Equal("TOGO", Ec.GetDecryptIniFile(ini, "TOGODB", "DbName"))
        ' A missing key gives Nothing and a message naming the file, section and key.
        Assert.Null(Ec.GetDecryptIniFile(ini, "TOGODB", "UserId"))
        Assert.Equal({"ファイル（" & ini & "）にセクション（TOGODB）のキー（UserId）が存在しません。"}, Boxes.Messages)
    End Sub

    <Fact>
    Public Sub J9_GetEncryptKeyOnlyWithTheFixedKey()
        Init(1, 2, 3)
        ' The sentinel values show that a wrong fixed key leaves the ByRef outputs untouched; the
        ' literals 0 and "" are passed as temporary copies.
        Dim k1 As Integer = -1
        Dim sys As String = "untouched"
        Assert.False(Ec.GetEncryptKey("another", k1, 0, 0, sys, "", "", ""))
        Assert.Equal(-1, k1)
        Assert.Equal("untouched", sys)
        Assert.True(Ec.GetEncryptKey(FixedKey, k1, 0, 0, sys, "", "", ""))
        Assert.Equal("sysKey", sys)
    End Sub

    ''' <summary>
    ''' 連携システムの役: 共有メモリに 35 バイト × 4 ブロック（1 バイト目に区分、3 バイト目からキー）を書く
    ''' </summary>
    Private Shared Function WriteSharedMemory(kubun As String, ParamArray keys As String()) As MemoryMappedFile
        ' 140 bytes hold 4 blocks of 35; block b starts at b*35, for example block 2 at 70 with
        ' its kubun byte at 71 and its key at 73.
        Dim mmf As MemoryMappedFile = MemoryMappedFile.CreateNew("Local\BriritorCryptKey", 140)
        Using view As MemoryMappedViewAccessor = mmf.CreateViewAccessor()
            For b As Integer = 0 To 3
                ' Only the first four characters of kubun are read, so the string needs at least
                ' four.
                view.Write(b * 35 + 1, CByte(AscW(kubun(b))))
                Dim bytes As Byte() = Encoding.ASCII.GetBytes(keys(b))
                ' Bytes 3 through 34 of a block leave room for 32 key bytes, so a longer key would
                ' run into the next block.
                view.WriteArray(b * 35 + 3, bytes, 0, bytes.Length)
            Next
        End Using
        ' The caller keeps the mapping open; a named mapping only exists while a handle to it is
        ' open.
        Return mmf
    End Function

    <Fact>
    Public Sub J10_InitEncryptPsocFromSharedMemory()
        Using mmf As MemoryMappedFile = WriteSharedMemory("312x", "psocSys", "psocInp", "psocOut", "psocFol")
            ' The call must happen inside Using, because disposing the mapping removes it.
            Assert.True(Ec.InitEncryptPsoc())
        End Using
        Dim k1, k2, k3 As Integer
        Dim sys As String = "", inp As String = "", out As String = "", fol As String = ""
        Assert.True(Ec.GetEncryptKey(FixedKey, k1, k2, k3, sys, inp, out, fol))
        ' The kubun text "312x" gives 3, 1 and 2 for the three numbers.
        Assert.Equal({3, 1, 2}, {k1, k2, k3})
        Assert.Equal({"psocSys", "psocInp", "psocOut", "psocFol"}, {sys, inp, out, fol})
        ' EncryptBase64 output with no key must also decrypt through the Psoc variant.
        Assert.Equal("共有", Ec.DecryptBase64Psoc(Ec.EncryptBase64("共有", Nothing), Nothing))
    End Sub

    <Fact>
    Public Sub J10_BadKubunInSharedMemoryIsRefused()
        Using mmf As MemoryMappedFile = WriteSharedMemory("19xx", "a", "b", "c", "d")
            Assert.False(Ec.InitEncryptPsoc())
        End Using
        ' In "19xx" the '9' in the second block is refused; the message numbers blocks from 1.
        Assert.Equal({"共有メモリの区分2の値が不正です。"}, Boxes.Messages)
    End Sub

    <Fact>
    Public Sub J11_DecryptPsocThroughKW21()
        Init(2, 2, 2)
        ' The Psoc decrypt methods accept the output of the plain encrypt methods, both with a key
        ' and with Nothing.
        Assert.Equal("キーあり", Ec.DecryptBase64Psoc(Ec.EncryptBase64("キーあり", "k"), "k"))
        Assert.Equal("キーなし", Ec.DecryptStringPsoc(Ec.EncryptString("キーなし", Nothing), Nothing))
        Assert.NotEqual("キーあり", Ec.DecryptStringPsoc(Ec.EncryptString("キーあり", "k"), "other"))
    End Sub

End Class
