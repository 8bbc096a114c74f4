Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>
''' 応答のトークン列を組み立てる（リトルエンディアン）。
''' </summary>
Public Class Tokens

    Private ReadOnly Ms As New MemoryStream
    Public ReadOnly W As New BinaryWriter(Ms)

    ' 照合順序（LCID 0x0411 日本語）
    Public Shared ReadOnly Collation As Byte() = {&H11, &H4, &HD0, &H0, &H34}

    Public Function ToArray() As Byte()
        W.Flush()
        Return Ms.ToArray()
    End Function

    Public Function BVarchar(s As String) As Tokens
        W.Write(CByte(s.Length))
        W.Write(Encoding.Unicode.GetBytes(s))
        Return Me
    End Function

    ' 長さ（2バイト）付きのトークン
    Public Function Token(type As Byte, body As Byte()) As Tokens
        W.Write(type)
        If type <> &H79 Then W.Write(CUShort(body.Length))
        W.Write(body)
        Return Me
    End Function

    Public Function EnvChange(type As Byte, newValue As String, oldValue As String) As Tokens
        Dim b As New Tokens
        b.W.Write(type)
        b.BVarchar(newValue).BVarchar(oldValue)
        Return Token(&HE3, b.ToArray())
    End Function

    Public Function EnvChange(type As Byte, newValue As Byte()) As Tokens
        Dim b As New Tokens
        b.W.Write(type)
        b.W.Write(CByte(newValue.Length))
        b.W.Write(newValue)
        b.W.Write(CByte(0))
        Return Token(&HE3, b.ToArray())
    End Function

    Public Function Done(type As Byte, status As Integer, count As Long) As Tokens
        W.Write(type)
        W.Write(CUShort(status))
        ' Every DONE token carries the same current-command value whatever statement ran, whereas
        ' SQL Server sets it per statement.
        W.Write(CUShort(&HC1))
        W.Write(count)
        Return Me
    End Function

    Public Function [Error](number As Integer, severity As Byte, message As String) As Tokens
        Dim b As New Tokens
        b.W.Write(number)
        b.W.Write(CByte(1))
        b.W.Write(severity)
        b.W.Write(CUShort(message.Length))
        b.W.Write(Encoding.Unicode.GetBytes(message))
        b.BVarchar("SqlServer").BVarchar("")
        ' The line number is always 1 and the server name is fixed, unlike SQL Server, which
        ' reports the real ones.
        b.W.Write(1)
        Return Token(&HAA, b.ToArray())
    End Function

    ' 列の型は値から決める: 文字列 > バイナリ > 実数 > 整数（すべて NULL なら文字列）
    Public Function ResultSet(r As SqliteDataReader, rows As List(Of Object())) As Tokens
        Dim kinds(r.FieldCount - 1) As Char
        W.Write(CByte(&H81))
        W.Write(CUShort(r.FieldCount))
        For c As Integer = 0 To r.FieldCount - 1
            Dim vals As IEnumerable(Of Object) = rows.Select(Function(x) x(c))
            If vals.Any(Function(v) TypeOf v Is String) OrElse vals.All(Function(v) v Is DBNull.Value) Then
                kinds(c) = "S"c
            ElseIf vals.Any(Function(v) TypeOf v Is Byte()) Then
                kinds(c) = "B"c
            ElseIf vals.Any(Function(v) TypeOf v Is Double) Then
                kinds(c) = "R"c
            ElseIf vals.All(Function(v) v Is DBNull.Value OrElse (CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue)) Then
                kinds(c) = "I"c
            Else
                kinds(c) = "L"c
            End If
            W.Write(0)
            ' Every column is flagged nullable, unlike SQL Server, which reports the nullability
            ' the table declares.
            W.Write(CUShort(1))
            Select Case kinds(c)
                Case "S"c
                    W.Write(CByte(&HE7))
                    W.Write(CUShort(8000))
                    W.Write(Collation)
                Case "B"c
                    W.Write(CByte(&HA5))
                    W.Write(CUShort(8000))
                Case "R"c
                    W.Write(New Byte() {&H6D, 8})
                Case "I"c
                    W.Write(New Byte() {&H26, 4})
                Case Else
                    W.Write(New Byte() {&H26, 8})
            End Select
            BVarchar(r.GetName(c))
        Next
        For Each row As Object() In rows
            W.Write(CByte(&HD1))
            For c As Integer = 0 To row.Length - 1
                Dim v As Object = row(c)
                If v Is DBNull.Value Then
                    If kinds(c) = "S"c OrElse kinds(c) = "B"c Then W.Write(UShort.MaxValue) Else W.Write(CByte(0))
                    Continue For
                End If
                Select Case kinds(c)
                    Case "S"c
                        Dim b As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v))
                        W.Write(CUShort(b.Length))
                        W.Write(b)
                    Case "B"c
                        Dim b As Byte() = If(TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.UTF8.GetBytes(Convert.ToString(v)))
                        W.Write(CUShort(b.Length))
                        W.Write(b)
                    Case "R"c
                        W.Write(CByte(8))
                        W.Write(Convert.ToDouble(v))
                    Case "I"c
                        W.Write(CByte(4))
                        W.Write(CInt(v))
                    Case Else
                        W.Write(CByte(8))
                        W.Write(CLng(v))
                End Select
            Next
        Next
        Return Me
    End Function

End Class
