''' <summary>
''' フォーカスのあるコントロールの背景色を切り替え、離れたときに元の色へ戻す。
''' </summary>
Public Class ForcusControl

    ''' <summary>
    ''' フォーカス前の背景色
    ''' </summary>
    Private OrgColorList As Hashtable = New Hashtable

    ''' <summary>
    ''' フォーカス取得時の背景色設定
    ''' </summary>
    Public Sub GetFocusColor(ByVal ctrl As Control)
        ' Storing by control replaces any earlier entry, so call LostFocusColor between two
        ' GetFocusColor calls on the same control; otherwise the highlight becomes the saved
        ' color.
        OrgColorList(ctrl) = ctrl.BackColor
        ' 白文字（ボタン）は濃い色、黒文字は淡い色にして文字を読めるようにする
        If ctrl.ForeColor.GetBrightness() > 0.5 Then
            ctrl.BackColor = Color.DarkOrange
        Else
            ctrl.BackColor = Color.LightYellow
        End If
    End Sub

    ''' <summary>
    ''' フォーカス喪失時の背景色復元
    ''' </summary>
    Public Sub LostFocusColor(ByVal ctrl As Control)
        ' GetFocusColor を通っていないコントロールは自分の色のまま
        If OrgColorList.ContainsKey(ctrl) Then
            ctrl.BackColor = OrgColorList(ctrl)
            OrgColorList.Remove(ctrl)
        End If
    End Sub

End Class
