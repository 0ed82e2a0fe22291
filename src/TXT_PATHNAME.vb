Option Explicit On

''' <summary>
''' フォルダ名のテキストボックス（参照ダイアログ・フォルダのドラッグ＆ドロップで指定）
''' </summary>
Friend Class TXT_PATHNAME
    Inherits TextBox
    ''' <summary>
    ''' A single ToolTip per box, refreshed by GP_SetToolTip whenever PathName or DefaultToolTipText
    ''' is set.
    ''' </summary>
    Private ReadOnly m_objToolTip As New ToolTip
    Private m_strDefaultToolTipText As String = String.Empty

    '   項目名（ダイアログ・メッセージに使う）
    Friend Property Title As String = String.Empty
    '   メッセージボックスのキャプション
    Friend Property WindowName As String = String.Empty

    '   未指定時のツールチップ
    Friend Property DefaultToolTipText As String
        Get
            Return m_strDefaultToolTipText
        End Get
        Set(ByVal strValue As String)
            m_strDefaultToolTipText = strValue
            ' Refreshes at once, so a new default text shows straight away while the box is empty.
            GP_SetToolTip()
        End Set
    End Property

    '   フォルダ名（テキストとツールチップに表示する）
    Friend Property PathName As String
        Get
            ' PathName is simply Text. Only this property's setter refreshes the tooltip; text
            ' typed by the user changes Text without going through it.
            Return Me.Text
        End Get
        Set(ByVal strValue As String)
            Me.Text = strValue
            GP_SetToolTip()
        End Set
    End Property

    '   入力チェック："" は正常（フォルダが存在する）
    Friend ReadOnly Property ErrMSG As String
        Get
            ' Emptiness is checked first, so Directory.Exists is never asked about an empty
            ' string. Callers treat an empty result as valid and otherwise show the returned
            ' message, which names Title.
            If PathName.Length = 0 Then
                Return "「" & Title & "」が指定されていません。"
            ElseIf System.IO.Directory.Exists(PathName) = False Then
                Return "「" & Title & "」が存在しません。"
            End If
            Return String.Empty
        End Get
    End Property

    '   フォルダ参照ダイアログ（OK でフォルダ名を設定する）
    Friend Sub ShowFolderBrowserDialog()
        Using objDialog As New FolderBrowserDialog
            objDialog.Description = Title
            ' The dialog opens at the current path. Cancelling leaves PathName unchanged.
            objDialog.SelectedPath = PathName
            If objDialog.ShowDialog(Me.FindForm()) = DialogResult.OK Then
                PathName = objDialog.SelectedPath
            End If
        End Using
    End Sub

    Private Sub GP_SetToolTip()
        ' An empty path shows the default text; otherwise the full path is shown, so a path too
        ' long for the box can still be read.
        m_objToolTip.SetToolTip(Me, If(PathName.Length = 0, m_strDefaultToolTipText, PathName))
    End Sub

    Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
        MyBase.OnDragEnter(e)
        ' Only file-drop data gets the Copy effect; any other data keeps the default effect, so it
        ' cannot be dropped. These drag events reach the control only while AllowDrop is True.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    '   ドロップされたフォルダ（１つのみ）を設定する
    Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
        MyBase.OnDragDrop(e)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim tblFileName() As String = e.Data.GetData(DataFormats.FileDrop)
            ' Dropping several items shows a warning with WindowName as its caption. A single item
            ' that is a file rather than a folder is silently ignored.
            If tblFileName.Length > 1 Then
                MessageBox2.DialogShow(Me.FindForm(), "１フォルダのみドラッグして下さい。", WindowName, _
                                       MessageBoxButtons.OK, MessageBoxIcon.Exclamation, _
                                       MessageBoxDefaultButton.Button1)
            ElseIf System.IO.Directory.Exists(tblFileName(0)) Then
                PathName = tblFileName(0)
            End If
        End If
    End Sub

End Class
