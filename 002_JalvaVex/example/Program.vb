' JalvaVex を呼び出すプログラムの例: キーを渡して初期化し、ファイルを暗号化して復号する。
Module Program

    Sub Main()
        Dim ec As New JalvaVex.EncryptCommon
        '区分 2 / 2 / 2 と 4 種類の暗号化キーを渡す
        If Not ec.InitEncrypt(2, 2, 2, "SystemKey01", "InputKey01", "OutputKey01", "FolderKey01") Then
            Console.WriteLine("初期化に失敗しました。")
            Return
        End If

        Dim file As String = Path.Combine(Path.GetTempPath(), "jalvavex_example.txt")
        ' Written in code page 932 so that reading it back below with the same encoding gives the
        ' same text.
        System.IO.File.WriteAllText(file, "暗号化のサンプルです。", Text.Encoding.GetEncoding(932))

        '入力ファイル用のキーで暗号化する
        If ec.EncryptFile(file, "I", Nothing) Then
            ' The plaintext is removed only after a successful encryption; the decrypt step then
            ' reads the name with ".$uenc" appended and expects the plaintext back at its first
            ' path.
            System.IO.File.Delete(file)
            Console.WriteLine("暗号化しました: " & file & ".$uenc")
        End If

        '同じ区分のキーで復号する
        If ec.DecryptFile(file & ".$uenc", "I", Nothing) Then
            Console.WriteLine("復号しました: " & file & " = " & System.IO.File.ReadAllText(file, Text.Encoding.GetEncoding(932)))
        End If
    End Sub

End Module
