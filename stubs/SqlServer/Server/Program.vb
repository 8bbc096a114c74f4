' 代替サーバー: SQL Server の代わり（このプロジェクトで書いたもの）。127.0.0.1 の指定ポートで
' TDS を話し（暗号化なしのプレログイン、ログイン、SQL バッチ、sp_executesql）、各文を SQLite で
' 実行する。データベース名ごとに <データフォルダ>/<名前>.db を使う。
' 起動: dotnet SqlServer.dll <ポート> <データフォルダ> <ユーザー> <パスワード>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program

    Private DataDir, User, Password As String

    Sub Main(args As String())
        DataDir = args(1)
        User = args(2)
        Password = args(3)
        Directory.CreateDirectory(DataDir)
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim conn As SqliteConnection = Nothing
        Try
            Dim s As NetworkStream = client.GetStream()
            Do
                Dim type As Byte
                Dim msg As Byte() = ReadMessage(s, type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 ' PRELOGIN
                        Send(s, PreLogin())
                    Case &H10 ' LOGIN7
                        conn = Login(msg, s)
                        If conn Is Nothing Then Exit Do
                    Case &H1 ' SQL Batch
                        Dim start As Integer = BitConverter.ToInt32(msg, 0)
                        Send(s, Execute(conn, Encoding.Unicode.GetString(msg, start, msg.Length - start), New Dictionary(Of String, Object), False))
                    Case &H3 ' RPC
                        Send(s, Rpc(conn, msg))
                    Case &H6 ' Attention
                        Send(s, New Tokens().Done(&HFD, &H20, 0).ToArray())
                End Select
            Loop
        Catch ex As IOException
        Finally
            If conn IsNot Nothing Then conn.Dispose()
            client.Close()
        End Try
    End Sub

#Region "パケット"

    Private Function ReadExact(s As Stream, n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim got As Integer = 0
        While got < n
            Dim r As Integer = s.Read(buf, got, n - got)
            If r = 0 Then Return Nothing
            got += r
        End While
        Return buf
    End Function

    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream
        Do
            Dim h As Byte() = ReadExact(s, 8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            Dim body As Byte() = ReadExact(s, ((CInt(h(2)) << 8) Or h(3)) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    ' 表形式の応答（種別 0x04）を 4096 バイトのパケットに分けて送る
    Private Sub Send(s As Stream, payload As Byte())
        Dim pos As Integer = 0
        Dim id As Byte = 1
        Do
            Dim n As Integer = Math.Min(4096 - 8, payload.Length - pos)
            Dim last As Boolean = pos + n >= payload.Length
            Dim len As Integer = n + 8
            Dim h As Byte() = {&H4, CByte(If(last, 1, 0)), CByte(len >> 8), CByte(len And &HFF), 0, 0, id, 0}
            s.Write(h, 0, 8)
            s.Write(payload, pos, n)
            pos += n
            id = CByte((id + 1) And &HFF)
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub

#End Region

#Region "プレログインとログイン"

    ' VERSION, ENCRYPTION(=ENCRYPT_NOT_SUP), INSTOPT, THREADID, MARS
    Private Function PreLogin() As Byte()
        Dim data As Byte()() = {New Byte() {&HF, 0, &H7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim ms As New MemoryStream
        Dim offset As Integer = data.Length * 5 + 1
        For i As Integer = 0 To data.Length - 1
            ms.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(data(i).Length)}, 0, 5)
            offset += data(i).Length
        Next
        ms.WriteByte(&HFF)
        For Each d As Byte() In data
            ms.Write(d, 0, d.Length)
        Next
        Return ms.ToArray()
    End Function

    Private Function LoginField(msg As Byte(), at As Integer, Optional password As Boolean = False) As String
        Dim off As Integer = BitConverter.ToUInt16(msg, at)
        Dim cch As Integer = BitConverter.ToUInt16(msg, at + 2)
        Dim b(cch * 2 - 1) As Byte
        Array.Copy(msg, off, b, 0, b.Length)
        If password Then
            ' パスワードは各バイトが上下4ビット入替え後に 0xA5 と XOR されている
            For i As Integer = 0 To b.Length - 1
                Dim x As Integer = b(i) Xor &HA5
                b(i) = CByte(((x << 4) And &HF0) Or (x >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(b)
    End Function

    Private Function Login(msg As Byte(), s As Stream) As SqliteConnection
        Dim loginUser As String = LoginField(msg, 40)
        Dim loginPassword As String = LoginField(msg, 44, True)
        Dim db As String = LoginField(msg, 68)
        ' Only the single user and password given on the command line can log in, whereas SQL
        ' Server checks against its own logins.
        If loginUser <> User OrElse loginPassword <> Password OrElse db = "" OrElse db.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Dim t As New Tokens
            t.[Error](18456, 14, "Login failed for user '" & loginUser & "'.").Done(&HFD, 2, 0)
            Send(s, t.ToArray())
            Return Nothing
        End If
        ' A database name with no file yet is accepted, and SQLite creates the file when it opens;
        ' SQL Server rejects a login to a database that does not exist.
        Dim conn As New SqliteConnection("Data Source=" & Path.Combine(DataDir, db & ".db"))
        conn.Open()
        Dim ok As New Tokens
        ok.EnvChange(1, db, "master").EnvChange(7, Tokens.Collation).EnvChange(4, "4096", "4096")
        Dim ack As New Tokens
        ack.W.Write(CByte(1))
        ack.W.Write(New Byte() {&H74, 0, 0, &H4})
        ack.BVarchar("Microsoft SQL Server")
        ack.W.Write(New Byte() {&HF, 0, &H7, &HD0})
        ok.Token(&HAD, ack.ToArray()).Done(&HFD, 0, 0)
        Send(s, ok.ToArray())
        Return conn
    End Function

#End Region

#Region "実行"

    ' sp_executesql だけを受け付ける。1番目が文、2番目が宣言、以降が値。
    Private Function Rpc(conn As SqliteConnection, msg As Byte()) As Byte()
        Dim pos As Integer = BitConverter.ToInt32(msg, 0)
        Dim nameLen As Integer = BitConverter.ToUInt16(msg, pos)
        pos += 2
        Dim proc As String
        If nameLen = &HFFFF Then
            proc = If(BitConverter.ToUInt16(msg, pos) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(msg, pos))
            pos += 2
        Else
            proc = Encoding.Unicode.GetString(msg, pos, nameLen * 2)
            pos += nameLen * 2
        End If
        pos += 2
        Dim values As New List(Of Object)
        Dim names As New List(Of String)
        While pos < msg.Length
            Dim n As Integer = msg(pos)
            names.Add(Encoding.Unicode.GetString(msg, pos + 1, n * 2))
            pos += 1 + n * 2 + 1
            values.Add(ReadValue(msg, pos))
        End While
        If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Return New Tokens().[Error](2812, 16, "Could not find stored procedure '" & proc & "'.").Done(&HFE, 2, 0).ToArray()
        End If
        Dim args As New Dictionary(Of String, Object)
        For i As Integer = 2 To values.Count - 1
            args(names(i)) = values(i)
        Next
        Return Execute(conn, CStr(values(0)), args, True)
    End Function

    Private Function ReadValue(msg As Byte(), ByRef pos As Integer) As Object
        Dim type As Byte = msg(pos)
        pos += 1
        Select Case type
            Case &H26, &H6D, &H68 ' INTN, FLTN, BITN
                Dim len As Integer = msg(pos + 1)
                pos += 2 + len
                Select Case len
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CLng(msg(pos - 1))
                    Case 2 : Return CLng(BitConverter.ToInt16(msg, pos - 2))
                    Case 4 : Return If(type = &H6D, CObj(CDbl(BitConverter.ToSingle(msg, pos - 4))), CLng(BitConverter.ToInt32(msg, pos - 4)))
                    Case Else : Return If(type = &H6D, CObj(BitConverter.ToDouble(msg, pos - 8)), BitConverter.ToInt64(msg, pos - 8))
                End Select
            Case &H38 ' INT4
                pos += 4
                Return CLng(BitConverter.ToInt32(msg, pos - 4))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim max As Integer = BitConverter.ToUInt16(msg, pos)
                pos += 2
                If type <> &HA5 AndAlso type <> &HAD Then pos += 5
                Dim data As Byte()
                If max = &HFFFF Then
                    data = ReadPlp(msg, pos)
                Else
                    Dim len As Integer = BitConverter.ToUInt16(msg, pos)
                    pos += 2
                    If len = &HFFFF Then
                        data = Nothing
                    Else
                        data = New Byte(len - 1) {}
                        Array.Copy(msg, pos, data, 0, len)
                        pos += len
                    End If
                End If
                If data Is Nothing Then Return DBNull.Value
                Select Case type
                    Case &HE7, &HEF : Return Encoding.Unicode.GetString(data)
                    Case &HA7, &HAF : Return Encoding.Latin1.GetString(data)
                    Case Else : Return data
                End Select
        End Select
        ' Parameters of other types, such as datetime or decimal, are not read here, though SQL
        ' Server accepts them.
        Throw New NotSupportedException("TDS type 0x" & type.ToString("X2"))
    End Function

    Private Function ReadPlp(msg As Byte(), ByRef pos As Integer) As Byte()
        Dim total As ULong = BitConverter.ToUInt64(msg, pos)
        pos += 8
        If total = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n As Integer = BitConverter.ToInt32(msg, pos)
            pos += 4
            If n = 0 Then Exit Do
            ms.Write(msg, pos, n)
            pos += n
        Loop
        Return ms.ToArray()
    End Function

    Private Function Execute(conn As SqliteConnection, sql As String, args As Dictionary(Of String, Object), rpc As Boolean) As Byte()
        Dim t As New Tokens
        Dim doneToken As Byte = If(rpc, CByte(&HFF), CByte(&HFD))
        Try
            Using cmd As SqliteCommand = conn.CreateCommand()
                ' The text goes to SQLite unchanged, so statements follow SQLite's syntax and
                ' rules rather than T-SQL's.
                cmd.CommandText = sql
                For Each a As KeyValuePair(Of String, Object) In args
                    cmd.Parameters.AddWithValue(a.Key, a.Value)
                Next
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then
                            Dim rows As New List(Of Object())
                            While r.Read()
                                Dim row(r.FieldCount - 1) As Object
                                r.GetValues(row)
                                rows.Add(row)
                            End While
                            t.ResultSet(r, rows).Done(doneToken, &H11, rows.Count)
                        End If
                    Loop While r.NextResult()
                    If rpc Then
                        If r.RecordsAffected >= 0 Then t.Done(&HFF, &H10, r.RecordsAffected)
                        t.Token(&H79, BitConverter.GetBytes(0)).Done(&HFE, 0, 0)
                    Else
                        t.Done(&HFD, If(r.RecordsAffected >= 0, &H10, 0), Math.Max(r.RecordsAffected, 0))
                    End If
                End Using
            End Using
        Catch ex As SqliteException
            ' Every SQLite error is reported as number 50000 with severity 16, where SQL Server
            ' sends each error's own number and severity.
            t = New Tokens().[Error](50000, 16, ex.Message).Done(If(rpc, CByte(&HFE), CByte(&HFD)), 2, 0)
        End Try
        Return t.ToArray()
    End Function

#End Region

End Module
