' Collects a search request (a system title, a root folder, a list of keywords and search options)
' and passes it to the dlgExcelVBASearchKeywordsBt dialog, which runs while this form is disabled.
' Title and root-folder pairs are kept in g_tblSystem. Form_Load loads them from My.Settings and
' drops repeated folders, GP_ShowCombo lists them in table order, and Form_FormClosed writes them
' back only when g_swUpdate is set. Button and menu handlers act only when g_blnEnabledODC is True
' and g_objOmitDoubleClick.CheckDoubleClick returns False. Keywords can be typed, pasted from the
' clipboard, or loaded by dropping one text file on the grid.
Option Explicit On

Imports System.Windows.Forms

Partial Public Class frmExcelVBASearchKeywords
    Private g_objOmitDoubleClick As clsOmitDoubleClick2
    ''' <summary>
    ''' Every click handler below returns at once while this is False; it is handed to the
    ''' clsOmitDoubleClick2 constructor.
    ''' </summary>
    Private g_blnEnabledODC As Boolean = False          ' IF フラグ
    ' 【変数】
    Private g_swUpdate As Boolean = False               ' プロファイル更新スイッチ

    ''' <summary>
    ''' One remembered search target. Entries are matched by RootPathname rather than Title, both
    ''' when Form_Load removes repeats and when GP_AddSystemTitle looks one up.
    ''' </summary>
    Private Structure g_typSystem
        Public Title As String                          ' システムタイトル
        Public RootPathname As String                   ' ルートフォルダパス名
    End Structure
    ''' <summary>
    ''' An empty table has upper bound -1, and every loop over it relies on that. Entry i matches
    ''' item i of CBO_SYSTEM_TITLE after GP_ShowCombo runs.
    ''' </summary>
    Private g_tblSystem() As g_typSystem                ' システムテーブル

    ''' <summary>
    ''' The setup runs only at run time, so the designer can open the form without creating the
    ''' double-click guard or resizing the grid.
    ''' </summary>
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

        If Me.DesignMode = False Then

            ' IF処理（ダブルクリック禁止）
            g_objOmitDoubleClick = New clsOmitDoubleClick2(Me, True, g_blnEnabledODC)

            ' キーワードグリッドの初期化（暫定値）
            With DGV_KEYWORDS
                .AutoSize = False
                .AllowUserToResizeColumns = False
                .AllowUserToResizeRows = False
                .EnableHeadersVisualStyles = False
                .RowHeadersVisible = False
                .ColumnHeadersVisible = False
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                .ColumnCount = 1
                .DefaultCellStyle.ForeColor = Color.Black
                .DefaultCellStyle.BackColor = Color.White
                ' EditOnEnter puts a cell into edit mode as soon as it becomes current, so typing
                ' a keyword needs no extra click.
                .EditMode = DataGridViewEditMode.EditOnEnter

                Const scintWIDTH_SCROLLBAR As Integer = 20
                ' The column width leaves 20 pixels for a vertical scrollbar and subtracts the
                ' current scroll offset. For example, a 300-pixel grid at offset 0 gives a
                ' 280-pixel column. AutoSizeMode None keeps that width fixed as rows are added.
                Dim intWidth As Integer = .Width - .VerticalScrollingOffset - scintWIDTH_SCROLLBAR

                With .Columns(0)
                    .Width = intWidth
                    .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                    .SortMode = DataGridViewColumnSortMode.NotSortable
                    .ToolTipText = "検索キーワードを入力して下さい。"
                End With
            End With

            ' フォルダテキストボックス の初期化
            With CCN_PATHNAME
                .Title = "ルートフォルダ"
                .DefaultToolTipText = "ルートフォルダ(探索最上位フォルダ)を指定して下さい。"
                .WindowName = Me.Text
            End With

            ' システムテーブルの初期化
            ReDim g_tblSystem(-1)

            ' フォームサイズ自動調整
            GP_AdjustFormSizeByDpi(Me)

        End If

    End Sub

    ''' <summary>
    ''' Each activation points the shared g_objOwnerForm back at this form; GP_OK_Click does the
    ''' same after the search dialog closes.
    ''' </summary>
    Private Sub Form_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles Me.Activated

        ' Grobal(Me)の更新
        g_objOwnerForm = Me

    End Sub

    ' ドラッグ＆ドロップでフォルダ指定
    Private Sub Form_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) _
            Handles Me.DragDrop

        ' Only a single dropped item is accepted. When it is an existing folder it becomes the
        ' root folder; a single file is ignored without a message.
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then

            ' ドロップされたファイルの一覧を取得
            Dim tblFileName() As String = e.Data.GetData(DataFormats.FileDrop)
            ' Dropping two or more items shows a warning and changes nothing.
            If tblFileName.Length > 1 Then
                MessageBox2.DialogShow(Me, "１フォルダのみドラッグして下さい。", "ExcelVBASearchKeywords", _
                                       MessageBoxButtons.OK, _
                                       MessageBoxIcon.Exclamation, _
                                       MessageBoxDefaultButton.Button1)
            Else
                For Each strPath As String In tblFileName
                    If System.IO.Directory.Exists(strPath) = True Then
                        ' ルートフォルダ
                        CCN_PATHNAME.PathName = strPath
                        Exit For
                    End If
                Next
            End If

            e.Effect = DragDropEffects.Copy

            ' IME日本語入力の確定
            Try
                ' AppActivate finds this window by its caption and brings it to the front after
                ' the drop. Any exception is swallowed so the drop still completes.
                AppActivate(Me.Text)
            Catch ex As Exception
            End Try

        End If

    End Sub

    Private Sub Form_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) _
            Handles Me.DragEnter

        ' Only file-list data gets the Copy effect. Text or other formats keep the no-drop cursor,
        ' so Form_DragDrop is not raised for them.
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then
            e.Effect = DragDropEffects.Copy
        End If

    End Sub

    Private Sub Form_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) _
            Handles Me.FormClosed

        With My.Settings()
            ' A minimized window reports an off-screen position, so its location is saved only in
            ' the normal or maximized state.
            If Me.WindowState <> FormWindowState.Minimized Then
                .FormLocation = Me.Location
            End If
            If g_swUpdate = True Then
                ' SystemTitle(システムタイトル), RootPathname(ルートフォルダパス名)
                .SystemTitle = New System.Collections.Specialized.StringCollection
                .RootPathname = New System.Collections.Specialized.StringCollection
                For intCntr As Integer = 0 To g_tblSystem.GetUpperBound(0)
                    .SystemTitle.Add(g_tblSystem(intCntr).Title)
                    .RootPathname.Add(g_tblSystem(intCntr).RootPathname)
                Next
                ' OmitComment(コメント行無視), UCase(大文字小文字区別), Regex(正規表現使用)
                .OmitComment = CHK_OMIT_COMMENTS.Checked
                .UCase = CHK_CASE.Checked
                .Regex = CHK_REGEX.Checked
                ' CellWordWrap(シート上ワードラップ)
                .CellWordWrap = CHK_WORDWRAP.Checked
            End If
        End With

    End Sub

    Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles MyBase.Load

        ' 【各種初期設定】
        ' Grobal(Me)の更新
        g_objOwnerForm = Me
        My.Application.TargetForm = Me

        ' メニュー関連
        MNU_CLEAR_KEYWORD.Visible = False
        ' The clear and delete menus stay hidden until the grid is left with rows in it or a
        ' stored title is selected.
        MNU_DELETE_TITLE.Visible = False

        ' ローカル変数
        Dim intCntr As Integer = -1
        Dim swDupli As Boolean
        Dim intDuplicatedCntr As Integer
        Dim tblNoDuplicate() As g_typSystem

        With My.Settings()

            ' 最新プロファイルへの更新
            If .UpgradeRequired Then
                ' Upgrade migrates previously stored user settings into the current settings
                ' store. Clearing UpgradeRequired and saving keeps this to a single run.
                .Upgrade()
                .UpgradeRequired = False
                .Save()
            End If

            ' システムテーブルの初期化
            ReDim g_tblSystem(intCntr)

            ' When no titles are stored, the table stays empty with upper bound -1.
            If .SystemTitle IsNot Nothing Then

                ' タイトル
                For Each strTitle As String In .SystemTitle
                    intCntr += 1
                    ' Titles grow the table one slot at a time. The second loop then fills
                    ' RootPathname by position, so the i-th stored path attaches to the i-th
                    ' stored title.
                    ReDim Preserve g_tblSystem(intCntr)
                    g_tblSystem(intCntr).Title = strTitle
                Next

                ' ルートフォルダパス
                intCntr = 0
                For Each strRootPathName As String In .RootPathname
                    g_tblSystem(intCntr).RootPathname = strRootPathName
                    intCntr += 1
                Next
            End If

            ' These four check states are the only ones read from settings here and written back
            ' on close; the other check boxes and option buttons are not restored by this form.
            CHK_OMIT_COMMENTS.Checked = .OmitComment
            CHK_CASE.Checked = .UCase
            CHK_REGEX.Checked = .Regex
            CHK_WORDWRAP.Checked = .CellWordWrap

        End With

        ' フォーム座標の復元
        GP_FormAdjustLocation1(Me, My.Settings.FormLocation, False, Nothing)

        ' システムテーブルの重複削除
        swDupli = False
        ' Each entry is compared with those already kept, and only the first entry for each root
        ' path survives, in original order. For example, stored paths A, B, A keep entries 0 and
        ' 1, drop entry 2, and set swDupli so that g_tblSystem is replaced.
        intDuplicatedCntr = -1
        ReDim tblNoDuplicate(intDuplicatedCntr)
        intCntr = 0
        While intCntr <= g_tblSystem.GetUpperBound(0)
            Dim intCntr2 As Integer = 0
            While intCntr2 <= intDuplicatedCntr
                If tblNoDuplicate(intCntr2).RootPathname = g_tblSystem(intCntr).RootPathname Then
                    Exit While
                End If
                intCntr2 += 1
            End While
            ' When no match is found, intCntr2 has run to intDuplicatedCntr + 1, so assigning it
            ' grows the kept list by exactly one slot.
            If intCntr2 > intDuplicatedCntr Then
                intDuplicatedCntr = intCntr2
                ReDim Preserve tblNoDuplicate(intDuplicatedCntr)
                tblNoDuplicate(intDuplicatedCntr) = g_tblSystem(intCntr)
            Else
                swDupli = True
            End If
            intCntr += 1
        End While
        If swDupli = True Then
            g_tblSystem = DirectCast(tblNoDuplicate.Clone(), g_typSystem())
        End If

    End Sub

    ''' <summary>
    ''' GP_ClearForm runs before GP_ShowCombo. With exactly one stored entry, the combo ends up
    ''' selecting it and its SelectedIndexChanged fills the root folder; otherwise nothing is
    ''' selected.
    ''' </summary>
    Private Sub Form_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        ' 【各種初期設定】
        ' フォームの初期化
        GP_ClearForm()
        ' コンボボックスの表示
        GP_ShowCombo()

        STS_STATUS.Text = "タイトル、ルートフォルダ、キーワード等を指定して「処理開始」をクリックして下さい。" & _
                           " (Ver" & My.Application.Info.Version.ToString() & _
                           ")"

        ' With one entry, the title and folder are already filled, so focus goes to the first
        ' keyword cell. Otherwise the user starts by choosing or typing a title.
        If g_tblSystem.GetUpperBound(0) = 0 Then
            DGV_KEYWORDS.Rows.Item(0).Cells(0).Selected = True
            DGV_KEYWORDS.Select()
        Else
            ' システムタイトル選択にフォーカス
            CBO_SYSTEM_TITLE.Select()
            ' 可視スクロールの初期設定
            DGV_KEYWORDS.CurrentCell = Nothing
        End If
        Me.Select()

        ' IF処理（ダブルクリック禁止）
        g_objOmitDoubleClick.Shown = True

    End Sub

    ' 処理開始
    Private Sub BTN_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_OK.Click

        ' Every click handler repeats this gate: nothing happens while g_blnEnabledODC is False,
        ' and the action runs only when CheckDoubleClick returns False.
        If g_blnEnabledODC = False Then
            Exit Sub
        End If

        If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
            ' Moving focus to the button and calling DoEvents lets a keyword cell that is still
            ' being edited commit its value before GP_OK_Click reads the grid.
            BTN_OK.Focus()
            Application.DoEvents()
            ' 主処理
            GP_OK_Click()
        End If

    End Sub

    Private Sub BTN_CANCEL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_CANCEL.Click

        If g_blnEnabledODC = False Then
            Exit Sub
        End If

        If g_objOmitDoubleClick.CheckDoubleClick(True) = False Then
            ' While a search is running, Cancel only raises g_swPrintCancel. Otherwise it closes
            ' the form, which runs the settings save in Form_FormClosed.
            If g_swExcelDuringProc = True Then
                g_swPrintCancel = True
            Else
                Me.Close()
            End If
        End If

    End Sub

    ' ルートフォルダ参照ボタン
    Private Sub BTN_PATHNAME_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_PATHNAME.Click

        If g_blnEnabledODC = False Then
            Exit Sub
        End If

        If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
            CCN_PATHNAME.ShowFolderBrowserDialog()
        End If

    End Sub

    ' システムタイトルコンボボックス
    Private Sub CBO_SYSTEM_TITLE_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles CBO_SYSTEM_TITLE.SelectedIndexChanged

        ' コンボボックスの選択項目番号
        Dim intSMNo As Integer = CBO_SYSTEM_TITLE.SelectedIndex

        ' ルートフォルダパス名の設定
        If intSMNo >= 0 Then
            ' The combo index maps straight into g_tblSystem because GP_ShowCombo adds titles in
            ' table order. A typed title has index -1, which clears the folder and hides the
            ' delete menu.
            CCN_PATHNAME.PathName = g_tblSystem(intSMNo).RootPathname
            ' メニューの表示
            MNU_DELETE_TITLE.Visible = True
        Else
            CCN_PATHNAME.PathName = String.Empty
            ' メニューの非表示
            MNU_DELETE_TITLE.Visible = False
        End If

    End Sub

    ' DataGridViewのコンテキストメニュー
    ' ・クリップボードテキスト貼り付け
    Private Sub CMS_PASTE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMS_PASTE.Click

        Dim strEditText As String
        Dim tblLine() As String
        Dim intLineCnt As Integer
        Dim intLastRow As Integer
        Dim strLine As String

        If System.Windows.Forms.Clipboard.ContainsText() = True Then

            ' Concatenating with String.Empty turns a Nothing result into an empty string before
            ' its length is checked.
            strEditText = String.Empty & System.Windows.Forms.Clipboard.GetText()

            If strEditText.Length <> 0 Then

                ' The paste replaces all rows with the clipboard's non-empty lines. Splitting on
                ' CR and then removing LF handles CRLF text. For example, "abc", CRLF, CRLF, "def"
                ' splits into "abc", LF, and LF+"def", which become the rows "abc" and "def", with
                ' the blank line dropped.
                tblLine = strEditText.Split(ControlChars.Cr)

                intLineCnt = 0
                intLastRow = -1
                With DGV_KEYWORDS
                    If .Rows.Count <> 0 Then
                        .Rows.Clear()
                    End If
                    While intLineCnt <= tblLine.GetUpperBound(0)
                        strLine = tblLine(intLineCnt).Replace(ControlChars.Lf, String.Empty)
                        If strLine.Length <> 0 Then
                            .Rows.Add()
                            intLastRow += 1
                            .Rows(intLastRow).Cells(0).Value = strLine
                        End If
                        intLineCnt += 1
                    End While
                    ' Mono starts editing the first added row. RefreshEdit puts the cell's value in the edit box,
                    ' so ending that edit keeps it.
                    .RefreshEdit()
                End With

            End If

        End If

    End Sub

    ' キーワードを複数行まとめてグリッドに格納
    Private Sub DGV_KEYWORDS_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) _
            Handles DGV_KEYWORDS.DragDrop

        ' Dropping one .txt file replaces the grid with the file's lines, read using the system
        ' default encoding. Unlike pasting, empty lines become empty rows, which FP_CheckForm
        ' later skips. Several files, or any other extension, leave the grid untouched.
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then

            ' ドロップされたファイルの一覧を取得
            Dim tblFileNames() As String = e.Data.GetData(DataFormats.FileDrop)

            ' IME日本語入力の確定
            Try
                AppActivate(Me.Text)
            Catch ex As Exception
            End Try

            If tblFileNames.Length = 1 Then

                Dim strFileName As String = tblFileNames(0)
                ' ToUpper makes the extension test case-insensitive, so "LIST.TXT" and "list.txt"
                ' both load.
                If System.IO.Path.GetExtension(strFileName).ToUpper() = ".TXT" Then
                    Try
                        Using objSR As New System.IO.StreamReader(strFileName, System.Text.Encoding.Default)
                            With DGV_KEYWORDS
                                Dim intLineCnt As Integer = 0
                                If .Rows.Count <> 0 Then
                                    .Rows.Clear()
                                End If
                                While objSR.EndOfStream = False
                                    .Rows.Add()
                                    .Rows(intLineCnt).Cells(0).Value = objSR.ReadLine()
                                    intLineCnt += 1
                                End While
                                .RefreshEdit()
                            End With
                            objSR.Close()
                        End Using
                    Catch ex As Exception
                        MessageBox2.DialogShow(Me, "ファイルの読み出しに失敗しました。" & ControlChars.CrLf & ex.Message, _
                                               "ExcelVBAキーワード使用一覧", _
                                               MessageBoxButtons.OK, _
                                               MessageBoxIcon.Error, _
                                               MessageBoxDefaultButton.Button1)
                    End Try
                Else
                    Exit Sub
                End If

            Else
                Exit Sub
            End If

        End If

        ' Also reached when the drop carried no file list, or after a read error, so the grid is
        ' left with no current cell in those cases too.
        DGV_KEYWORDS.CurrentCell = Nothing

    End Sub

    Private Sub DGV_KEYWORDS_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) _
            Handles DGV_KEYWORDS.DragEnter

        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then
            e.Effect = DragDropEffects.Copy
        End If

    End Sub

    Private Sub DGV_Keywords_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles DGV_KEYWORDS.Leave

        DGV_KEYWORDS.CurrentCell = Nothing
        ' The clear menu becomes visible whenever the grid holds any row at the moment focus
        ' leaves it.
        MNU_CLEAR_KEYWORD.Visible = (DGV_KEYWORDS.Rows.Count > 0)

    End Sub

    ' メニュー「キーワード消去」
    Private Sub MNU_CLEAR_KEYWORD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MNU_CLEAR_KEYWORD.Click

        If g_blnEnabledODC = False Then
            Exit Sub
        End If

        If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
            With DGV_KEYWORDS
                If .Rows.Count > 0 Then
                    ' The prompt appears only when the first row holds entered data rather than
                    ' being the grid's empty new-entry row.
                    If .Rows(0).IsNewRow = False Then
                        If MessageBox2.DialogShow(Me, "「検索キーワード」を消去します。" & ControlChars.CrLf & "よろしいですね？", "ExcelVBAキーワード使用一覧", _
                                        MessageBoxButtons.YesNo, _
                                        MessageBoxIcon.Information, _
                                        MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                            DGV_KEYWORDS.Rows.Clear()
                        End If
                    End If
                End If
            End With
        End If

    End Sub

    ' メニュー「システムタイトル削除」
    Private Sub MNU_DELETE_TITLE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MNU_DELETE_TITLE.Click

        If g_blnEnabledODC = False Then
            Exit Sub
        End If

        If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then

            Dim intSMNo As Integer = CBO_SYSTEM_TITLE.SelectedIndex
            If intSMNo >= 0 Then
                If MessageBox2.DialogShow(Me, "システムタイトル「" & CBO_SYSTEM_TITLE.Text & "」を削除します。" & ControlChars.CrLf & "よろしいですね？", "ExcelVBAキーワード使用一覧", _
                                MessageBoxButtons.YesNo, _
                                MessageBoxIcon.Information, _
                                MessageBoxDefaultButton.Button1) = DialogResult.Yes Then

                    ' IF処理（ダブルクリック禁止）
                    g_objOmitDoubleClick.OmitDoubleClick = True
                    ' 各種ボタン可・不可
                    GP_SetEnabled(False)

                    Dim intUBound As Integer = g_tblSystem.GetUpperBound(0)
                    Dim intCntr1 As Integer
                    Dim intCntr2 As Integer
                    ' Removing entry intSMNo copies every other entry into an array one slot
                    ' shorter, keeping their order. For example, deleting index 1 of three leaves
                    ' old entries 0 and 2 at positions 0 and 1. Deleting the only entry gives an
                    ' empty array with upper bound -1.
                    Dim tblSystem(intUBound - 1) As g_typSystem
                    intCntr1 = 0
                    intCntr2 = -1
                    While intCntr1 <= intUBound
                        If intCntr1 <> intSMNo Then
                            intCntr2 += 1
                            tblSystem(intCntr2) = g_tblSystem(intCntr1)
                        End If
                        intCntr1 += 1
                    End While
                    g_tblSystem = DirectCast(tblSystem.Clone(), g_typSystem())
                    ' Marking the update makes the deletion persist when the form closes.
                    g_swUpdate = True

                    ' GP_ShowCombo may auto-select a single remaining entry, but GP_ClearForm runs
                    ' after it and leaves nothing selected, with the folder and keywords cleared.
                    GP_ShowCombo()
                    GP_ClearForm()

                    GP_SetEnabled(True)
                End If
            End If

        End If

    End Sub

    ' メニュー「概要説明」
    Private Sub MNU_GUIDE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MNU_GUIDE.Click

        If g_blnEnabledODC = False Then
            Exit Sub
        End If

        If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
            ' 起動プログラムのパス名
            Dim strAppPath As String = FP_GET_AppPath()
            ' The guide file is looked up in the folder of the running assembly, not in the
            ' current working directory.
            Dim strGuide As String = System.IO.Path.Combine(strAppPath, "ExcelVBAキーワード使用一覧.txt")
            Try
                Try
                    System.Diagnostics.Process.Start(strGuide)
                Catch ex As System.ComponentModel.Win32Exception When Environment.OSVersion.Platform = PlatformID.Unix AndAlso _
                                                                      System.IO.File.Exists(strGuide)
                    ' Mono のシェル実行は文書を開けない（xdg-open を見つけても起動しない）ため、xdg-open を直接起動する
                    System.Diagnostics.Process.Start("xdg-open", """" & strGuide & """")
                End Try
            Catch ex As Exception
                ' Any failure to open the guide, including a missing file, ends here and is shown
                ' to the user.
                MessageBox2.DialogShow(Me, ex.Message, "ExcelVBAキーワード使用一覧", _
                                       MessageBoxButtons.OK, _
                                       MessageBoxIcon.Exclamation, _
                                       MessageBoxDefaultButton.Button1)
            End Try
        End If

    End Sub

    ' 処理開始ボタン押下処理
    Private Sub GP_OK_Click()

        ' ローカル変数
        Dim strReport As String
        Dim tblKeyword() As String

        strReport = String.Empty
        tblKeyword = Nothing

        ' チェック処理
        If FP_CheckForm(strReport, tblKeyword) = True Then
            Dim strMSG As String
            strMSG = "本画面の指定内容で処理を開始します。" & ControlChars.CrLf & _
                     "よろしいですね？" & ControlChars.CrLf & _
                     ControlChars.CrLf & _
                     "※処理中はMicrosoft Excel上で別の操作をしないで下さい。" & ControlChars.CrLf & _
                     "　操作してしまうと内部動作の競合で異常終了する場合があります。" & ControlChars.CrLf & _
                     Space(1)
            If MessageBox2.DialogShow(Me, strMSG, "ExcelVBAキーワード使用一覧", _
                            MessageBoxButtons.YesNo, _
                            MessageBoxIcon.Information, _
                            MessageBoxDefaultButton.Button1) = DialogResult.Yes Then

                ' 条件が整っているので処理実行
                STS_STATUS.Text = "検索処理実行中．．．．"

                ' IF処理（ダブルクリック禁止）
                g_objOmitDoubleClick.OmitDoubleClick = True

                ' 開始日時（秒）]
                Dim dtStart As Date = Now

                Dim intRC As Integer = -1   ' 戻り値

                ' The form is disabled and DoEvents repaints it before the modal dialog opens. It
                ' is re-enabled after the Using block for every return value.
                Me.Enabled = False
                Application.DoEvents()
                Using objBt As New dlgExcelVBASearchKeywordsBt()
                    ' 変数の設定
                    objBt.prpSystemTitle = CBO_SYSTEM_TITLE.Text.Trim
                    objBt.prpRootPathname = CCN_PATHNAME.PathName
                    objBt.prpKeyword = tblKeyword
                    objBt.prpDispKeyword = strReport
                    objBt.prpOmitComment = CHK_OMIT_COMMENTS.Checked
                    objBt.prpCase = CHK_CASE.Checked
                    objBt.prpRegex = CHK_REGEX.Checked
                    objBt.prpPrevNext = CHK_PREV_NEXT.Checked
                    objBt.prpSeparateModule = CHK_SEPARATE_MODULE.Checked
                    objBt.prpAndCase = OPT_AND.Checked
                    objBt.prpExtXls = CHK_EXT_XLS.Checked
                    objBt.prpExtXla = CHK_EXT_XLA.Checked
                    objBt.prpExtXlsm = CHK_EXT_XLSM.Checked
                    objBt.prpExtXlam = CHK_EXT_XLAM.Checked
                    objBt.prpExtXlsb = CHK_EXT_XLSB.Checked
                    objBt.prpNewInstance = OPT_NEW_INSTANCE.Checked
                    objBt.prpCellWordWrap = CHK_WORDWRAP.Checked

                    ' ダイアログの表示

                    objBt.ShowDialog(Me)

                    intRC = objBt.prpReturnValue
                    ' A return value of 1 or more records the title and folder pair through
                    ' GP_AddSystemTitle and marks settings for saving. Only exactly 1 can lead to
                    ' the completion message.
                    If intRC >= 1 Then
                        ' キーワードの更新
                        GP_AddSystemTitle()
                        g_swUpdate = True
                    End If
                End Using

                If intRC = 1 Then
                    Dim dblSeconds As Double = (Now() - dtStart).TotalSeconds
                    ' The completion message appears only for runs of 10 seconds or more; for
                    ' example, 12.3456 seconds is shown as "12.346秒". Shorter runs end without a
                    ' message.
                    If dblSeconds >= 10.0# Then
                        strReport = "処理が終了しました。" & ControlChars.CrLf
                        strReport = strReport & "処理時間は " & dblSeconds.ToString("0.000") & "秒です。"
                        MessageBox2.DialogShowTm(Me, strReport, 2, "ExcelVBAキーワード使用一覧", _
                                       MessageBoxButtons.OK, _
                                       MessageBoxIcon.Information, _
                                       MessageBoxDefaultButton.Button1)
                    End If
                End If

                STS_STATUS.Text = "タイトル、ルートフォルダ、キーワード等を指定して「処理開始」をクリックして下さい。" & _
                           " (Ver" & My.Application.Info.Version.ToString() & _
                           ")"

                ' Grobal(Me)の更新
                g_objOwnerForm = Me
                My.Application.TargetForm = Me
                Me.Enabled = True
                Application.DoEvents()

                ' システムタイトル選択にフォーカス
                CBO_SYSTEM_TITLE.Select()

            End If
        End If

    End Sub

    ' フォームチェック（フォルダの存在チェック）
    Private Function FP_CheckForm(ByRef strDispKeyword As String, _
                                  ByRef tblKeyword() As String) As Boolean

        ' Every check runs and its message is gathered through GP_AppendMessage, so the user sees
        ' all problems in one dialog before False is returned.
        FP_CheckForm = False

        ' ローカル変数
        Dim strErrMSG As String
        Dim intCntr As Integer
        Dim intCntr2 As Integer
        Dim strDupli As String

        strErrMSG = String.Empty
        strDupli = String.Empty

        ' システムタイトルの有無をチェック
        If CBO_SYSTEM_TITLE.Text.Trim.Length = 0 Then
            GP_AppendMessage(strErrMSG, "「システムタイトル」が入力されていません。")
        End If

        ' ルートフォルダのチェック
        strDupli = CCN_PATHNAME.ErrMSG
        ' Any non-empty text from CCN_PATHNAME.ErrMSG counts as a folder error and is added as is.
        If strDupli.Length <> 0 Then
            GP_AppendMessage(strErrMSG, strDupli)
        End If

        ' キーワードの格納
        intCntr = 0
        intCntr2 = -1
        ' tblKeyword and tblTrueKeyword start empty and grow together, one slot per non-empty
        ' cell, so they stay index-aligned.
        ReDim tblKeyword(intCntr2)
        Dim tblTrueKeyword(intCntr2) As String
        strDupli = String.Empty
        With DGV_KEYWORDS
            While intCntr < .Rows.Count
                ' Concatenating with String.Empty turns a Nothing cell value, such as that of the
                ' new-entry row, into an empty string, which is skipped.
                strDupli = String.Empty & .Rows(intCntr).Cells(0).Value
                If strDupli.Length > 0 Then
                    intCntr2 += 1
                    ReDim Preserve tblKeyword(intCntr2)
                    ReDim Preserve tblTrueKeyword(intCntr2)
                    tblTrueKeyword(intCntr2) = strDupli
                    ' Uppercasing makes the duplicate check ignore case, while tblTrueKeyword
                    ' keeps the text as typed for the display string.
                    If CHK_CASE.Checked = False Then
                        ' 大文字と小文字を区別しない
                        tblKeyword(intCntr2) = strDupli.ToUpper
                    Else
                        ' 大文字と小文字を区別する
                        tblKeyword(intCntr2) = strDupli
                    End If
                End If
                intCntr += 1
            End While
        End With

        If intCntr2 < 0 Then
            ' キーワード未入力
            GP_AppendMessage(strErrMSG, "「検索キーワード」が指定されていません。")
        Else
            ' 「検索キーワード」の重複チェック
            strDispKeyword = tblTrueKeyword(0)
            intCntr = 1
            ' Each keyword is compared with every earlier one, and the first repeat adds one error
            ' and stops the loop. For example, with case ignored, "Range" and "RANGE" both become
            ' "RANGE" and are reported; with case on, they are distinct.
            While intCntr <= tblKeyword.GetUpperBound(0)
                intCntr2 = 0
                While intCntr2 < intCntr
                    If tblKeyword(intCntr2) = tblKeyword(intCntr) Then
                        Exit While
                    End If
                    intCntr2 += 1
                End While
                If intCntr2 < intCntr Then
                    ' 検索キーワードの重複
                    GP_AppendMessage(strErrMSG, "「検索キーワード」が重複しています。")
                    Exit While
                Else
                    ' The display text joins keywords with " | " as long as it stays at 120
                    ' characters or fewer. At 115 characters, adding " | abcdef" (124) is skipped,
                    ' but a later " | ab" (120) still fits.
                    If (strDispKeyword & " | " & tblTrueKeyword(intCntr)).Length <= 120 Then
                        strDispKeyword = strDispKeyword & " | " & tblTrueKeyword(intCntr)
                    End If
                End If
                intCntr += 1
            End While
        End If

        ' 検索ファイル種別の有無をチェック
        If CHK_EXT_XLS.Checked = True OrElse CHK_EXT_XLA.Checked = True OrElse _
           CHK_EXT_XLSM.Checked = True OrElse CHK_EXT_XLAM.Checked = True OrElse _
           CHK_EXT_XLSB.Checked = True Then
        Else
            ' *.xls, *.xla, *.xlsm, *.xlam, *.xlsb が一つも選ばれていない場合
            GP_AppendMessage(strErrMSG, "「検索ファイル種別」が指定されていません。")
        End If

        ' 警告メッセージの編集
        If strErrMSG.Length <> 0 Then

            ' 入力上の欠陥
            MessageBox2.DialogShow(Me, strErrMSG, "ExcelVBAキーワード使用一覧", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Exclamation, _
                            MessageBoxDefaultButton.Button1)
            FP_CheckForm = False
        Else
            FP_CheckForm = True
        End If

    End Function

    ' コンボボックスの表示
    Private Sub GP_ShowCombo()

        ' ローカル変数
        Dim intUBound As Integer
        Dim intCntr As Integer

        intUBound = g_tblSystem.GetUpperBound(0)

        ' Items are rebuilt in table order so that combo index i is table entry i, which the
        ' selection handler and the delete menu rely on.
        With CBO_SYSTEM_TITLE
            With .Items
                ' コンボボックスの初期化
                If .Count <> 0 Then
                    .Clear()
                End If

                ' コンボボックスの追加
                If intUBound >= 0 Then
                    intCntr = 0
                    Dim tblComboItem(intUBound) As String
                    While intCntr <= intUBound
                        tblComboItem(intCntr) = g_tblSystem(intCntr).Title
                        intCntr += 1
                    End While
                    ' 項目の追加
                    .AddRange(tblComboItem)
                End If
            End With

            ' 現在の項目を表示
            If intUBound = 0 Then
                ' Only a table with exactly one entry is selected automatically. Setting
                ' SelectedIndex raises SelectedIndexChanged, which fills the root folder.
                .SelectedIndex = intUBound
            End If
        End With

    End Sub

    ' フォームのクリア
    Private Sub GP_ClearForm()

        ' システムタイトル
        CBO_SYSTEM_TITLE.SelectedIndex = -1
        ' Text is cleared separately, so a title that was typed rather than picked is removed too.
        CBO_SYSTEM_TITLE.Text = String.Empty
        ' ルートフォルダパス名
        CCN_PATHNAME.PathName = String.Empty
        ' 検索キーワード
        With DGV_KEYWORDS.Rows
            If .Count <> 0 Then
                .Clear()
            End If
        End With

    End Sub

    ' システムタイトルの追加・更新
    Private Sub GP_AddSystemTitle()

        ' システムタイトル
        Dim strTitle As String = CBO_SYSTEM_TITLE.Text.Trim
        ' ルートフォルダパス名
        Dim strRootPathname As String = CCN_PATHNAME.PathName

        ' コンボボックスの更新
        Dim intCntr As Integer = 0
        ' Entries are matched by root folder, not by title. An existing folder with a different
        ' title is renamed in place, and an unknown folder is appended. For example, running title
        ' "A" on folder X and then "B" on X leaves one entry titled "B".
        While intCntr <= g_tblSystem.GetUpperBound(0)
            If g_tblSystem(intCntr).RootPathname = strRootPathname Then
                Exit While
            End If
            intCntr += 1
        End While

        If intCntr <= g_tblSystem.GetUpperBound(0) Then
            If g_tblSystem(intCntr).Title <> strTitle Then
                ' タイトルの変更
                g_tblSystem(intCntr).Title = strTitle
                g_swUpdate = True
            End If
        Else
            ' 新規追加
            ReDim Preserve g_tblSystem(intCntr)
            With g_tblSystem(intCntr)
                .Title = strTitle
                .RootPathname = strRootPathname
            End With
            g_swUpdate = True
        End If

        ' コンボボックスの再表示
        If g_swUpdate = True Then
            ' g_swUpdate may already be True from an earlier change, in which case the combo is
            ' reloaded even when this call changed nothing.
            GP_ShowCombo()
        End If

    End Sub

    ' 各ボタンの有効・無効
    ' Parameter: blnEnabled - True:有効, False:無効
    Private Sub GP_SetEnabled(ByVal blnEnabled As Boolean)

        ' Panel1 and the menus are disabled, and ControlBox False removes the window's close box
        ' while a title is being deleted. The keyword text turns dark gray as a visible sign of
        ' this state.
        Panel1.Enabled = blnEnabled
        MNU_CLEAR_KEYWORD.Enabled = blnEnabled
        MNU_DELETE_TITLE.Enabled = blnEnabled
        MNU_GUIDE.Enabled = blnEnabled
        ' 閉じるボタンの有効・無効
        Me.ControlBox = blnEnabled
        ' キーワードの文字色
        If blnEnabled = True Then
            DGV_KEYWORDS.DefaultCellStyle.ForeColor = Color.Black
        Else
            DGV_KEYWORDS.DefaultCellStyle.ForeColor = Color.DarkGray
        End If

    End Sub

    ' パス名の取得
    Private Function FP_GET_AppPath() As String
        ' Returns the folder containing the running assembly; MNU_GUIDE_Click combines it with the
        ' guide file name.
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

End Class
