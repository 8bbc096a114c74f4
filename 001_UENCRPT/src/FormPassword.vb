''' <summary>
''' A password entry dialog. Focus changes on the text box and both buttons are passed to a shared
''' ForcusControl instance, and entering the OK button first validates the password. Blank input, or
''' input with any character outside ASCII digits, letters and the listed symbols, shows a message
''' and sends focus back to the text box. Enter and Shift+Enter step forward and backward through
''' controls, while Ctrl+Home and Ctrl+End jump to the text box and the Cancel button.
''' </summary>
Public Class FormPassword

    Private forcus As New ForcusControl
    Private Const ErMsgLIMIT As String = "英数字と次の記号以外は入力できません。"
    ''' <summary>
    ''' The doubled quote in the literal stands for a single double-quote character, so " is an
    ''' allowed symbol, and the backslash is taken literally.
    ''' </summary>
    Private Const SymbolicCharacter As String = "`~!@#$%^&*()_-+={}[]\|:;""'<>,.?/"

    Private Sub txtPassword_Enter(ByVal sender As System.Object, _
                ByVal e As System.EventArgs) Handles txtPassword.Enter
        'Enter 時の処理
        forcus.GetFocusColor(txtPassword)
    End Sub

    Private Sub txtPassword_Leave(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles txtPassword.Leave
        'Leave時の処理
        forcus.LostFocusColor(txtPassword)
    End Sub

    Private Sub btnOK_Enter(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles btnOK.Enter
        'Enter 時の処理
        If txtPassword.Text.Trim = "" Then
            If MessageBox.Show("パスワードを入力してください。", _
                "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None) = DialogResult.OK Then
                txtPassword.Select()
                Exit Sub
            End If
        End If
        ' A space is not in the allowed set, so "pass word" fails here even though it passed the
        ' trim check.
        If Me.isNAS(txtPassword.Text) = False Or txtPassword.Text = "" Then
            If MessageBox.Show("半角の数字、英字、記号を入力してください。", _
                "確認画面", MessageBoxButtons.OK, MessageBoxIcon.None) = DialogResult.OK Then
                txtPassword.Focus()
                Exit Sub
            End If
        End If
        ' Reached only when both checks pass, so the OK button is recolored only for valid input.
        forcus.GetFocusColor(btnOK)
    End Sub

    Private Sub btnOK_Leave(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles btnOK.Leave
        'Leave時の処理
        forcus.LostFocusColor(btnOK)
    End Sub


    Private Sub btnCancel_Enter(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles btnCancel.Enter
        'Enter 時の処理
        forcus.GetFocusColor(btnCancel)
    End Sub

    Private Sub btnCancel_Leave(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles btnCancel.Leave
        'Leave時の処理
        forcus.LostFocusColor(btnCancel)
    End Sub

    Private Sub FormPassword_KeyDown(ByVal sender As System.Object, _
            ByVal e As KeyEventArgs) _
            Handles Me.KeyDown
        Select Case e.KeyCode

            Case Keys.Enter
                ' Enterキーが押された時 

                'SelectNextControlメソッドの特徴は，
                'Tabの順序をわかってくれるだけでなく，
                'コントロールがVisible及びEnabledかどうかも判断して，
                'ループしてくれます。
                If Me.SelectNextControl(Me.ActiveControl, _
                        Not e.Shift, True, True, True) Then
                    '次のコントロールを選択できた時
                    e.Handled = True
                End If
            Case Keys.Home
                ' Homeキーが押された時

                If e.Control = True Then
                    ' Ctrlキーが押されていた時

                    ' フォーカスを受け入れる時
                    If Me.txtPassword.CanSelect Then
                        ' フォーカスを与える
                        Me.txtPassword.Select()

                        ' キーイベントを破棄
                        e.Handled = True
                    End If
                End If
            Case Keys.End
                ' Endキーが押された時

                If e.Control = True Then
                    ' Ctrlキーが押されていた時

                    ' フォーカスを受け入れる時
                    If Me.btnCancel.CanSelect Then
                        ' フォーカスを与える
                        Me.btnCancel.Select()

                        ' キーイベントを破棄
                        e.Handled = True
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' An empty string returns True because the loop never runs, which is why the caller also tests
    ''' for "".
    ''' </summary>
    Private Function isNAS(ByVal s As String) As Boolean

        Dim legalCharacter As String = "0123456789" & _
            "abcdefghijklmnopqrstuvwxyz" & _
            "ABCDEFGHIJKLMNOPQRSTUVWXYZ" & _
            SymbolicCharacter

        ' The loop counts from 1, so i - 1 converts it to Substring's zero-based index. For
        ' example, "Ab1!" returns True and "Abé" returns False at its third character.
        For i As Integer = 1 To s.Length
            If legalCharacter.IndexOf(s.Substring(i - 1, 1)) < 0 Then
                Return False
            End If
        Next
        Return True
    End Function

End Class
