Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' モーダル画面に Timer で応答する。メッセージボックスは本文を記録して OK を押し、
''' それ以外の画面には登録順に応答を渡す（応答が無ければキャンセルで閉じる）。
''' </summary>
Friend Class Dialogs
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly Answers As New Queue(Of Action(Of Form))
    ''' <summary>
    ''' A WinForms timer ticks through the message loop that a modal ShowDialog keeps running, so
    ''' this handler can answer a dialog while the test's own call is still blocked inside it.
    ''' </summary>
    Private WithEvents Ticker As New Timer With {.Interval = 50}

    Public Sub New(ParamArray answers As Action(Of Form)())
        For Each a As Action(Of Form) In answers
            Me.Answers.Enqueue(a)
        Next
        ' Polling starts at construction, so an instance has to exist before the click or call
        ' that opens the dialog.
        Ticker.Start()
    End Sub

    Private Sub Ticker_Tick(sender As Object, e As EventArgs) Handles Ticker.Tick
        ' Forms that already have a DialogResult are skipped, so a dialog that is closing is not
        ' answered a second time on the next tick.
        Dim top As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso f.DialogResult = DialogResult.None)
        If IsNothing(top) Then
            Exit Sub
        End If
        ' A form is treated as a message box only when its type has a private instance field named
        ' msgbox_text; every other modal form gets the next queued answer.
        Dim text As FieldInfo = top.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If Not IsNothing(text) Then
            Messages.Add(CStr(text.GetValue(top)))
            ' Controls(0) must be a Button, or the cast throws inside the tick.
            CType(top.Controls(0), Button).PerformClick()
        ElseIf Answers.Count > 0 Then
            Try
                Answers.Dequeue()(top)
            Catch ex As Exception
                ' 応答の失敗は本文として残し、画面は閉じる
                Messages.Add(ex.Message)
                top.DialogResult = DialogResult.Cancel
            End Try
        Else
            ' With no answers left, the dialog is cancelled so that the test does not hang.
            top.DialogResult = DialogResult.Cancel
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub

    ''' <summary>
    ''' 画面内のコントロールを名前で探す
    ''' </summary>
    Public Shared Function Find(Of T As Control)(owner As Control, name As String) As T
        ' The search is recursive; a missing name throws IndexOutOfRangeException and the wrong
        ' control type throws InvalidCastException.
        Return CType(owner.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' 保護メンバー（OnKeyDown など）や非公開メンバーを呼ぶ
    ''' </summary>
    Public Shared Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        ' The method is looked up by name only, so overloaded names throw AmbiguousMatchException
        ' and a missing name throws NullReferenceException.
        Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(target, args)
    End Function

End Class
