' 代替ライブラリ: 連携システムの KW21.Security.AES の代わり（このプロジェクトで書いたもの）。
' EncryptCommon.EncryptString が書くバイト列（マスク1バイト、マスク済みIV16バイト、
' AES-256-CBC/PKCS7 の暗号文、キーは UTF-8 を32バイトに切詰め/ゼロ埋め）を復号する。
Imports System.Security.Cryptography
Imports System.Text

Namespace Security

    Public Class AES

        Private ReadOnly Key As String

        Public Sub New(ByVal key As String)
            Me.Key = key
        End Sub

        Public Function Decrypt(ByVal value As Byte()) As String
            Return Decrypt(value, Key)
        End Function

        Public Shared Function Decrypt(ByVal value As Byte(), ByVal key As String) As String
            Dim iv(15) As Byte
            For i As Integer = 0 To 15
                iv(i) = value(i + 1) Xor value(0)
            Next
            Dim key32(31) As Byte
            Dim bts As Byte() = Encoding.UTF8.GetBytes(key)
            Array.Copy(bts, key32, Math.Min(bts.Length, 32))
            Using aes As New AesCryptoServiceProvider()
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7
                Using dec As ICryptoTransform = aes.CreateDecryptor(key32, iv)
                    Dim plain As Byte() = dec.TransformFinalBlock(value, 17, value.Length - 17)
                    Return Encoding.UTF8.GetString(plain)
                End Using
            End Using
        End Function

    End Class

End Namespace
