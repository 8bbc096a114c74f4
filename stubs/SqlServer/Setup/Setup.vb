' 代替サーバー（stubs/SqlServer/Server）の準備用ヘルパー。TOGO.ini.$uencs を作り、表を作成し、
' キーと区分の行を入れる。設定ファイルとキーは、それを読む部品（UENCRPT または JalvaVex）の
' EncryptCommon で暗号化する（EncryptFile 種別 "S"）。
'   Setup.exe settings <UENCRPT|JalvaVex> <フォルダ> <ポート> <ユーザー> <パスワード>
'   Setup.exe key <UENCRPT|JalvaVex> <フォルダ> <KBN> <キー> <TKYOENDD(yyyyMMdd)>
'   Setup.exe kubun <UENCRPT|JalvaVex> <フォルダ> <区分1> <区分2> <区分3>
Imports System.Data.SqlClient
Imports System.Text

Public Module Setup

    Sub Main(args As String())
        Select Case args(0)
            Case "settings"
                WriteSettings(args(1), args(2), CInt(args(3)), args(4), args(5))
                CreateTables(args(1), args(2))
            Case "key"
                AddKey(args(1), args(2), CInt(args(3)), EncryptKey(args(1), args(4)), CInt(args(5)))
            Case "kubun"
                AddKubun(args(1), args(2), CInt(args(3)), CInt(args(4)), CInt(args(5)))
        End Select
        Console.WriteLine(args(0) & ": OK")
    End Sub

    Private Function Common(part As String) As Object
        If part = "UENCRPT" Then Return New UENCRPT.EncryptCommon
        Return New JalvaVex.EncryptCommon
    End Function

    ''' <summary>
    ''' 平文を書いてから部品の EncryptFile(, "S") で .$uencs にし、その中身を返す
    ''' </summary>
    Private Function EncryptS(part As String, path As String, text As String) As Byte()
        File.WriteAllText(path, text, Encoding.GetEncoding(932))
        Common(part).EncryptFile(path, "S", Nothing)
        File.Delete(path)
        Return File.ReadAllBytes(path & ".$uencs")
    End Function

    Public Sub WriteSettings(part As String, folder As String, port As Integer, user As String, password As String)
        Dim ini As New StringBuilder
        For Each db As String In {"TOGODB", "KW21DB"}
            ini.Append("[" & db & "]" & vbCrLf & "ServerName=127.0.0.1," & port & vbCrLf & "DbName=" & db & vbCrLf &
                       "UserId=" & user & vbCrLf & "Password=" & password & vbCrLf & "CnTimeout=5" & vbCrLf)
        Next
        Directory.CreateDirectory(folder)
        EncryptS(part, Path.Combine(folder, "TOGO.ini"), ini.ToString())
    End Sub

    Public Function EncryptKey(part As String, key As String) As Byte()
        Dim tmp As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim bin As Byte() = EncryptS(part, tmp, key)
        File.Delete(tmp & ".$uencs")
        Return bin
    End Function

    ' TOGO.ini.$uencs の設定で接続する
    Private Function Connect(part As String, folder As String, db As String) As SqlConnection
        Dim ec As Object = Common(part)
        Dim ini As String = Path.Combine(folder, "TOGO.ini")
        Dim builder As New SqlConnectionStringBuilder()
        builder.DataSource = ec.GetDecryptIniFile(ini, db, "ServerName")
        builder.InitialCatalog = ec.GetDecryptIniFile(ini, db, "DbName")
        builder.UserID = ec.GetDecryptIniFile(ini, db, "UserId")
        builder.Password = ec.GetDecryptIniFile(ini, db, "Password")
        Dim cn As New SqlConnection(builder.ConnectionString)
        cn.Open()
        Return cn
    End Function

    Private Sub Run(part As String, folder As String, db As String, sql As String, ParamArray values As Object())
        Using cn As SqlConnection = Connect(part, folder, db), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@P" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub CreateTables(part As String, folder As String)
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        For Each db As String In {"TOGODB", "KW21DB"}
            Run(part, folder, db, File.ReadAllText(Path.Combine(dir, db & ".sql")))
        Next
    End Sub

    Public Sub AddKey(part As String, folder As String, kbn As Integer, crptKey As Byte(), endDate As Integer)
        Run(part, folder, "TOGODB", "INSERT INTO T92UA_CTRL2 (KBN, CRPTKEY, TKYOENDD) VALUES (@P0, @P1, @P2)", kbn, crptKey, endDate)
    End Sub

    Public Sub AddKubun(part As String, folder As String, kubun1 As Integer, kubun2 As Integer, kubun3 As Integer)
        Run(part, folder, "KW21DB", "INSERT INTO KZ71KBN (SUBSYSCD, KUBUN1, KUBUN2, KUBUN3) VALUES (@P0, @P1, @P2, @P3)", "98", kubun1, kubun2, kubun3)
    End Sub

End Module
