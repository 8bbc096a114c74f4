' Encrypts and decrypts strings, files and zipped directories with AES, using keys and per-kind
' processing steps that an instance loads first. InitEncrypt fills the four keys and three step
' values from its arguments or from two SQL Server databases; the connection settings for those
' databases come from an encrypted TOGO.ini read through GetDecryptIniFile. InitEncryptPsoc fills
' the same fields from a named shared-memory block instead. After loading, DoEncryptFile,
' EncryptFile, DecryptFile and the directory methods either pick a key by kind letter or take an
' explicit one. String and file encryption run through EncryptString and DecryptString, which
' share one layout: a random mask byte, the masked IV, then the CBC ciphertext. Most errors are
' caught and returned as False or Nothing, usually after a message box, rather than thrown.
Imports KW21
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.IO.MemoryMappedFiles

''' <summary>
''' The loaded keys and step values are held per instance, so InitEncrypt or InitEncryptPsoc must
''' run on the same instance before any method that falls back to those fields; until then each key
''' is an empty string and each step is 0.
''' </summary>
Public Class EncryptCommon

#Region "定数"

#Region "暗号化共通系"
    'AES暗号化で使う値の定義
    Private Const FIXED_KEY As String = "<FIXED_KEY>"
    Private Const FIXED_SYSTEM_KEY As String = "<FIXED_SYSTEM_KEY>"
    Private Const BLOCK_SIZE = 128
    Private Const KEY_SIZE = 256
    Private Const BLOCK_BYTES = 16
    ''' <summary>
    ''' The UBOUND values are the last index of arrays of BLOCK_BYTES and KEY_BYTES elements and
    ''' serve as For loop limits, since VB loops include their upper bound.
    ''' </summary>
    Private Const BLOCK_BYTES_UBOUND = 15
    ''' <summary>
    ''' Every AES key is forced to KEY_BYTES bytes by truncating or zero-padding the UTF-8 bytes of
    ''' the key string, the same way in EncryptString and DecryptString.
    ''' </summary>
    Private Const KEY_BYTES = 32
    Private Const KEY_BYTES_UBOUND = 31

#End Region

#Region "システム連携運用時のみ"

    '共有メモリ構造体(区分1～3, 暗号化キー4種)
    Private Const SHARED_MEMORY_BLOCK_SIZE = 35 '区分 + 暗号化キー(32Byte)
    ''' <summary>
    ''' Each 35-byte block holds a skipped byte, one step character, another skipped byte and a
    ''' 32-byte key, so four blocks span offsets 0 to 139, as traced in InitEncryptPsoc.
    ''' </summary>
    Private Const SHARED_MEMORY_PASSWORD_SIZE = 32 '暗号化キーのみのサイズ
    Private Const SHARED_MEMORY_SIZE As Integer = SHARED_MEMORY_BLOCK_SIZE * 4 '4ブロック
    ''' <summary>
    ''' The Local\ prefix places the mapping in the current session's namespace; InitEncryptPsoc
    ''' only opens it, so another process must already have created it.
    ''' </summary>
    Private Const SHARED_MEMORY_NAME = "Local\BriritorCryptKey"

#End Region

#End Region

#Region "変数"

    Private SystemKey As String = ""
    Private InputFileKey As String = ""
    Private OutputFileKey As String = ""
    Private FolderKey As String = ""

    Private Kbn1 As Integer = 0
    Private Kbn2 As Integer = 0
    Private Kbn3 As Integer = 0

    ''' <summary>
    ''' Move target for step 3, built once from Kenpo.ini and then reused for the life of the
    ''' instance.
    ''' </summary>
    Private MoveDirectory As String = ""
    ''' <summary>
    ''' Maps an ini path to its decrypted text, so each encrypted ini is read and decrypted only
    ''' once per instance; a failed read is not stored and is retried on the next call.
    ''' </summary>
    Private DecriptIniFileList As New Hashtable

#End Region

#Region "前処理"

    ''' <summary>
    ''' Code page 932 decoder used for the step characters and keys read from shared memory.
    ''' </summary>
    Private SHIFT_JIS As Encoding = Encoding.GetEncoding(932)

#End Region

#Region "コンストラクタ"

    Public Sub New()

    End Sub

#End Region

#Region "ファイル復号化処理関連"

    '鍵情報及び区分1～3を取得する
    '既存プログラムとの整合性を取るため主に画面管理資源暗号化処理での利用を想定
    '区分1～3はDB(KZ71KBN)から、暗号化キーはDB(T92UA_CTRL2)から取得
    'このメソッドを呼ぶ前にConnecitonを開いていた場合は閉じてからコールすること
    '引数:kubun1 = 区分1, kubun2 = 区分2, kubun3 = 区分3, sysKey = システム資源暗号化キー(Null可), inpKey = 入力ファイル暗号化キー(Null可), outKey = 出力ファイル暗号化キー(Nullの可), folKey = ディレクトリ圧縮キー(Null可)
    'sysKeyにNullを入れると、暗号化キーはDBから全て一括で取得する
    Public Function InitEncrypt(ByRef kubun1 As Integer, ByRef kubun2 As Integer, ByRef kubun3 As Integer, ByRef sysKey As String, ByRef inpKey As String, ByRef outKey As String, ByRef folKey As String) As Boolean
        ' Delegates with an empty ini folder, so TOGO.ini is looked up as .\TOGO.ini, relative to
        ' the current directory.
        Return InitEncrypt(kubun1, kubun2, kubun3, sysKey, inpKey, outKey, folKey, "")
    End Function

    '鍵情報及び区分1～3を取得する
    '既存プログラムとの整合性を取るため主に画面管理資源暗号化処理での利用を想定
    '区分1～3はDB(KZ71KBN)から、暗号化キーはDB(T92UA_CTRL2)から取得
    'このメソッドを呼ぶ前にConnecitonを開いていた場合は閉じてからコールすること
    '引数:kubun1 = 区分1, kubun2 = 区分2, kubun3 = 区分3, sysKey = システム資源暗号化キー(Null可), inpKey = 入力ファイル暗号化キー(Null可), outKey = 出力ファイル暗号化キー(Null可), folKey = ディレクトリ圧縮キー(Null可)
    'sysKeyにNullを入れると、暗号化キーはDBから全て一括で取得する
    Public Function InitEncrypt(ByRef kubun1 As Integer, ByRef kubun2 As Integer, ByRef kubun3 As Integer, ByRef sysKey As String, ByRef inpKey As String, ByRef outKey As String, ByRef folKey As String, ByRef togoIniPath As String) As Boolean
        ' A non-empty folder gets a trailing backslash if it lacks one, so C:\cfg and C:\cfg\ both
        ' give C:\cfg\TOGO.ini. A Nothing folder compares equal to an empty string in VB and keeps
        ' the default.
        Dim iniPath As String = ".\TOGO.ini"
        If togoIniPath <> "" Then
            Dim dir As String = togoIniPath
            If togoIniPath.Substring(togoIniPath.Length - 1) <> "\" Then
                dir = dir & "\"
            End If
            iniPath = dir & "TOGO.ini"
        End If

        Dim con As SqlConnection = Nothing
        ' A non-Nothing sysKey means the caller supplies all four keys and no database is read;
        ' the other three keys are copied as given, even when they are Nothing.
        If Not IsNothing(sysKey) Then
            SystemKey = sysKey
            InputFileKey = inpKey
            OutputFileKey = outKey
            FolderKey = folKey
        Else
            Try
                Dim tgbuild As New System.Data.SqlClient.SqlConnectionStringBuilder()
                ' Each setting is read from the TOGODB section of the encrypted TOGO.ini.$uencs;
                ' after the first read, the decrypted text comes from DecriptIniFileList.
                tgbuild.DataSource = GetDecryptIniFile(iniPath, "TOGODB", "ServerName")
                tgbuild.InitialCatalog = GetDecryptIniFile(iniPath, "TOGODB", "DbName")
                tgbuild.UserID = GetDecryptIniFile(iniPath, "TOGODB", "UserId")
                tgbuild.Password = GetDecryptIniFile(iniPath, "TOGODB", "Password")
                tgbuild.ConnectTimeout = GetDecryptIniFile(iniPath, "TOGODB", "CnTimeout")
                If IsNothing(tgbuild.DataSource) Or IsNothing(tgbuild.InitialCatalog) Or IsNothing(tgbuild.UserID) Or IsNothing(tgbuild.Password) Or IsNothing(tgbuild.ConnectTimeout) Then
                    Return False
                End If
                '主キー取得のため当日の日付情報を持つ
                ' Only rows whose TKYOENDD is later than today's yyyyMMdd string are read.
                Dim tToday As String = DateTime.Today.ToString("yyyyMMdd")
                con = New SqlConnection(tgbuild.ConnectionString)
                con.Open()
                ' Stored keys are themselves EncryptString output under FIXED_KEY, so each row is
                ' decrypted before use.
                Dim com = New SqlCommand("SELECT KBN, CRPTKEY FROM T92UA_CTRL2 WHERE TKYOENDD > @TODAY", con)
                com.Parameters.AddWithValue("@TODAY", tToday)
                Using dr As SqlDataReader = com.ExecuteReader()
                    Dim keyBytes() As Byte
                    Dim keyOrd As Integer
                    Dim keyString As String
                    Dim kbn As Integer
                    While dr.Read()
                        ' KBN 0 to 3 selects the system, input, output or folder key. Other values
                        ' are skipped, and a later row with the same KBN overwrites an earlier
                        ' one. A KBN with no valid row leaves that field unchanged.
                        kbn = dr("KBN")
                        If kbn < 0 Or 3 < kbn Then
                            Continue While
                        End If
                        keyOrd = dr.GetOrdinal("CRPTKEY")
                        ' GetBytes with a Nothing buffer returns the column length, which sizes
                        ' the array before the second call copies the bytes; a 33-byte value gives
                        ' keyBytes indices 0 to 32.
                        ReDim keyBytes(dr.GetBytes(keyOrd, 0, Nothing, 0, Integer.MaxValue) - 1)
                        dr.GetBytes(keyOrd, 0, keyBytes, 0, keyBytes.Length)
                        keyString = DecryptString(keyBytes, FIXED_KEY)
                        ' One undecryptable key aborts the whole load, but fields already assigned
                        ' from earlier rows keep their new values.
                        If IsNothing(keyString) Then
                            MessageBox.Show("暗号化キーの取得に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                            Return False
                        End If
                        Select Case kbn
                            Case 0
                                SystemKey = keyString
                            Case 1
                                InputFileKey = keyString
                            Case 2
                                OutputFileKey = keyString
                            Case 3
                                FolderKey = keyString
                        End Select
                    End While
                End Using
            Catch ex As Exception
                MessageBox.Show("暗号化キーの取得に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                Return False
            Finally
                ' Closing in Finally releases the connection on the Return paths inside the Try as
                ' well.
                If Not IsNothing(con) Then
                    con.Close()
                End If
            End Try
        End If

        con = Nothing
        ' A kubun1 of zero or more means the caller supplies all three steps. A negative kubun1
        ' loads them from the KW21DB database, and kubun2 and kubun3 are then ignored. The ByRef
        ' arguments are never written back.
        If kubun1 >= 0 Then
            Kbn1 = kubun1
            Kbn2 = kubun2
            Kbn3 = kubun3
        Else
            Try
                Dim kwbuild As New System.Data.SqlClient.SqlConnectionStringBuilder()
                kwbuild.DataSource = GetDecryptIniFile(iniPath, "KW21DB", "ServerName")
                kwbuild.InitialCatalog = GetDecryptIniFile(iniPath, "KW21DB", "DbName")
                kwbuild.UserID = GetDecryptIniFile(iniPath, "KW21DB", "UserId")
                kwbuild.Password = GetDecryptIniFile(iniPath, "KW21DB", "Password")
                kwbuild.ConnectTimeout = GetDecryptIniFile(iniPath, "KW21DB", "CnTimeout")
                If IsNothing(kwbuild.DataSource) Or IsNothing(kwbuild.InitialCatalog) Or IsNothing(kwbuild.UserID) Or IsNothing(kwbuild.Password) Or IsNothing(kwbuild.ConnectTimeout) Then
                    Return False
                End If
                con = New SqlConnection(kwbuild.ConnectionString)
                con.Open()
                ' If several rows match, the last one read wins; if none match, the step fields
                ' keep their current values.
                Dim com = New SqlCommand("SELECT * FROM KZ71KBN WHERE SUBSYSCD = '98'", con)
                Using dr As SqlDataReader = com.ExecuteReader()
                    While dr.Read()
                        Kbn1 = dr("KUBUN1")
                        Kbn2 = dr("KUBUN2")
                        Kbn3 = dr("KUBUN3")
                    End While
                End Using
            Catch ex As Exception
                MessageBox.Show("区分管理の取得に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                Return False
            Finally
                If Not IsNothing(con) Then
                    con.Close()
                End If
            End Try
        End If

        Return True
    End Function

    '区分別で暗号化キーが異なるファイルの暗号化と後処理をする
    '第二引数が「M」,「I」,「O」の場合、第一引数の区分が0なら処理せず成功を返す、区分が1なら第一引数のファイルを削除して成功を返す、区分が2なら第一引数のファイルを暗号化し第一引数のファイルを削除して成功を返す、区分が3なら第一引数のファイルを移動先ディレクトリへ移動して成功を返す
    '第二引数の入力区分における以下の項目は任意に変更可能
    '「M」: DB資源(内部キーマネージャ化) 及び 内部ファイル 用の区分
    '「I」: 入力ファイル連携で生成されたファイル用の区分(拡張子は ×× ※任意) 
    '「O」: 出力ファイル連携で出力するファイル用の区分(拡張子は ×× ※任意)
    Public Function DoEncryptFile(ByRef filename As String, ByRef kind As String) As Boolean
        Dim [step] As Integer = 0
        Dim key As String
        Select Case kind
            Case "M"
                [step] = Kbn1
                key = SystemKey
            Case "I"
                [step] = Kbn2
                key = InputFileKey
            Case "O"
                [step] = Kbn3
                key = OutputFileKey
            Case Else
                MessageBox.Show("暗号化の種別が不正です。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                Return False
        End Select
        ' A step value outside 0 to 3 matches no case, and the method returns True without
        ' touching the file.
        Select Case [step]
            '何もしない
            Case 0
                Return True

            'ファイルを削除する(復号化後連携がないまたは連携先システムが暗号化システムでない場合)
            Case 1
                Try
                    File.Delete(filename)
                Catch ex As Exception
                    MessageBox.Show("ファイル(" & filename & ")の削除に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
                End Try

            'ファイルの暗号化、平文ファイルの削除(復号化後連携先システムが暗号化システムの場合)
            Case 2
                ' The key is passed explicitly, so EncryptFile ignores its kind and writes
                ' filename.$uenc. The plaintext is deleted only after that succeeds, so a failed
                ' encryption leaves it in place.
                If Not EncryptFile(filename, Nothing, key) Then
                    Return False
                End If
                Try
                    File.Delete(filename)
                Catch ex As Exception
                    MessageBox.Show("ファイル(" & filename & ")の削除に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
                End Try

            'ファイルの移動(バッチ処理の動作確認用)
            Case 3
                ' The folder is the Drive and Path values of the FILESAVE section joined without a
                ' separator; for example, Drive D: and Path \save\ give D:\save\.
                If MoveDirectory.Length = 0 Then
                    Dim drive As String = GetIniFile(".\Kenpo.ini", "FILESAVE", "Drive")
                    If IsNothing(drive) Then
                        Return False
                    End If
                    Dim dir As String = GetIniFile(".\Kenpo.ini", "FILESAVE", "Path")
                    If IsNothing(dir) Then
                        Return False
                    End If
                    MoveDirectory = drive & dir
                End If
                Try
                    If Not Directory.Exists(MoveDirectory) Then
                        Directory.CreateDirectory(MoveDirectory)
                    End If
                Catch ex As Exception
                    MessageBox.Show("ディレクトリの作成(" & MoveDirectory & ")に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
                End Try
                Try
                    Dim baseName As String = Path.GetFileName(filename)
                    Dim saveFilename As String = Path.Combine(MoveDirectory, baseName)
                    ' Any existing copy at the target is replaced, then the source is copied and
                    ' deleted; if the copy throws, the source stays and False is returned.
                    If File.Exists(saveFilename) Then
                        File.Delete(saveFilename)
                    End If
                    File.Copy(filename, saveFilename, True)
                    File.Delete(filename)
                Catch ex As Exception
                    MessageBox.Show("ファイル(" & filename & ")の移動に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
                End Try
        End Select
        Return True
    End Function

    'ファイルの暗号化
    '引数1=暗号化対象ファイル(フルパス), 引数2=暗号化種別(「S」,「M」,「I」,「O」), 引数3=暗号化キー(Nothingの場合は種別用の暗号化キーが使用される)
    '暗号化種別が「S」の場合は拡張子 .$uencs、それ以外は拡張子 .$uenc のファイルを作成する
    Public Function EncryptFile(ByRef filename As String, ByRef kind As String, ByRef key As String) As Boolean
        ' An explicit key overrides kind and always yields .$uenc. Only kind S without a key uses
        ' FIXED_KEY and the .$uencs extension that DecryptFile and GetDecryptIniFile recognise.
        Dim ext As String = ".$uenc"
        Dim savekey As String
        If Not IsNothing(key) Then
            '暗号化キーの指定あり
            savekey = key
        Else
            '暗号化キーの指定なし
            Select Case kind
                Case "S"
                    savekey = FIXED_KEY
                    ext = ".$uencs"
                Case "M"
                    savekey = SystemKey
                Case "I"
                    savekey = InputFileKey
                Case "O"
                    savekey = OutputFileKey
                Case Else
                    MessageBox.Show("暗号化の種別が不正です。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
            End Select
        End If
        Dim str As String = ""
        Dim sr As StreamReader = Nothing
        Try
            'UTF - 8(BOM無し) の場合、nullが余計に入るためShiftJISで対応
            sr = New StreamReader(filename, System.Text.Encoding.GetEncoding("shift_jis"))
            ' The whole file is read as one string; EncryptString then re-encodes it as UTF-8
            ' before encrypting it.
            str = sr.ReadToEnd()
        Catch ex As Exception
            MessageBox.Show("ファイル（" & filename & "）の読み込みに失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        Finally
            If Not IsNothing(sr) Then
                sr.Close()
            End If
        End Try

        Dim result As Byte() = EncryptString(str, savekey)
        If IsNothing(result) Then
            MessageBox.Show("ファイル（" & filename & "）の暗号化に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If

        Dim fs As Stream = Nothing
        Dim bw As BinaryWriter = Nothing
        Try
            ' The output path is the input path plus the extension, so a.csv becomes a.csv.$uenc.
            ' FileMode.Create overwrites an existing output, and the source file is left in place.
            fs = File.Open(filename & ext, FileMode.Create, FileAccess.Write)
            bw = New BinaryWriter(fs)
            bw.Write(result)
        Catch ex As Exception
            MessageBox.Show("ファイル（" & filename & ext & "）の保存に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        Finally
            If bw IsNot Nothing Then
                bw.Close()
            End If
            If fs IsNot Nothing Then
                fs.Close()
            End If
        End Try

        Return True
    End Function

    'ファイルを復号化します
    '区分が「M」,「I」,「O」の場合は引数1=復号化対象ファイル(フルパス. 拡張子が ×.$uenc ). 第三引数が Nothing の場合は、第二引数で指定した区分用の暗号化キーが使用される
    Public Function DecryptFile(ByRef filename As String, ByRef kind As String, ByRef key As String) As Boolean
        Dim savekey As String
        If Not IsNothing(key) Then
            '暗号化キーの指定あり
            savekey = key
        Else
            '暗号化キーの指定なし
            Select Case kind
                Case "M"
                    savekey = SystemKey
                Case "I"
                    savekey = InputFileKey
                Case "O"
                    savekey = OutputFileKey
                Case Else
                    MessageBox.Show("暗号化の種別が不正です。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
            End Select
        End If
        ' GetExtension returns only the last extension, so a.csv.$uenc gives .$uenc, and the
        ' output written below is a.csv.
        Dim ext As String = Path.GetExtension(filename)
        If ext <> ".$uenc" And ext <> ".$uencs" Then
            MessageBox.Show("ファイル(" & filename & ")の拡張子が .$uenc または .$uencs ではありません。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If
        If ext = ".$uencs" Then
            savekey = FIXED_KEY
        End If
        Dim str As String = ""
        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
            ' The whole file is read into one array; its bytes follow EncryptString's layout and
            ' go straight to DecryptString.
            Dim length As Integer = fs.Length
            Dim bit(length - 1) As Byte
            fs.Read(bit, 0, fs.Length)
            str = DecryptString(bit, savekey)
            If IsNothing(str) Then
                MessageBox.Show("ファイル(" & filename & ")の復号化に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                Return False
            End If
        Catch ex As Exception
            MessageBox.Show("ファイル(" & filename & ")の読込に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        Finally
            If Not IsNothing(fs) Then
                fs.Close()
            End If
        End Try

        Dim sw As StreamWriter = Nothing
        Try
            ' The decrypted text is written back as Shift_JIS, the encoding EncryptFile read it
            ' with, and an existing plain file of that name is overwritten.
            Dim orgFilename As String = filename.Substring(0, filename.Length - ext.Length)
            sw = New StreamWriter(orgFilename, False, System.Text.Encoding.GetEncoding("shift_jis"))
            sw.Write(str)
        Catch ex As Exception
            MessageBox.Show("ファイル(" & filename & ")の保存に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        Finally
            If Not IsNothing(sw) Then
                sw.Close()
            End If
        End Try

        Return True
    End Function

    'ディレクトリの暗号化
    '引数1=圧縮元ファイルまたはディレクトリ(フルパス)、引数2=暗号化後ファイル(フルパス), 第三引数が Nothing の場合は folKey が使用される
    Public Function EncryptDirectory(ByRef dirname As String, ByRef filename As String, ByRef key As String) As Boolean
        Dim savekey As String
        If Not IsNothing(key) Then
            '暗号化キーの指定あり
            savekey = key
        Else
            '暗号化キーの指定なし
            savekey = FolderKey
        End If
        ' dirname may name a file or a directory; a file is added as one entry, and a directory is
        ' added with its contents.
        Dim isFile As Boolean = True
        If File.Exists(dirname) Then
            isFile = True
        ElseIf Directory.Exists(dirname) Then
            isFile = False
        Else
            MessageBox.Show("ファイルまたはディレクトリ(" & dirname & ")は存在しません。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If

        Try
            Using zip As New Ionic.Zip.ZipFile()
                ' Entry names are always stored in Shift_JIS, which DecryptDirectory also uses
                ' when reading. Each entry is encrypted with WinZip AES-256 under the chosen
                ' password, and Zip64 is used only when the archive needs it.
                zip.AlternateEncoding = System.Text.Encoding.GetEncoding("shift_jis")
                zip.AlternateEncodingUsage = Ionic.Zip.ZipOption.Always
                zip.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
                zip.UseZip64WhenSaving = Ionic.Zip.Zip64Option.AsNecessary
                zip.Comment = ""
                zip.Password = savekey
                zip.Encryption = Ionic.Zip.EncryptionAlgorithm.WinZipAes256
                If isFile Then
                    zip.AddFile(dirname)
                Else
                    zip.AddDirectory(dirname)
                End If
                zip.Save(filename)
            End Using
        Catch ex As Exception
            MessageBox.Show("ディレクトリ(" & filename & ")のZIP化に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Extracts an archive made by EncryptDirectory into dirname, using the given key or FolderKey
    ''' and overwriting existing files. Every entry name is checked with IsInsideDirectory before
    ''' anything is extracted, so an archive with even one entry that resolves outside dirname is
    ''' refused as a whole.
    ''' </summary>
    Public Function DecryptDirectory(ByRef filename As String, ByRef dirname As String, ByRef key As String) As Boolean
        Dim savekey As String
        If Not IsNothing(key) Then
            '暗号化キーの指定あり
            savekey = key
        Else
            '暗号化キーの指定なし
            savekey = FolderKey
        End If

        '既存のファイルは上書きする。
        Try
            Dim options = New Ionic.Zip.ReadOptions()
            options.Encoding = System.Text.Encoding.GetEncoding("shift_jis")
            ' Progress messages from the zip library go to the console.
            options.StatusMessageWriter = System.Console.Out
            Using zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(filename, options)
                zip1.Password = savekey
                zip1.ExtractExistingFile = Ionic.Zip.ExtractExistingFileAction.OverwriteSilently
                For Each e As Ionic.Zip.ZipEntry In zip1
                    If Not IsInsideDirectory(dirname, e.FileName) Then
                        MessageBox.Show("ファイル(" & filename & ")の解凍に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                        Return False
                    End If
                Next
                For Each e As Ionic.Zip.ZipEntry In zip1
                    ' Extraction starts only after every name has passed the check. An error in
                    ' any entry, such as a wrong password, ends the loop through the Catch, and
                    ' entries extracted before it stay on disk.
                    e.Extract(dirname, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using
        Catch ex As Exception
            MessageBox.Show("ファイル(" & filename & ")の解凍に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End Try
        Return True
    End Function

    '展開先ディレクトリ配下のパスかどうかを判定する
    Private Function IsInsideDirectory(ByVal baseDir As String, ByVal entryName As String) As Boolean
        ' A Nothing or empty base is checked against the current directory.
        Dim basePath As String = If(String.IsNullOrEmpty(baseDir), Directory.GetCurrentDirectory(), Path.GetFullPath(baseDir))
        ' The trailing separator stops a sibling folder from passing: with base C:\out, the entry
        ' ..\output\x.txt resolves to C:\output\x.txt, which starts with C:\out but not with
        ' C:\out\.
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            basePath &= Path.DirectorySeparatorChar
        End If
        Dim target As String = Path.GetFullPath(Path.Combine(basePath, entryName))
        ' The comparison ignores case, as Windows paths do; an entry such as sub/a.txt is
        ' normalised to C:\out\sub\a.txt and passes.
        Return target.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    'ディレクトリの削除。存在していない場合も削除出来ていると判断する
    Public Function DeleteDirectory(ByRef dirname As String) As Boolean
        ' A Nothing or empty name is refused before Directory.Delete is called.
        If IsNothing(dirname) OrElse dirname.Length = 0 Then
            MessageBox.Show("ディレクトリ(" & dirname & ")の削除に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If
        Try
            'ディレクトリとその中に含まれるすべてのファイルとサブディレクトリを削除
            Directory.Delete(dirname, True)
        Catch ex As DirectoryNotFoundException
            '存在しない場合は成功を返す
            Return True
        Catch ex As Exception
            MessageBox.Show("ディレクトリ(" & dirname & ")の削除に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "文字列暗号/復号処理関連"

    '文字列の暗号化 ※暗号化キーの指定なしの場合はシステム資源暗号化キーを使用
    'エラー時はNothingを返す
    Public Function EncryptString(ByRef value As String, ByRef key As String) As Byte()
        ' A Nothing key falls back to SystemKey; DecryptString uses the same rule, so both sides
        ' agree when neither passes a key.
        Dim savekey As String
        If IsNothing(key) Then
            savekey = SystemKey
        Else
            savekey = key
        End If

        Try
            'AES暗号利用時に必要な初期化ベクトル用の領域
            Dim vecs(BLOCK_BYTES - 1) As Byte
            'AES暗号方式を対応
            Dim encrypted As Byte()

            Using aes As New AesCryptoServiceProvider
                'AES暗号化キー作成
                Dim keys() As Byte = System.Text.Encoding.UTF8.GetBytes(savekey)
                ' For example, key abc gives 3 bytes followed by 29 zero bytes, and a key longer
                ' than 32 UTF-8 bytes is cut to its first 32.
                Dim key32bytes() As Byte
                ReDim key32bytes(KEY_BYTES - 1)
                For i = 0 To KEY_BYTES_UBOUND
                    If i < keys.Length Then
                        key32bytes(i) = keys(i)
                    Else
                        key32bytes(i) = 0
                    End If
                Next
                ' AES暗号利用時のオプションを指定
                aes.BlockSize = BLOCK_SIZE
                aes.KeySize = KEY_SIZE
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7
                aes.Key = key32bytes
                '初期化ベクトル用データを作成
                aes.GenerateIV()
                Array.Copy(aes.IV, vecs, aes.IV.Length)
                'AES暗号化オブジェクトを作る
                Dim encryptor = aes.CreateEncryptor(aes.Key, aes.IV)
                ' ストリームに情報を書き込む
                Dim ms As New MemoryStream()
                Using cs As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                    Using sw As New StreamWriter(cs)
                        sw.Write(value)
                    End Using
                    ' ToArray is taken after the StreamWriter is disposed, which closes the
                    ' CryptoStream and writes the final padded block; MemoryStream.ToArray still
                    ' works on a closed stream. For example, abc is 3 UTF-8 bytes and pads to one
                    ' 16-byte block.
                    encrypted = ms.ToArray()
                End Using
            End Using

            '返却バイト列の作成
            Dim result(vecs.Length + encrypted.Length) As Byte
            'マスク鍵用のデータ
            Dim maskKey(0) As Byte
            'マスク鍵作成、マスク鍵数値設定
            Dim rnCryptoServiceProvider As New RNGCryptoServiceProvider
            ' Byte 0 is a random mask, bytes 1 to 16 are the IV XORed with it, and the ciphertext
            ' starts at byte 17. For abc, the result is 1 + 16 + 16 = 33 bytes, which is exactly
            ' the length given by the upper bound vecs.Length + encrypted.Length.
            rnCryptoServiceProvider.GetBytes(maskKey)
            result(0) = maskKey(0)
            '初期化ベクトルの排他的論理和（可逆）
            For i = 0 To BLOCK_BYTES_UBOUND
                result(i + 1) = vecs(i) Xor maskKey(0)
            Next i
            '暗号化データを連結
            encrypted.CopyTo(result, vecs.Length + 1)
            Return result
        Catch ex As Exception
            'エラー発生時にはNothingを返す
            Return Nothing
        End Try
    End Function

    '文字列の復号化 ※暗号化キーの指定なしの場合はシステム資源暗号化キーを使用
    'エラー時はNothingを返す
    Public Function DecryptString(ByRef value As Byte(), ByRef key As String) As String
        Dim savekey As String
        If IsNothing(key) Then
            savekey = SystemKey
        Else
            savekey = key
        End If

        Try
            '定数長分の初期化ベクトルを用意
            Dim vecs(BLOCK_BYTES - 1) As Byte
            'マスク鍵の復号化
            Dim maskKey As Byte
            ' An input shorter than 17 bytes, or Nothing, makes the mask or IV reads throw, which
            ' is caught and returned as Nothing.
            maskKey = value(0)
            '初期化ベクトルのマスクを解除
            For i = 0 To BLOCK_BYTES_UBOUND
                ' XOR with the same mask byte undoes the masking applied in EncryptString and
                ' restores the original IV.
                vecs(i) = value(i + 1) Xor maskKey
            Next i
            '暗号化されたデータのバイト数を調べて、そのバイト数を持つ配列を設定する
            Dim aeslen As Integer
            ' VB array bounds are upper bounds, so cipherText gets aeslen + 1 = value.Length - 17
            ' elements, which is everything after the mask byte and the masked IV. For a 33-byte
            ' input, aeslen is 15 and 16 ciphertext bytes are copied.
            aeslen = value.Length - vecs.Length - 2
            Dim cipherText(aeslen) As Byte
            For i = 0 To aeslen
                cipherText(i) = value(i + 1 + vecs.Length)
            Next i
            'AES暗号化キーを変換
            Dim keys() As Byte = System.Text.Encoding.UTF8.GetBytes(savekey)
            '暗号化キーを32byteに調整
            Dim key32bytes() As Byte
            ReDim key32bytes(KEY_BYTES - 1)
            For i = 0 To KEY_BYTES_UBOUND
                If i < keys.Length Then
                    key32bytes(i) = keys(i)
                Else
                    key32bytes(i) = 0
                End If
            Next i
            Dim text As String = Nothing
            ' Only the key and IV are set, so the provider's defaults, CBC and PKCS7, must match
            ' the mode and padding that EncryptString sets explicitly.
            Using aes As New AesCryptoServiceProvider
                aes.Key = key32bytes
                aes.IV = vecs
                'AES復号化オブジェクトを作る
                Dim decryptor = aes.CreateDecryptor(aes.Key, aes.IV)
                Using ms As New MemoryStream(cipherText)
                    Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                        ' StreamReader reads UTF-8 unless it finds another BOM, which matches the
                        ' BOM-less UTF-8 that EncryptString writes. Any exception during
                        ' decryption, including a padding failure, returns Nothing.
                        Using sr As New StreamReader(cs)
                            text = sr.ReadToEnd()
                        End Using
                    End Using
                End Using
            End Using
            '文字列を返す
            Return text
        Catch ex As Exception
            '復号化に失敗した場合はnullを返す
            Return Nothing
        End Try
    End Function

    '文字列を符号化する
    Public Function EncryptBase64(ByRef value As String, ByRef key As String) As String
        ' Returns the EncryptString bytes as Base64, or Nothing when encryption failed; a Nothing
        ' key means SystemKey.
        Dim encstrs() As Byte = EncryptString(value, key)
        If IsNothing(encstrs) Then
            Return Nothing
        End If

        Dim result As String
        Try
            result = Convert.ToBase64String(encstrs)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return Nothing
        End Try
        Return result
    End Function

    '文字列を復号化する
    Public Function DecryptBase64(ByRef value As String, ByRef key As String) As String
        Dim decstrs() As Byte = Nothing
        Try
            ' Invalid Base64 is reported with the exception message; the decoded bytes must then
            ' follow EncryptString's layout.
            decstrs = Convert.FromBase64String(value)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return Nothing
        End Try

        Return DecryptString(decstrs, key)
    End Function

    'ファイル(Shift-JIS)から読込(暗号化文字列)
    'ファイルの拡張子が .$uencs となる
    Public Function GetDecryptIniFile(ByRef filename As String, ByRef sectionName As String, ByRef key As String) As String
        Dim str As String = ""
        ' The cache key is the path string exactly as passed, without the .$uencs suffix.
        If DecriptIniFileList.ContainsKey(filename) Then
            str = DecriptIniFileList.Item(filename)
        Else
            Dim fs As FileStream = Nothing
            Try
                ' The file on disk is filename plus .$uencs, decrypted with FIXED_KEY, which is
                ' the key and extension that EncryptFile uses for kind S without a key, so
                ' EncryptFile can produce such files.
                fs = New FileStream(filename & ".$uencs", FileMode.Open, FileAccess.Read)
                Dim length As Integer = fs.Length
                Dim bit(length - 1) As Byte
                fs.Read(bit, 0, fs.Length)
                fs.Close()
                str = DecryptString(bit, FIXED_KEY)
                If IsNothing(str) Then
                    MessageBox.Show("ファイル(" & filename & ".$uencs)の復号化に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return Nothing
                End If
            Catch ex As Exception
                MessageBox.Show("ファイル(" & filename & ".$uencs)の復号化に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                Return Nothing
            Finally
                If Not IsNothing(fs) Then
                    fs.Close()
                End If
            End Try
            DecriptIniFileList.Add(filename, str)
        End If

        ' Lines are split on CRLF only, and lines of one character or less are skipped. A line
        ' starting with [ ends the search once the section has been found. The section header must
        ' start its line: [TOGODB] matches, while [TOGODB2] does not.
        Dim sa() As String = Split(str, vbCrLf)
        Dim flg As Boolean = False
        Dim secName As String = "[" & sectionName & "]"
        For Each s As String In sa
            If s.Length > 1 Then
                If s.Substring(0, 1) = "[" Then
                    If flg Then
                        '次のセクションがみつかった
                        Exit For
                    End If
                    If InStr(s, secName) = 1 Then
                        'セクションがみつかった
                        flg = True
                        Continue For
                    End If
                End If
                ' Only the first matching key in the section counts, and its value is the rest of
                ' the line: with key DbName, the line DbName=ABC returns ABC, while DbName = ABC
                ' does not match because of the space.
                If flg Then
                    'セクションがみつかっている状態なら
                    If InStr(s, key & "=") = 1 Then
                        'キーがみつかった
                        Return s.Substring(key.Length + 1)
                    End If
                End If
            End If
        Next

        ' Reached when the section or the key is absent, so the caller gets Nothing after this
        ' message.
        MessageBox.Show("ファイル（" & filename & "）にセクション（" & sectionName & "）のキー（" & key & "）が存在しません。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
        Return Nothing
    End Function

    'iniファイル(Shift-JIS)から読込(非暗号化文字列)
    '"filename", "sectionName", "key"にNothingを指定できない
    Private Function GetIniFile(ByRef filename As String, ByRef sectionName As String, ByRef key As String) As String
        ' Reads a plain Shift_JIS ini on every call, with no cache, and applies the same section
        ' and key rules as GetDecryptIniFile.
        Dim str As String = ""
        Dim sr As StreamReader = Nothing
        Try
            'UTF - 8(BOM無し) の場合、先頭に余計な文字が入るためShiftJISで対応
            sr = New StreamReader(filename, System.Text.Encoding.GetEncoding("shift_jis"))
            str = sr.ReadToEnd()
        Catch ex As Exception
            MessageBox.Show("ファイル（" & filename & "）の読込みに失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return Nothing
        Finally
            If Not IsNothing(sr) Then
                sr.Close()
            End If
        End Try

        Dim sa() As String = Split(str, vbCrLf)
        Dim flg As Boolean = False
        Dim secName As String = "[" & sectionName & "]"
        For Each s As String In sa
            If s.Length > 1 Then
                If s.Substring(0, 1) = "[" Then
                    If flg Then
                        '次のセクションがみつかった
                        Exit For
                    End If
                    If InStr(s, secName) = 1 Then
                        'セクションがみつかった
                        flg = True
                        Continue For
                    End If
                End If
                If flg Then
                    'セクションがみつかっている状態なら
                    If InStr(s, key & "=") = 1 Then
                        'キーがみつかった
                        Return s.Substring(key.Length + 1)
                    End If
                End If
            End If
        Next

        MessageBox.Show("ファイル（" & filename & "）にセクション（" & sectionName & "）のキー（" & key & "）が存在しません。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
        Return Nothing
    End Function

    '鍵情報及び区分1～3を返す
    '既存プログラムとの整合性を取るため残しておく
    Public Function GetEncryptKey(ByRef fixedKey As String, ByRef kubun1 As Integer, ByRef kubun2 As Integer, ByRef kubun3 As Integer, ByRef sysKey As String, ByRef inpKey As String, ByRef outKey As String, ByRef folKey As String) As Boolean
        ' Hands out the loaded keys and steps only to callers that pass the same fixed key;
        ' otherwise the ByRef arguments stay unchanged.
        If fixedKey <> FIXED_KEY Then
            Return False
        End If
        'kubun1,2,3
        kubun1 = Kbn1
        kubun2 = Kbn2
        kubun3 = Kbn3
        'sysKey
        sysKey = SystemKey
        'inpKey
        inpKey = InputFileKey
        'outKey
        outKey = OutputFileKey
        'folKey
        folKey = FolderKey

        Return True
    End Function



#End Region


#Region "文字列復号処理(PSoC内部で使用するためのもの)"
    '共有メモリから鍵情報及び区分1～3を取得する
    Public Function InitEncryptPsoc() As Boolean
        ' read has 33 elements because VB array bounds are upper bounds. ReadArray fills the first
        ' 32, and the last stays 0; TrimEnd later removes it along with any zero padding in the
        ' key.
        Dim read(SHARED_MEMORY_PASSWORD_SIZE) As Byte
        Dim readOne(0) As Byte
        Dim item As String = ""
        Dim offset As Long

        Try
            ' In block 1, byte 0 is skipped, the step character is at 1, byte 2 is skipped, and
            ' the key runs from 3 to 34. Blocks 2 and 3 repeat this from 35 and 70. The fourth key
            ' runs from 108 to 139, after skipping 105 to 107, ending at SHARED_MEMORY_SIZE 140.
            offset = 0
            Using mmf As MemoryMappedFile = MemoryMappedFile.OpenExisting(SHARED_MEMORY_NAME)
                Using reader As MemoryMappedViewAccessor = mmf.CreateViewAccessor(0, SHARED_MEMORY_SIZE)
                    readOne(0) = reader.ReadByte(offset)
                    '区分1
                    offset += 1
                    readOne(0) = reader.ReadByte(offset)
                    offset += 1
                    ' The step byte must decode to one of the characters 0 to 3; the string is
                    ' converted to an Integer on assignment, so here Kbn1 only ever gets 0 to 3.
                    item = SHIFT_JIS.GetString(readOne)
                    If item <> "0" And item <> "1" And item <> "2" And item <> "3" Then
                        MessageBox.Show("共有メモリの区分1の値が不正です。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                        Return False
                    Else
                        Kbn1 = item
                    End If
                    'パスワード1
                    readOne(0) = reader.ReadByte(offset)
                    offset += 1
                    reader.ReadArray(offset, read, 0, SHARED_MEMORY_PASSWORD_SIZE)
                    offset += SHARED_MEMORY_PASSWORD_SIZE
                    item = SHIFT_JIS.GetString(read)
                    ' Zero bytes at the end of the 32-byte key field are trimmed, so a key shorter
                    ' than 32 bytes is stored zero-filled in shared memory.
                    Me.SystemKey = item.TrimEnd(Chr(0))
                    '区分2
                    readOne(0) = reader.ReadByte(offset)
                    offset += 1
                    readOne(0) = reader.ReadByte(offset)
                    offset += 1
                    item = SHIFT_JIS.GetString(readOne)
                    If item <> "0" And item <> "1" And item <> "2" And item <> "3" Then
                        MessageBox.Show("共有メモリの区分2の値が不正です。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                        Return False
                    Else
                        Kbn2 = item
                    End If
                    'パスワード2
                    readOne(0) = reader.ReadByte(offset)
                    offset += 1
                    reader.ReadArray(offset, read, 0, SHARED_MEMORY_PASSWORD_SIZE)
                    offset += SHARED_MEMORY_PASSWORD_SIZE
                    item = SHIFT_JIS.GetString(read)
                    Me.InputFileKey = item.TrimEnd(Chr(0))
                    '区分3
                    readOne(0) = reader.ReadByte(offset)
                    offset += 1
                    readOne(0) = reader.ReadByte(offset)
                    offset += 1
                    item = SHIFT_JIS.GetString(readOne)
                    If item <> "0" And item <> "1" And item <> "2" And item <> "3" Then
                        MessageBox.Show("共有メモリの区分3の値が不正です。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                        Return False
                    Else
                        Kbn3 = item
                    End If
                    'パスワード3
                    readOne(0) = reader.ReadByte(offset)
                    offset += 1
                    reader.ReadArray(offset, read, 0, SHARED_MEMORY_PASSWORD_SIZE)
                    offset += SHARED_MEMORY_PASSWORD_SIZE
                    item = SHIFT_JIS.GetString(read)
                    Me.OutputFileKey = item.TrimEnd(Chr(0))
                    'パスワード4
                    offset += 3
                    reader.ReadArray(offset, read, 0, SHARED_MEMORY_PASSWORD_SIZE)
                    item = SHIFT_JIS.GetString(read)
                    Me.FolderKey = item.TrimEnd(Chr(0))
                End Using
            End Using
        Catch ex As Exception
            ' A mapping that has not been created, or a view that cannot be opened, ends up here.
            MessageBox.Show("共有メモリの取得に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End Try

        Return True
    End Function

    '文字列を復号化する
    Public Function DecryptBase64Psoc(ByRef value As String, ByRef key As String) As String
        Dim decstrs() As Byte = Nothing
        Try
            decstrs = Convert.FromBase64String(value)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return Nothing
        End Try

        ' Works like DecryptBase64, except that the bytes go to DecryptStringPsoc.
        Return DecryptStringPsoc(decstrs, key)
    End Function

    Public Function DecryptStringPsoc(ByRef value As Byte(), ByRef key As String) As String
        ' A Static local in an instance method keeps one AES object per instance across calls. It
        ' is built from SystemKey on the first call without a key, so a later change to SystemKey
        ' does not reach it.
        Static aes As KW21.Security.AES = Nothing
        Try
            If IsNothing(key) Then
                If IsNothing(aes) Then
                    aes = New KW21.Security.AES(SystemKey)
                End If
                Return aes.Decrypt(value)
            Else
                ' With an explicit key, the shared Decrypt overload is used and nothing is cached;
                ' any exception returns Nothing.
                Return KW21.Security.AES.Decrypt(value, key)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

End Class
