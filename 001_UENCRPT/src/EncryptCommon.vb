' Encrypts, decrypts, deletes or moves application files, folders and strings using AES keys and
' three mode values that are loaded once per instance. InitEncrypt fills the four keys and the
' three mode values, either from its arguments or from SQL Server. The connection settings for SQL
' Server come from TOGO.ini.$uencs, which is decrypted with FIXED_KEY through GetDecryptIniFile
' and cached per path. DoEncryptFile then uses a kind letter to pick a mode and a key, and
' dispatches to delete, EncryptFile or a move. Every byte-level operation goes through
' EncryptString and DecryptString, which share one layout: a random mask byte, a 16-byte IV XORed
' with that mask, then AES-CBC ciphertext. Folder encryption instead writes a password-protected
' WinZip AES-256 archive using the folder key.
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Data.SqlClient
Imports Ionic.Zip
Imports System.Windows.Forms

''' <summary>
''' The key and mode fields start empty or zero and hold whatever InitEncrypt last stored, so
''' DoEncryptFile and the kind-based lookups return no-ops or empty-key results if InitEncrypt has
''' not run. MoveDirectory is filled on the first mode-3 move and reused after that, and
''' DecriptIniFileList caches decrypted ini text for the life of the instance.
''' </summary>
Public Class EncryptCommon

    ''' <summary>
    ''' 暗号化キー（ システム）
    ''' </summary>
    Private SystemKey As String = ""

    ''' <summary>
    ''' 暗号化キー（ インプットファイル）
    ''' </summary>
    Dim InputFileKey As String = ""

    ''' <summary>
    ''' 暗号化キー（ アウトプットファイル）
    ''' </summary>
    Dim OutputFileKey As String = ""

    ''' <summary>
    ''' 暗号化キー（ フォルダ）
    ''' </summary>
    Dim FolderKey As String = ""

    ''' <summary>
    ''' 区分管理１
    ''' </summary>
    Dim KubunKanri1 As Integer = 0

    ''' <summary>
    ''' 区分管理２
    ''' </summary>
    Dim KubunKanri2 As Integer = 0

    ''' <summary>
    ''' 区分管理３
    ''' </summary>
    Dim KubunKanri3 As Integer = 0

    ''' <summary>
    '''  ディレクトリ移動先のフルパス名
    ''' </summary>
    Dim MoveDirectory As String = ""

    ''' <summary>
    ''' 複合化された INIファイルのリスト
    ''' </summary>
    Private DecriptIniFileList As Hashtable = New Hashtable

    ''' <summary>
    ''' Used wherever a fixed key is required: the database key column, the .$uencs ini files, and
    ''' kind "S" files.
    ''' </summary>
    Private Const FIXED_KEY              As String = "YOUR_FIXED_KEY"
    ''' <summary>
    ''' The sizes come in pairs. 128 bits equals 16 bytes and 256 bits equals 32 bytes; the _UBOUND
    ''' values are one less because a VB array declared as x(15) has 16 elements.
    ''' </summary>
    Private Const BLOCK_SIZE             As Integer = 128
    Private Const KEY_SIZE               As Integer = 256
    Private Const BLOCK_BYTES            As Integer = 16
    Private Const BLOCK_BYTES_UBOUND     As Integer = 15
    Private Const KEY_BYTES              As Integer = 32
    Private Const KEY_BYTES_UBOUND       As Integer = 31
    Private Const SHARED_MEMORY_BLOCK_SIZE As Integer = 35
    Private Const SHARED_MEMORY_PASSWORD_SIZE As Integer = 32
    Private Const SHARED_MEMORY_SIZE As Integer = 140
    Private Const SHARED_MEMORY_NAME As String = "Local\UbsCryptKey"

    'Shift-JISに変換するためのオブジェクトを作成
    Private SHIFT_JIS As Encoding = Encoding.GetEncoding(932)
        

    ''' <summary>
    ''' 暗号化のための初期化処理
    ''' </summary>
    ''' <remarks>
    ''' ・データベースにアクセスし、暗号化キーを取得する。
    '''   すでにブロック引数で暗号化キーが与えられている場合はその値を採用する。
    ''' ・データベースにアクセスし、区分管理の値を取得する。
    '''   すでにブロック引数で区分管理の値が与えられている場合はその値を採用する。
    ''' </remarks>
    Public Function InitEncrypt(ByRef kubun1 As Integer, ByRef kubun2 As Integer, ByRef kubun3 As Integer, ByRef sysKey As String, ByRef inpKey As String, ByRef outKey As String, ByRef folKey As String) As Boolean

        ' Passes an empty TOGO.ini folder, so the settings file is read as .\TOGO.ini relative to
        ' the current directory.
        Return InitEncrypt(kubun1, kubun2, kubun3, sysKey, inpKey, outKey, folKey, "")

    End Function
    Public Function InitEncrypt(ByRef kubun1 As Integer, ByRef kubun2 As Integer, ByRef kubun3 As Integer, Optional ByRef sysKey As String = Nothing, Optional ByRef inpKey As String = Nothing, Optional ByRef outKey As String = Nothing, Optional ByRef folKey As String = Nothing, Optional ByRef togoIniPath As String = "") As Boolean

        Dim cn As SqlClient.SqlConnection

        Dim cmd As SqlClient.SqlCommand

        Dim dr As SqlClient.SqlDataReader

        ' Builds the settings path from the optional folder argument. For example, "C:\conf"
        ' becomes "C:\conf\TOGO.ini" because a backslash is appended when it is missing.
        ' GetDecryptIniFile then opens that name with ".$uencs" added.
        Dim fullPathTOGO As String = ".\TOGO.ini"
        Dim tmp As String
        If togoIniPath <> "" Then

            tmp = togoIniPath
            If togoIniPath.Substring(togoIniPath.Length - 1) <> "\" Then
                tmp = tmp & "\"
            End If

            fullPathTOGO = tmp & "TOGO.ini"

        End If

        cn = Nothing

        ''暗号化キーの取得
        If Not IsNothing(sysKey) Then
            SystemKey = sysKey

            InputFileKey = inpKey
            OutputFileKey = outKey
            FolderKey = folKey
        Else
            Try
                Dim builder As New SqlConnectionStringBuilder()
                ' Each GetDecryptIniFile call shows its own message box when the file cannot be
                ' decrypted or the key is missing. Any exception raised while building or opening
                ' the connection is caught by the outer Catch, which returns False.
                builder.DataSource = GetDecryptIniFile(fullPathTOGO, "TOGODB", "ServerName")
                builder.InitialCatalog = GetDecryptIniFile(fullPathTOGO, "TOGODB", "DbName")
                builder.UserID = GetDecryptIniFile(fullPathTOGO, "TOGODB", "UserId")
                builder.Password = GetDecryptIniFile(fullPathTOGO, "TOGODB", "Password")
                builder.ConnectTimeout = GetDecryptIniFile(fullPathTOGO, "TOGODB", "CnTimeout")

                If IsNothing(builder.DataSource) Or IsNothing(builder.InitialCatalog) Or IsNothing(builder.UserID) Or IsNothing(builder.Password) Or IsNothing(builder.ConnectTimeout) Then
                    Return False
                End If

                Dim NowDay As String

                ' Today's date as yyyyMMdd is converted to an eight-digit integer, so the query
                ' keeps only rows whose TKYOENDD is a later date in the same numeric form.
                NowDay = DateTime.Today.ToString("yyyyMMdd")

                cn = New SqlConnection(builder.ConnectionString)
                cn.Open()
                cmd = New SqlCommand("SELECT KBN, CRPTKEY FROM T92UA_CTRL2 WHERE TKYOENDD > @NowDay", cn)
                cmd.Parameters.AddWithValue("@NowDay", CInt(NowDay))

                dr = cmd.ExecuteReader()

                Try
                    Dim kbn As Integer
                    Dim key As String
                    Dim idx As Integer
                    Dim enc() As Byte

                    ' Rows are applied in reader order, so if two rows share a KBN, the later
                    ' row's key overwrites the earlier one. A KBN without any row leaves that
                    ' field at its previous value.
                    While dr.Read()

                        kbn = dr("KBN")

                        ' Only KBN 0 to 3 map to a key field; any other value is skipped instead
                        ' of failing.
                        If (kbn < 0) Or (3 < kbn) Then
                            Continue While
                        End If

                        idx = dr.GetOrdinal("CRPTKEY")

                        ' The first GetBytes call, given a Nothing buffer, returns the column's
                        ' total length. That length sizes the array, and the second call fills it.
                        ReDim enc(dr.GetBytes(idx, 0, Nothing, 0, Integer.MaxValue) - 1)
                        dr.GetBytes(idx, 0, enc, 0, enc.Length)

                        ' The stored key is itself in EncryptString's layout and is decrypted with
                        ' FIXED_KEY. A failure aborts the whole initialisation; keys assigned from
                        ' earlier rows stay in their fields.
                        key = DecryptString(enc, FIXED_KEY)

                        If IsNothing(key) Then
                            MessageBox.Show("暗号化キーの取得に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                            Return False
                        End If

                        Select Case kbn
                            Case 0
                                SystemKey = key
                            Case 1
                                InputFileKey = key
                            Case 2
                                OutputFileKey = key
                            Case 3
                                FolderKey = key

                        End Select

                    End While
                Finally

                    If Not IsNothing(dr) Then
                        dr.Dispose()
                    End If
                End Try
            Catch ex As Exception
                MessageBox.Show("暗号化キーの取得に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                Return False
            Finally
                ' Runs on every exit path, including the early Return False inside the loop, so
                ' the connection is closed even when a key fails to decrypt.
                If Not IsNothing(cn) Then
                    cn.Close()
                End If
            End Try

        End If

        '区分管理の取得
        cn = Nothing

        ' A non-negative kubun1 means the caller supplies all three mode values. A negative value
        ' makes the method load them from the KW21DB database named in the same TOGO.ini.
        If kubun1 >= 0 Then
            KubunKanri1 = kubun1
            KubunKanri2 = kubun2
            KubunKanri3 = kubun3

        Else
            Try

                Dim builder As New SqlConnectionStringBuilder()
                '区分管理はKW21から取得する
                builder.DataSource = GetDecryptIniFile(fullPathTOGO, "KW21DB", "ServerName")
                builder.InitialCatalog = GetDecryptIniFile(fullPathTOGO, "KW21DB", "DbName")
                builder.UserID = GetDecryptIniFile(fullPathTOGO, "KW21DB", "UserId")
                builder.Password = GetDecryptIniFile(fullPathTOGO, "KW21DB", "Password")
                builder.ConnectTimeout = GetDecryptIniFile(fullPathTOGO, "KW21DB", "CnTimeout")

                If IsNothing(builder.DataSource) Or IsNothing(builder.InitialCatalog) Or IsNothing(builder.UserID) Or IsNothing(builder.Password) Or IsNothing(builder.ConnectTimeout) Then
                    Return False
                End If

                cn = New SqlConnection(builder.ConnectionString)
                cn.Open()
                cmd = New SqlCommand("SELECT * FROM KZ71KBN WHERE SUBSYSCD = '98'", cn)

                dr = cmd.ExecuteReader()

                Try
                    ' The query can return several rows, and each one overwrites the three fields,
                    ' so the last row wins. With no rows, the fields keep their earlier values,
                    ' which are zero on a fresh instance.
                    While dr.Read()
                        KubunKanri1 = dr("KUBUN1")
                        KubunKanri2 = dr("KUBUN2")
                        KubunKanri3 = dr("KUBUN3")
                    End While
                Finally
                    If Not IsNothing(dr) Then
                        dr.Dispose()
                    End If
                End Try

            Catch ex As Exception
                MessageBox.Show("区分管理の取得に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                Return False
            Finally
                If Not IsNothing(cn) Then
                    cn.Close()
                End If
            End Try

        End If

        Return True

    End Function

    ''' <summary>
    ''' ファイルの暗号化処理
    ''' </summary>
    ''' <remarks>
    ''' ・ファイルを削除する場合（区分管理の値が１の場合）
    '''   物理ファイルを削除する。
    ''' ・ファイルを暗号化する場合（区分管理の値が２の場合）
    '''   ファイルを暗号化してファイルに変換後、物理ファイルを削除する。
    ''' ・ファイルをパス名移動する場合（区分管理の値が３の場合）
    '''   ディレクトリを作成後、物理ファイルを移動する。
    ''' </remarks>
    Public Function DoEncryptFile(ByRef filename As String, ByRef kind As String) As Boolean

        Dim style As Integer = 0
        Dim key As String


        ' The kind letter selects both the mode value and the key. "M" uses KubunKanri1 with
        ' SystemKey, "I" uses KubunKanri2 with InputFileKey, and "O" uses KubunKanri3 with
        ' OutputFileKey.
        Select Case kind
            Case "M"
                style = KubunKanri1
                key = SystemKey
            Case "I"
                style = KubunKanri2
                key = InputFileKey

            Case "O"
                style = KubunKanri3
                key = OutputFileKey

            Case Else
                MessageBox.Show("暗号化の種別が不正です。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                Return False

        End Select

        ' A mode outside 0 to 3 matches no Case and falls through to Return True, leaving the file
        ' untouched.
        Select Case style
            Case 0  ' 変換なし
                Return True

            Case 1  ' 削除
                Try
                    File.Delete(filename)
                Catch ex As Exception
                    MessageBox.Show("ファイル(" & filename & ")の削除に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
                End Try

            Case 2  ' 暗号化
                ' Because a key is passed, EncryptFile skips its kind lookup and writes filename &
                ' ".$uenc". The original is deleted only after that write succeeds, so a failed
                ' encryption never loses the source file.
                If Not EncryptFile(filename, Nothing, key) Then
                    Return False
                End If

                Try
                    File.Delete(filename)
                Catch ex As Exception
                    MessageBox.Show("ファイル(" & filename & ")の削除に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
                End Try

            Case 3  ' パス名移動
                ' The target folder is Drive concatenated directly with Path from .\Kenpo.ini,
                ' with no separator added, so Path must begin where Drive ends. The result is
                ' cached in MoveDirectory, so later calls skip the ini file.
                If MoveDirectory.Length = 0 Then

                    Dim top As String = GetIniFile(".\Kenpo.ini", "FILESAVE", "Drive")
                    If IsNothing(top) Then
                        Return False
                    End If

                    Dim savePath As String = GetIniFile(".\Kenpo.ini", "FILESAVE", "Path")
                    If IsNothing(savePath) Then
                        Return False
                    End If

                    MoveDirectory = top & savePath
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
                    Dim combined As String = Path.Combine(MoveDirectory, baseName)
                    ' The existing target is removed and the file is copied with overwrite, and
                    ' only then is the source deleted. If the copy throws, the source remains in
                    ' place.
                    If File.Exists(combined) Then
                        File.Delete(combined)
                    End If
                    File.Copy(filename, combined, True)
                    File.Delete(filename)
                Catch ex As Exception
                    MessageBox.Show("ファイル(" & filename & ")の移動に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
                End Try

        End Select

        Return True

    End Function

    ''' <summary>
    ''' ファイルの暗号化
    ''' </summary>
    ''' <remarks>
    ''' ・ファイルを読み込む。
    ''' ・暗号化を実行する。
    ''' </remarks>
    Public Function EncryptFile(ByRef filename As String, ByRef kind As String, Optional ByRef key As String = Nothing) As Boolean

        Dim xkey As String
        Dim ext As String = ".$uenc"

        ' An explicit key takes priority over kind, and the output extension then stays ".$uenc"
        ' even for kind "S". Only kind "S" without a key selects FIXED_KEY and the ".$uencs"
        ' extension that DecryptFile and GetDecryptIniFile recognise.
        If Not IsNothing(key) Then
            xkey = key
        Else
            Select Case kind
                Case "S"
                    xkey = FIXED_KEY
                    ext = ".$uencs"

                Case "M"
                    xkey = SystemKey

                Case "I"
                    xkey = InputFileKey
                Case "O"
                    xkey = OutputFileKey

                Case Else
                    MessageBox.Show("暗号化の種別が不正です。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False

            End Select
        End If

        Dim data As String = ""
        Try
            ' The file is decoded as Shift-JIS into a String. EncryptString then re-encodes that
            ' text as UTF-8 inside the ciphertext, and DecryptFile reverses both steps.
            Dim sr As New StreamReader(filename, Encoding.GetEncoding("shift_jis"))
            data = sr.ReadToEnd
            sr.Close()

        Catch ex As Exception
            MessageBox.Show("ファイル（" & filename & "）の読み込みに失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End Try

        Dim bin() As Byte = EncryptString(data, xkey)

        If IsNothing(bin) Then
            MessageBox.Show("ファイル（" & filename & "）の暗号化に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If

        Dim st As System.IO.Stream = Nothing
        Dim bw As BinaryWriter = Nothing
        Try
            ' The output sits next to the source, for example "data.csv" becomes "data.csv.$uenc".
            ' FileMode.Create replaces any earlier output with the same name.
            st = File.Open(filename & ext, FileMode.Create, FileAccess.Write)
            bw = New BinaryWriter(st)
            bw.Write(bin)

        Catch ex As Exception
            MessageBox.Show("ファイル（" & filename & ext & "）の保存に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False

        Finally
            If Not IsNothing(bw) Then
                bw.Close()
            End If
            If Not IsNothing(st) Then
                st.Close()
            End If
        End Try

        Return True
    End Function

    ''' <summary>
    ''' ファイルの複合化
    ''' </summary>
    ''' <remarks>
    ''' ・ファイルを読み込む。
    ''' ・複合化を実行する。
    ''' </remarks>
    Public Function DecryptFile(ByRef filename As String, ByRef kind As String, Optional ByRef key As String = Nothing) As Boolean

        Dim xkey As String

        ' When no key is given, kind must still be "M", "I" or "O", even for a ".$uencs" file
        ' whose key is fixed anyway.
        If Not IsNothing(key) Then
            xkey = key
        Else
            Select Case kind

                Case "M"
                    xkey = SystemKey

                Case "I"
                    xkey = InputFileKey
                Case "O"
                    xkey = OutputFileKey

                Case Else
                    MessageBox.Show("暗号化の種別が不正です。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False

            End Select
        End If

        Dim ext As String = Path.GetExtension(filename)

        If ext <> ".$uenc" And ext <> ".$uencs" Then
            MessageBox.Show("ファイル(" & filename & ")の拡張子が .$uenc または .$uencs ではありません。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False

        End If
        ' A ".$uencs" extension overrides any key chosen above, because EncryptFile only produces
        ' that extension with FIXED_KEY.
        If (ext = ".$uencs") Then
            xkey = FIXED_KEY
        End If

        Dim value As String = ""

        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
            ' The whole file is read into one buffer and must be in EncryptString's layout of mask
            ' byte, masked IV and ciphertext. A file shorter than 17 bytes makes DecryptString
            ' return Nothing.
            Dim lengthBin As Integer = fs.Length
            Dim bin(lengthBin - 1) As Byte

            fs.Read(bin, 0, fs.Length)

            value = DecryptString(bin, xkey)
            If IsNothing(value) Then
                MessageBox.Show("ファイル(" & filename & ")の復号に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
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
            ' The extension is stripped to restore the original name, so "data.csv.$uenc" becomes
            ' "data.csv". That file is overwritten as Shift-JIS text.
            Dim orgFilename As String = filename.Substring(0, filename.Length - ext.Length)
            sw = New StreamWriter(orgFilename, False, Encoding.GetEncoding("shift_jis"))
            sw.Write(value)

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

    ''' <summary>
    ''' ディレクトリの暗号化
    ''' </summary>
    ''' <remarks>
    ''' ・ディレクトリをZIP化する。
    ''' ・暗号化を実行する。
    ''' </remarks>
    Public Function EncryptDirectory(ByRef dirname As String, ByRef filename As String, Optional ByRef key As String = Nothing) As Boolean

        Dim xkey As String
        If Not IsNothing(key) Then
            xkey = key
        Else
            xkey = FolderKey
        End If

        ' The path may name a single file or a directory, and the check chooses between AddFile
        ' and AddDirectory. A path that is neither fails before any archive is created.
        Dim isFile As Boolean = True
        If File.Exists(dirname) Then
            isFile = True
        ElseIf Directory.Exists(dirname) Then
            isFile = False
        Else
            MessageBox.Show("ファイルまたはディレクトリ(" & dirname & ")は存在しません。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False

        End If

        ' ディレクトリをZIP化する
        Try
            Using zip As New ZipFile(Encoding.GetEncoding("shift_jis"))
                zip.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
                zip.UseZip64WhenSaving = Zip64Option.AsNecessary
                zip.Comment = ""
                zip.Password = xkey
                zip.Encryption = EncryptionAlgorithm.WinZipAes256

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
    ''' ディレクトリの複合化
    ''' </summary>
    ''' <remarks>
    ''' ・ファイルをZIP解凍する 。
    ''' </remarks>
    Public Function DecryptDirectory(ByRef filename As String, ByRef dirname As String, Optional ByRef key As String = Nothing) As Boolean

        Dim xkey As String
        If Not IsNothing(key) Then
            xkey = key
        Else
            xkey = FolderKey
        End If

        ' ディレクトリを解凍する
        Try
            Dim options As New ReadOptions()
            options.Encoding = Encoding.GetEncoding("shift_jis")
            options.StatusMessageWriter = System.Console.Out
            Using zip As ZipFile = ZipFile.Read(filename, options)
                zip.Password = xkey
                zip.ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently

                Dim baseDir As String = dirname
                ' The containment check needs an absolute base. An empty target means extraction
                ' relative to the current directory, so that directory is used as the base.
                If String.IsNullOrEmpty(baseDir) Then
                    baseDir = Directory.GetCurrentDirectory()
                End If

                ' Every entry is checked before it is extracted. An entry whose path resolves
                ' outside the base raises an IOException, which the Catch turns into a failure
                ' message. Entries extracted before the bad one remain on disk.
                For Each e As ZipEntry In zip
                    If Not IsInsideDirectory(baseDir, e.FileName) Then
                        Throw New IOException("ZIPエントリ(" & e.FileName & ")の展開先が不正です。")
                    End If
                    e.Extract(dirname, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using

        Catch ex As Exception
            MessageBox.Show("ファイル(" & filename & ")の解凍に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False

        End Try

        Return True

    End Function

    ''' <summary>
    ''' 展開先がディレクトリ内に収まるか確認
    ''' </summary>
    Private Function IsInsideDirectory(ByVal baseDir As String, ByVal entryName As String) As Boolean

        ' Trailing separators are normalised to exactly one, so "C:\out" does not accept
        ' "C:\outer\x". An entry "..\x.txt" under root "C:\out\" resolves to "C:\x.txt", which
        ' does not start with the root, so the method returns False. The comparison ignores case,
        ' matching Windows paths.
        Dim root As String = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim target As String = Path.GetFullPath(Path.Combine(root, entryName))
        Return target.StartsWith(root, StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' フォルダの消込
    ''' </summary>
    ''' <remarks>
    ''' ・フォルダを消込する。
    ''' </remarks>
    Public Function DeleteDirectory(ByRef dirname As String) As Boolean

        ' Nothing or an empty name is rejected up front.
        If IsNothing(dirname) OrElse dirname.Length = 0 Then
            MessageBox.Show("ディレクトリ(" & dirname & ")の削除に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If

        Try
            ' The True argument deletes all contents recursively. A missing directory counts as
            ' success, so repeated cleanup calls do not report errors.
            Directory.Delete(dirname, True)
        Catch ex As DirectoryNotFoundException
            ' 見つからないのはOKとする
            Return True

        Catch ex As Exception
            MessageBox.Show("ディレクトリ(" & dirname & ")の削除に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' 暗号化処理
    ''' </summary>
    Public Function EncryptString(ByRef value As String, ByRef key As String) As Byte()

        Dim xkey As String
        ' A Nothing key falls back to SystemKey, so before InitEncrypt this is the field's empty
        ' initial value.
        If IsNothing(key) Then
            xkey = SystemKey
        Else
            xkey = key
        End If

        Try

            ' IVとAESを初期化する(共通鍵暗号化用インスタンスの生成)
            Dim initialVector(BLOCK_BYTES_UBOUND) As Byte
            Dim sEncrypted As Byte()

            Using aes As New System.Security.Cryptography.AesCryptoServiceProvider()

                ' 文字列をバイト型配列に変換
                Dim bts As Byte() = System.Text.Encoding.UTF8.GetBytes(xkey)

                ' 暗号化キー
                Dim password(KEY_BYTES_UBOUND) As Byte

                Dim i As Integer
                ' The key string's UTF-8 bytes are cut or zero-padded to exactly 32 bytes for
                ' AES-256. A 40-byte key keeps its first 32 bytes, and a 10-byte key gets 22 zero
                ' bytes appended. DecryptString repeats the same derivation, so both sides agree.
                For i = 0 To KEY_BYTES_UBOUND
                    If i < bts.Length Then
                        password(i) = bts(i)
                    Else
                        password(i) = &H0
                    End If
                Next

                aes.BlockSize = BLOCK_SIZE                  ' 1ブロックのサイズをbit単位で設定する
                aes.KeySize = KEY_SIZE                      ' 暗号化キーのサイズをbit単位で設定する
                aes.Mode = CipherMode.CBC                   ' 暗号化アルゴリズムのモードを設定
                aes.Padding = PaddingMode.PKCS7             ' パディングの方法を設定
                aes.Key = password                          ' 暗号化キーを設定する
                ' A fresh random IV is generated on each call, so the same text and key give
                ' different output every time. The IV is stored in the output so that
                ' DecryptString can recover it.
                aes.GenerateIV()                            ' IVを自動生成してセット
                Array.Copy(aes.IV, initialVector, aes.IV.Length)

                ' 暗号化
                Dim crypto As System.Security.Cryptography.ICryptoTransform = aes.CreateEncryptor(aes.Key, aes.IV)

                Dim ms As New System.IO.MemoryStream

                Using cs As New System.Security.Cryptography.CryptoStream(ms, crypto, System.Security.Cryptography.CryptoStreamMode.Write)

                    ' The writer uses the StreamWriter default encoding, UTF-8 without a
                    ' byte-order mark. Disposing the writer closes the CryptoStream, which writes
                    ' the final PKCS7-padded block. The buffer is therefore read only after that
                    ' block is written.
                    Using stm As New System.IO.StreamWriter(cs)

                        ' 暗号化する。
                        stm.Write(value)

                    End Using

                    sEncrypted = ms.ToArray()

                End Using

            End Using

            ' The VB upper bound 16 + n gives 17 + n bytes: one mask byte, 16 masked IV bytes,
            ' then the n ciphertext bytes. For example, five ASCII characters pad to one 16-byte
            ' block, giving 33 bytes in total.
            Dim result As Byte() = New Byte(initialVector.Length + sEncrypted.Length) {}
            Dim maskKey(0) As Byte
            Dim aesRandam As New System.Security.Cryptography.RNGCryptoServiceProvider()
            ' The mask byte is random and stored in plain form at index 0. Each IV byte is XORed
            ' with it, and DecryptString XORs again with value(0) to restore the IV.
            aesRandam.GetBytes(maskKey)
            result(0) = maskKey(0)

            For j As Integer = 0 To BLOCK_BYTES_UBOUND
                result(j + 1) = initialVector(j) Xor maskKey(0)
            Next

            sEncrypted.CopyTo(result, initialVector.Length + 1)

            Return result

        Catch ex As Exception
            ' Any exception during encryption is reported only as a Nothing result, and callers
            ' show their own messages.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' 複合化処理
    ''' </summary>
    Public Function DecryptString(ByRef value As Byte(), ByRef key As String) As String

        Dim xkey As String
        If IsNothing(key) Then
            xkey = SystemKey
        Else
            xkey = key
        End If

        Dim maskKey As Byte

        'Bufferの読込
        Try
            'IVの生成
            Dim initialVector(BLOCK_BYTES_UBOUND) As Byte
            maskKey = value(0)

            ' Bytes 1 to 16 are unmasked with byte 0 to rebuild the IV that EncryptString
            ' generated.
            For j As Integer = 0 To BLOCK_BYTES_UBOUND
                initialVector(j) = value(j + 1) Xor maskKey
            Next

            'cipherTextの生成
            Dim amount As Integer = value.Length - initialVector.Length - 2
            Dim cipherText(amount) As Byte

            For k As Integer = 0 To amount
                cipherText(k) = value(k + BLOCK_BYTES + 1)
            Next

            ' 複合化キーの生成
            ' 文字列をバイト型配列に変換
            Dim bts As Byte() = System.Text.Encoding.UTF8.GetBytes(xkey)

            ' 複合化キー
            Dim password(KEY_BYTES_UBOUND) As Byte

            Dim i As Integer
            For i = 0 To KEY_BYTES_UBOUND
                If i < bts.Length Then
                    password(i) = bts(i)
                Else
                    password(i) = &H0
                End If
            Next

            ' 複合化
            Dim sDecrypt As String = Nothing
            Using aes As New AesCryptoServiceProvider()

                ' BlockSize, Mode and Padding are left at the provider defaults, which are 128-bit
                ' blocks, CBC and PKCS7, matching what EncryptString sets.
                aes.Key = password                          ' 複合化キーを設定する
                aes.IV = initialVector

                Dim crypto As ICryptoTransform = aes.CreateDecryptor(aes.Key, aes.IV)

                Using ms As New MemoryStream(cipherText)

                    Using cs As New CryptoStream(ms, crypto, CryptoStreamMode.Read)

                        ' ReadToEnd decodes the plaintext as UTF-8 by default, which matches the
                        ' writer in EncryptString.
                        Using stm As New StreamReader(cs)

                            sDecrypt = stm.ReadToEnd()

                        End Using

                    End Using

                End Using

            End Using

            Return sDecrypt

        Catch ex As Exception
            ' A wrong key usually ends in a padding or decoding exception, which, like malformed
            ' input, is reported only as Nothing.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Base64エンコード
    ''' </summary>
    Public Function EncryptBase64(ByRef value As String, ByRef key As String) As String

        Dim bin As Byte()

        ' The Base64 text wraps the same mask, IV and ciphertext layout, so DecryptBase64 with the
        ' same key reverses it.
        bin = EncryptString(value, key)
        If IsNothing(bin) Then
            Return Nothing
        End If

        Dim base64out As String

        Try
            base64out = Convert.ToBase64String(bin)

        Catch ex As Exception
            MessageBox.Show(ex.Message(), "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return Nothing

        End Try

        Return base64out

    End Function

    ''' <summary>
    ''' Base64デコード
    ''' </summary>
    Public Function DecryptBase64(ByRef value As String, ByRef key As String) As String

        Dim bin() As Byte = Nothing

        Try
            ' Invalid Base64 is reported here. An empty or wrong-key payload is left to
            ' DecryptString, which returns Nothing without a message.
            bin = Convert.FromBase64String(value)
        Catch ex As Exception
            MessageBox.Show(ex.Message(), "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return Nothing
        End Try

        Return DecryptString(bin, key)

    End Function

    ''' <summary>
    ''' Iniファイルから値の取得
    ''' </summary>
    Public Function GetDecryptIniFile(ByRef filename As String, ByRef sectionName As String, ByRef key As String) As String

        Dim data As String = ""

        Dim sectionFlag As Boolean
        Dim lines() As String
        Dim sectionLine As String

        ' The decrypted text is cached per filename string, so a second call for the same file
        ' skips the disk and the decryption. The same file reached through a different path
        ' spelling is decrypted again.
        If (DecriptIniFileList.ContainsKey(filename)) Then
            data = DecriptIniFileList(filename)
        Else
            Dim bin() As Byte = Nothing
            Dim fs As FileStream = Nothing
            Try
                ' Only the encrypted companion file filename & ".$uencs" is read, never the plain
                ' ini, and it is always decrypted with FIXED_KEY.
                fs = New FileStream(filename & ".$uencs", FileMode.Open, FileAccess.Read)

                Dim lengthBin As Integer = fs.Length
                ReDim bin(lengthBin - 1)

                fs.Read(bin, 0, fs.Length)
                fs.Close()

                data = DecryptString(bin, FIXED_KEY)
                If IsNothing(data) Then
                    MessageBox.Show("ファイル(" & filename & ".$uencs)の復号に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return Nothing
                End If

            Catch ex As Exception
                MessageBox.Show("ファイル(" & filename & ".$uencs)の復号に失敗しました。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
                Return Nothing

            Finally
                If Not IsNothing(fs) Then
                    fs.Close()
                End If

            End Try

            ' Only successful decryptions reach this line, so a failed file is retried on the next
            ' call instead of being cached as empty.
            DecriptIniFileList.Add(filename, data)

        End If

        ' Lines are split on CR LF only. Lines of one character or less are skipped, and a line
        ' starting with "[" ends the search once the wanted section has been entered.
        lines = Split(data, vbCrLf)

        sectionFlag = False

        sectionLine = "[" & sectionName & "]"

        For Each line As String In lines

            If line.Length <= 1 Then
                Continue For
            End If

            If line.Substring(0, 1) = "[" Then
                If sectionFlag Then
                    Exit For
                End If

                ' The header must appear at the start of the line. For example, with section
                ' TOGODB, the line "[TOGODB]" starts the section.
                If InStr(line, sectionLine) = 1 Then
                    sectionFlag = True
                    Continue For
                End If

            End If

            If sectionFlag Then
                ' The key must start the line and be followed directly by "=", and the value is
                ' the rest of the line. For example, "DbName=ABC" with key DbName returns "ABC".
                ' The first match in the section wins.
                If InStr(line, key & "=") = 1 Then
                    Return line.Substring(key.Length + 1)
                End If
            End If

        Next

        MessageBox.Show("ファイル（" & filename & "）にセクション（" & sectionName & "）のキー（" & key & "）が存在しません。", "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None)
        Return Nothing

    End Function

    ''' <summary>
    ''' Iniファイルから値の取得
    ''' </summary>
    Public Function GetIniFile(ByRef filename As String, ByRef sectionName As String, ByRef key As String) As String

        Dim data As String = ""
        Dim sr As StreamReader = Nothing
        Try
            ' Unlike GetDecryptIniFile, this reads a plain Shift-JIS file with no cache and no
            ' message, returning Nothing silently when the file cannot be read.
            sr = New StreamReader(filename, Encoding.GetEncoding("shift_jis"))
            data = sr.ReadToEnd()

        Catch ex As Exception
            Return Nothing

        Finally
            If Not IsNothing(sr) Then
                sr.Close()
            End If

        End Try

        ' The section and key matching follows the same rules as GetDecryptIniFile, but a missing
        ' key returns Nothing without a message.
        Dim lines() As String = Split(data, vbCrLf)

        Dim sectionFlag As Boolean = False
        Dim sectionLine As String = "[" & sectionName & "]"

        For Each line As String In lines

            If line.Length <= 1 Then
                Continue For
            End If

            If line.Substring(0, 1) = "[" Then
                If sectionFlag Then
                    Exit For
                End If

                If InStr(line, sectionLine) = 1 Then
                    sectionFlag = True
                    Continue For
                End If

            End If

            If sectionFlag Then
                If InStr(line, key & "=") = 1 Then
                    Return line.Substring(key.Length + 1)
                End If
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' 入力ファイルの件数確認処理
    ''' </summary>
    Public Function CheckInputFileRecord(ByRef togoIniPath As String) As Boolean

        Dim cn As SqlClient.SqlConnection

        Dim cmd As SqlClient.SqlCommand

        Dim dr As SqlClient.SqlDataReader

        Dim cnt As Integer = 0

        Dim fullPathTOGO As String = ".\TOGO.ini"
        Dim tmp As String
        If togoIniPath <> "" Then

            tmp = togoIniPath
            If togoIniPath.Substring(togoIniPath.Length - 1) <> "\" Then
                tmp = tmp & "\"
            End If

            fullPathTOGO = tmp & "TOGO.ini"

        End If

        cn = Nothing

        Try
            Dim builder As New SqlConnectionStringBuilder()
            ' The connection settings are read from the same encrypted TOGO.ini sections that
            ' InitEncrypt uses, and they come from the ini cache when the path has already been
            ' read.
            builder.DataSource = GetDecryptIniFile(fullPathTOGO, "TOGODB", "ServerName")
            builder.InitialCatalog = GetDecryptIniFile(fullPathTOGO, "TOGODB", "DbName")
            builder.UserID = GetDecryptIniFile(fullPathTOGO, "TOGODB", "UserId")
            builder.Password = GetDecryptIniFile(fullPathTOGO, "TOGODB", "Password")
            builder.ConnectTimeout = GetDecryptIniFile(fullPathTOGO, "TOGODB", "CnTimeout")

            If IsNothing(builder.DataSource) Or IsNothing(builder.InitialCatalog) Or IsNothing(builder.UserID) Or IsNothing(builder.Password) Or IsNothing(builder.ConnectTimeout) Then
                Return False
            End If

            cn = New SqlConnection(builder.ConnectionString)
            cn.Open()
            ' The query counts control rows whose KBN is 1, the class value used for the
            ' input-file key. Any database or settings failure returns False, just like a count of
            ' zero.
            cmd = New SqlCommand("SELECT COUNT(*) AS CNT  FROM T92UA_CTRL2 WHERE KBN = '1' ", cn)

            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                cnt = dr("CNT")
            Finally
                If Not IsNothing(dr) Then
                    dr.Dispose()
                End If
            End Try

        Catch ex As Exception
            Return False
        Finally
            If Not IsNothing(cn) Then
                cn.Close()
            End If

        End Try

        If cnt > 0 Then
            Return True
        End If

        Return False

    End Function

End Class
