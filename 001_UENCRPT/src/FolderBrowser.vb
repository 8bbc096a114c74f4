Imports System.IO

''' <summary>
''' フォルダまたはファイルを選択するダイアログ。ドライブの下にフォルダとファイルをツリーで表示する。
''' OK で選択したフォルダまたはファイルのフルパスを、キャンセルで "" を返す。
''' </summary>
Public Class FolderBrowser

    ''' <summary>
    ''' ツリーの初期表示位置
    ''' </summary>
    Public Enum START_LOCATION
        SL_DRIVES
    End Enum

    ''' <summary>
    ''' ダイアログのタイトル
    ''' </summary>
    Public Property Title As String = ""

    ''' <summary>
    ''' True の場合、ダイアログのサイズを変更できる
    ''' </summary>
    Public Property NewUI As Boolean = False

    ''' <summary>
    ''' True の場合、選択中のパスをステータス行に表示する
    ''' </summary>
    Public Property ShowStatus As Boolean = False

    Private OwnerHandle As IntPtr

    Public Sub New(ByVal hwndOwner As IntPtr)
        OwnerHandle = hwndOwner
    End Sub

    ''' <summary>
    ''' ダイアログを表示し、選択されたパスを返す
    ''' </summary>
    Public Function Browse(ByVal start As START_LOCATION, ByVal initialFolder As String) As String

        ' Disposing the form and all its controls when the Using block ends is why the result is
        ' first copied into the local selectedPath instead of being read back from the tree
        ' afterwards.
        Using frm As New Form, tv As New TreeView, lblStatus As New Label, pnl As New Panel, btnOK As New Button, btnCancel As New Button

            frm.Text = Title
            frm.Size = New Size(420, 480)
            frm.StartPosition = FormStartPosition.CenterScreen
            frm.FormBorderStyle = IIf(NewUI, FormBorderStyle.Sizable, FormBorderStyle.FixedDialog)
            frm.MinimizeBox = False
            frm.MaximizeBox = False
            frm.ShowInTaskbar = False

            tv.Dock = DockStyle.Fill
            ' Keeps the chosen node highlighted while focus is on the OK or Cancel button.
            tv.HideSelection = False
            lblStatus.Dock = DockStyle.Bottom
            lblStatus.Visible = ShowStatus
            pnl.Dock = DockStyle.Bottom
            pnl.Height = 36
            btnOK.Text = "OK"
            btnOK.DialogResult = DialogResult.OK
            btnOK.Location = New Point(220, 6)
            btnCancel.Text = "キャンセル"
            btnCancel.DialogResult = DialogResult.Cancel
            btnCancel.Location = New Point(310, 6)
            pnl.Controls.Add(btnOK)
            pnl.Controls.Add(btnCancel)
            ' Adding the Fill tree first keeps it at the front of the z-order. WinForms therefore
            ' docks the panel at the very bottom and the status label above it, and the tree takes
            ' only the space that is left.
            frm.Controls.Add(tv)
            frm.Controls.Add(lblStatus)
            frm.Controls.Add(pnl)
            ' Enter and Esc click these buttons, and their DialogResult values close the modal
            ' form.
            frm.AcceptButton = btnOK
            frm.CancelButton = btnCancel

            ' Children are loaded lazily on each expand; AddChildNodes itself skips folders that
            ' were already loaded.
            AddHandler tv.BeforeExpand, Sub(sender As Object, e As TreeViewCancelEventArgs) AddChildNodes(e.Node)
            Dim selectedPath As String = ""
            AddHandler tv.AfterSelect, Sub(sender As Object, e As TreeViewEventArgs)
                                           ' Every node's Tag is its full path, and files are
                                           ' selectable too, so the result can be a file path; the
                                           ' label is updated even when it is hidden.
                                           selectedPath = CStr(e.Node.Tag)
                                           lblStatus.Text = selectedPath
                                       End Sub

            'ドライブを最上位に表示する
            For Each drive As String In Directory.GetLogicalDrives()
                ' Drive nodes use the root path as both text and tag (for example "C:\"), and are
                ' built as folders so they get an expand arrow.
                tv.Nodes.Add(NewNode(drive, drive, True))
            Next

            '初期フォルダまで展開する
            If Not String.IsNullOrEmpty(initialFolder) AndAlso Directory.Exists(initialFolder) Then
                ' The full path is compared with node tags, so a relative initial folder is made
                ' absolute first.
                SelectFolder(tv, Path.GetFullPath(initialFolder))
                AddHandler frm.Shown, Sub(sender As Object, e As EventArgs) tv.SelectedNode.EnsureVisible()
            End If

            Dim owner As Control = Control.FromHandle(OwnerHandle)
            ' Only OK returns the selection; pressing OK with nothing selected still gives "".
            If frm.ShowDialog(owner) = DialogResult.OK Then
                Return selectedPath
            End If
        End Using

        ' Cancel and closing the window both end here.
        Return ""

    End Function

    Private Function NewNode(ByVal text As String, ByVal fullPath As String, ByVal isFolder As Boolean) As TreeNode
        Dim node As New TreeNode(text)
        node.Tag = fullPath
        ' フォルダは展開されるまで仮の子ノードを持つ
        If isFolder Then
            ' The placeholder has no Tag, which is how AddChildNodes tells an unread folder from a
            ' loaded one; files get no placeholder and so no expand arrow.
            node.Nodes.Add(New TreeNode())
        End If
        Return node
    End Function

    ''' <summary>
    ''' 展開時にフォルダとファイルを読み込む
    ''' </summary>
    Private Sub AddChildNodes(ByVal node As TreeNode)
        ' Proceeds only when the single child is the untagged placeholder. A loaded folder with
        ' one real child has a tagged child, and a loaded empty folder has zero children, so
        ' neither is read again.
        If node.Nodes.Count <> 1 OrElse Not IsNothing(node.Nodes(0).Tag) Then
            Exit Sub
        End If
        node.Nodes.Clear()
        Try
            Dim dirs As String() = Directory.GetDirectories(CStr(node.Tag))
            ' Directories are listed before files, each group sorted by full path; because the
            ' parent prefix is shared, that is the order of the names.
            Array.Sort(dirs)
            For Each d As String In dirs
                node.Nodes.Add(NewNode(Path.GetFileName(d), d, True))
            Next
            ' If listing files fails after the folders were added, the folders stay and only the
            ' files are missing.
            Dim files As String() = Directory.GetFiles(CStr(node.Tag))
            Array.Sort(files)
            For Each f As String In files
                node.Nodes.Add(NewNode(Path.GetFileName(f), f, False))
            Next
        Catch ex As Exception
            ' 読めないフォルダは空で表示する
        End Try
    End Sub

    Private Sub SelectFolder(ByVal tv As TreeView, ByVal folder As String)
        Dim nodes As TreeNodeCollection = tv.Nodes
        ' Both sides drop a trailing separator, so the drive tag "C:\" compares as "C:". For
        ' "C:\Work\src", the walk descends through "C:" and then "C:\Work", and selects the node
        ' "C:\Work\src".
        Dim target As String = folder.TrimEnd(Path.DirectorySeparatorChar)
        Do
            Dim nextNodes As TreeNodeCollection = Nothing
            For Each node As TreeNode In nodes
                Dim nodePath As String = CStr(node.Tag).TrimEnd(Path.DirectorySeparatorChar)
                If String.Equals(nodePath, target, StringComparison.OrdinalIgnoreCase) Then
                    ' Expand raises BeforeExpand, which loads the children before the next level
                    ' is searched; the target itself is also opened.
                    node.Expand()
                    tv.SelectedNode = node
                    Exit Sub
                End If
                ' Appending the separator keeps "C:\Work" from matching a target under
                ' "C:\Workshop".
                If target.StartsWith(nodePath & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                    node.Expand()
                    nextNodes = node.Nodes
                    Exit For
                End If
            Next
            ' If no node at a level matches (for example, a folder that could not be read), the
            ' search stops without changing the selection.
            If IsNothing(nextNodes) Then
                Exit Sub
            End If
            nodes = nextNodes
        Loop
    End Sub

End Class
