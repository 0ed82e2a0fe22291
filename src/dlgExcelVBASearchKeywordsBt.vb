' Searches the VBA code of Excel workbooks under a root folder for keywords and writes the hits
' into a two-sheet Excel workbook, with this form acting as a progress display that closes itself
' when done. The caller sets the write-only properties; Form_Shown then runs GP_BatchMainProc,
' which collects file paths with FP_FolderProc, prepares both sheets with GP_SetUpSheet and passes
' each file to FP_FileProc. FP_FileProc opens the workbook read-only and hands each VBA component
' to GP_ComponentProc, which appends rows to two in-memory tables. Each table is then written to
' its sheet in one range assignment, and the outcome is left in prpReturnValue.
Imports Excel = Microsoft.Office.Interop.Excel
Imports VBE = Microsoft.Vbe.Interop
Friend Class dlgExcelVBASearchKeywordsBt

    '=========================================================================
    '  定数宣言
    '=========================================================================
    Private Const g_cnsFldCnt As Integer = 6                        '項目数
    ''' <summary>
    ''' g_cnsFldCnt above and this constant are the highest column index of the result arrays, not
    ''' counts: 6 gives seven values for sheet columns B to H, and 4 gives five values for B to F.
    ''' </summary>
    Private Const g_cnsFldCnt2 As Integer = 4                       '項目数
    Private Const g_cnsNoComment As Long = 999999
    ''' <summary>
    ''' Longest record text kept for one row; GP_AddSheet1Member cuts longer text to 906 characters
    ''' plus four dots, so a stored text never exceeds 910 characters.
    ''' </summary>
    Private Const g_cnsCellMaxChars As Integer = 910

    '=========================================================================
    '　モジュールレベル変数宣言
    '=========================================================================
    Private Structure g_typSheet1
        ''' <summary>
        ''' Each element is one matched logical line, written later as one row of the first sheet in
        ''' field order, SubFolder in column B through RecText in column H. SubFolder stays unset
        ''' for files directly in the root folder.
        ''' </summary>
        Dim SubFolder As String         'サブフォルダ（ルートからの相対パス）
        Dim Filename As String          'ファイル名
        Dim ModuleName As String        'モジュール名
        ''' <summary>
        ''' First physical line of the statement: when continuation lines are merged into one
        ''' record, this keeps the number of the line where the statement starts.
        ''' </summary>
        Dim Row As Integer              'コード行位置
        Dim Procedure As String         'プロシージャ名
        Dim Scope As String             'スコープ
        Dim RecText As String           'レコード内容
    End Structure

    ''' <summary>
    ''' Each element is one row of the second sheet: either a module with at least one counted line,
    ''' holding its match count and an empty Comment, or a file or project that could not be read,
    ''' holding HitCount 0 and the error text.
    ''' </summary>
    Private Structure g_typSheet2
        Dim SubFolder As String         'サブフォルダ（ルートからの相対パス）
        Dim Filename As String          'ファイル名
        Dim ModuleName As String        '数モジュール名
        Dim HitCount As Integer         '検索キーワード一致件数
        Dim Comment As String           'コメント
    End Structure

    '検索タスクの管理変数
    Dim g_strSystemTitle As String = ""
    Dim g_strRootPathname As String = ""
    ''' <summary>
    ''' In the plain case-insensitive search the upper-cased line is searched, so letters in these
    ''' keywords only match when they are upper case there.
    ''' </summary>
    Dim g_tblKeyword() As String
    Dim g_strDispKeyword As String = ""
    Dim g_blnOmitComment As Boolean = False
    ''' <summary>
    ''' True searches the record as written; False searches its upper-cased copy, or uses IgnoreCase
    ''' in regex mode.
    ''' </summary>
    Dim g_blnCase As Boolean = True
    Dim g_blnRegex As Boolean = False
    ''' <summary>
    ''' When True a stored record also carries the previous logical line and the next physical line,
    ''' joined by line feeds, and the first sheet uses wrapped, top-aligned cells.
    ''' </summary>
    Dim g_blnPrevNext As Boolean = False
    Dim g_blnSeparateModule As Boolean = False
    ''' <summary>
    ''' When True a line must contain every keyword, when False one is enough; GP_BatchMainProc
    ''' turns this into g_tblKeywordNeed.
    ''' </summary>
    Dim g_blnAndCase As Boolean = False
    Dim g_blnExtXls As Boolean = False
    Dim g_blnExtXla As Boolean = False
    Dim g_blnExtXlsm As Boolean = False
    Dim g_blnExtXlam As Boolean = False
    Dim g_blnExtXlsb As Boolean = False
    Dim g_blnNewInstance As Boolean = True

    ''' <summary>
    ''' Replaced by Val(objExcel.Version), e.g. "16.0" gives 16; conditional formatting is added
    ''' only when the value is above 11.
    ''' </summary>
    Dim g_intExcelVersion As Integer = 11
    ''' <summary>
    ''' GP_SetUpSheet1 overwrites this start value with the sheet's real Rows.Count, and
    ''' GP_BatchMainProc sizes its tables from it, so sheet setup must happen before the tables are
    ''' built.
    ''' </summary>
    Dim g_intExcelRowCount As Integer = 1048576
    Dim g_blnCellWordWrap As Boolean = False
    ''' <summary>
    ''' Stays 0 when the run stops early or Excel cannot be obtained; set to 1 when every hit was
    ''' written and 2 when the first sheet had to be cut at the row limit.
    ''' </summary>
    Dim g_intReturnValue As Integer = 0

    ''' <summary>
    ''' Upper bound of g_tblKeyword, set by prpKeyword; -1 with no keywords, which makes every
    ''' keyword loop run zero times.
    ''' </summary>
    Dim g_tblKeywordMAX As Integer = -1
    ''' <summary>
    ''' How many different keywords a record must contain to be stored, e.g. three keywords in AND
    ''' mode need 3, in OR mode 1.
    ''' </summary>
    Dim g_tblKeywordNeed As Integer = 0

    ''' <summary>
    ''' Number of characters that fit in the status line, measured in Form_Load and passed with each
    ''' file path to FP_GetDispPathName.
    ''' </summary>
    Dim g_intStatusLength As Integer = 100

    ''' <summary>
    ''' Counters reset by GP_BatchMainProc; g_cntPath (folders visited, root included) and g_cntFile
    ''' (files processed) decide which columns of the first sheet get hidden.
    ''' </summary>
    Dim g_cntPath As Integer
    Dim g_cntFile As Integer
    Dim g_cntModule As Integer
    Dim g_cntError As Integer

    '=========================================================================
    '　処理概要：プロシージャ
    '=========================================================================
    '   名称：コンストラクタ
    '-------------------------------------------------------------------------
    Friend Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        If Not Me.DesignMode Then
            ' DPI対応フォーム変換
            GP_AdjustFormSizeByDpi(Me)
        End If

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
    End Sub

    '-------------------------------------------------------------------------
    '   名称：イベント処理：フォーム読込
    '-------------------------------------------------------------------------
    Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles MyBase.Load

        '共通クラスに本画面のオーナーフォームを設定する
        g_objOwnerForm = Me

        '自動保存起動時に表示するフォームを指定する
        My.Application.TargetForm = Me

        Dim intWidth As Integer
        ' Width available for status text: the panel width less a margin of 20 scaled by
        ' g_sngMagnifyingPowerX.
        intWidth = PNL_STATUS.Width - 20 * g_sngMagnifyingPowerX

        ' A throwaway TextBox with the status font and that width is what FP_GetLengthShowable
        ' measures; it is disposed as soon as the count is taken.
        Dim objTB As New System.Windows.Forms.TextBox
        objTB.Font = STS_GUIDE.Font
        objTB.Width = intWidth

        g_intStatusLength = FP_GetLengthShowable(objTB)
        objTB.Dispose()
        objTB = Nothing

    End Sub

    '-------------------------------------------------------------------------
    '   名称：イベント処理：フォーム表示完了
    '-------------------------------------------------------------------------
    Private Sub Form_Shown(ByVal sender As Object, ByVal e As System.EventArgs) _
      Handles Me.Shown

        ' Lets the form finish painting before the long run below holds the UI thread; the run
        ' keeps the window alive with its own DoEvents calls between steps.
        System.Windows.Forms.Application.DoEvents()

        '統合キーワード検索実行処理
        GP_BatchMainProc()

        ' The form closes when the run ends, whether it finished or stopped early; the outcome
        ' stays readable through prpReturnValue.
        Me.Close()

    End Sub

    '=============================================================================
    '   名称：ＶＢＡプロジェクト探索：メインルーチン
    '-----------------------------------------------------------------------------
    Private Sub GP_BatchMainProc()

        g_swExcelDuringProc = True
        g_swPrintCancel = False
        g_intReturnValue = 0
        STS_GUIDE.Text = "対象ファイルを探索しています。"
        Me.Refresh()

        ' Example: three keywords give g_tblKeywordMAX 2, so AND mode needs 3 hits on one record;
        ' OR mode needs only 1.
        If g_blnAndCase Then
            g_tblKeywordNeed = g_tblKeywordMAX + 1
        Else
            g_tblKeywordNeed = 1
        End If

        'ルートディレクトリ配下のファイル取得
        'ファイル拡張子にて対象とするファイルの限定
        g_cntPath = 0
        ' Starts as an empty array, not Nothing, because FP_FolderProc appends by Length and the
        ' empty check below reads Length.
        Dim tblFilename() As String = {}
        ' A failed walk has already shown its own message; the run stops here with
        ' g_intReturnValue still 0.
        If Not FP_FolderProc(g_strRootPathname, tblFilename) Then
            Exit Sub
        End If

        If tblFilename.Length = 0 Then
            '対象ファイルなし：処理中断
            MessageBox2.DialogShow(Me, "指定のフォルダには探索対象のファイルがありません。", _
                               "ExcelVBAキーワード使用一覧", _
                               MessageBoxButtons.OK, MessageBoxIcon.Exclamation, _
                               MessageBoxDefaultButton.Button1)
            Exit Sub
        End If

        g_cntFile = 0
        g_cntModule = 0
        g_cntError = 0
        ' Both tables start with upper bound -1 and grow one element per row through
        ' GP_AddSheet1Member and GP_AddSheet2Member.
        Dim tblSheet1(-1) As g_typSheet1
        Dim tblSheet2(-1) As g_typSheet2

        ' The bar counts files; FP_FileProc advances it through g_cntFile.
        PRB_SYORITYU.Maximum = tblFilename.Length

        Dim objExcel As Excel.Application = Nothing       ' Application
        Dim objWbk As Excel.Workbook = Nothing            ' WorkBook
        Dim objSh1 As Excel.Worksheet = Nothing           ' WorkSheet
        Dim objSh2 As Excel.Worksheet = Nothing           ' WorkSheet

        STS_GUIDE.Text = "Excelを起動しています．．．．"
        Me.Refresh()

        System.Windows.Forms.Application.DoEvents()

        ' When FP_GetWorkbook returns False nothing else runs and the return value stays 0.
        If FP_GetWorkbook(Me, String.Empty, objExcel, objWbk, 0, False, g_blnNewInstance, True, True) Then

            g_intExcelVersion = Val(objExcel.Version)

            '表示抑止
            GP_ExcelStopScreenUpdate(objExcel)

            'シートセットアップ
            GP_SetUpSheet(objExcel, objWbk, objSh1, objSh2)

            'Excelワークブック単位の処理
            For Each strFilename As String In tblFilename

                'ファイル内容　検索処理
                If FP_FileProc(objExcel, strFilename, tblSheet1, tblSheet2) = False Then
                    ' A False from FP_FileProc means Excel's Workbooks collection could not be
                    ' reached; Excel is handed to GP_SuspendExcelProc and the run ends with no
                    ' rows written and return value 0.
                    GP_SuspendExcelProc(objExcel, objWbk, True, False)
                    Exit Sub
                End If

            Next 'strFileName

            '中間テーブル書出し
            STS_GUIDE.Text = "シート展開用テーブルを作成しています．．．．"
            PNL_STATUS.Refresh()
            System.Windows.Forms.Application.DoEvents()

            ' Highest array index that still fits below the header: with 1,048,576 sheet rows this
            ' is 1,048,574, so indexes 0 to 1,048,574 fill sheet rows 2 to 1,048,576. Entries
            ' beyond it are dropped here and reported after writing.
            Dim intOneLength As Integer = g_intExcelRowCount - 2

            '表1
            Dim intEnd1 As Integer = tblSheet1.GetUpperBound(0)
            If intEnd1 > intOneLength Then
                intEnd1 = intOneLength
            End If

            ' A two-dimensional Object array lets the whole table go to a range in one COM call
            ' instead of one per cell; with no hits intEnd1 is -1 and the array has no rows.
            Dim tbl1(intEnd1, g_cnsFldCnt) As Object

            For ii As Integer = 0 To intEnd1
                With tblSheet1(ii)
                    tbl1(ii, 0) = .SubFolder
                    tbl1(ii, 1) = .Filename
                    tbl1(ii, 2) = .ModuleName
                    tbl1(ii, 3) = .Row
                    tbl1(ii, 4) = .Procedure
                    tbl1(ii, 5) = .Scope
                    tbl1(ii, 6) = .RecText
                End With
            Next ii

            '表2
            Dim intEnd2 As Integer = tblSheet2.GetUpperBound(0)
            If intEnd2 > intOneLength Then
                intEnd2 = intOneLength
            End If

            Dim tbl2(intEnd2, g_cnsFldCnt2) As Object

            For ii As Integer = 0 To intEnd2
                With tblSheet2(ii)
                    tbl2(ii, 0) = .SubFolder
                    tbl2(ii, 1) = .Filename
                    tbl2(ii, 2) = .ModuleName
                    tbl2(ii, 3) = .HitCount
                    tbl2(ii, 4) = .Comment
                End With
            Next ii

            'シートへ展開
            STS_GUIDE.Text = "Excelシートに展開しています．．．．"
            PNL_STATUS.Refresh()
            System.Windows.Forms.Application.DoEvents()

            '表1
            Dim iiEnd As Integer
            ' Last sheet row of the table, e.g. three hits give intEnd1 2 and rows 2 to 4.
            iiEnd = intEnd1 + 2
            With objSh1
                ' The whole table is written in one call; array row i lands on sheet row i + 2.
                ' Column A numbers each row from its own position, e.g. row 2 shows 1. With no
                ' hits nothing is written, so the header row stays.
                If intEnd1 >= 0 Then
                    .Range(.Cells(2, 2), .Cells(iiEnd, 8)).Value = tbl1
                    .Range(.Cells(2, 1), .Cells(iiEnd, 1)).FormulaR1C1 = "=ROW()-1"
                End If

                ' Columns that would repeat a single value are hidden and the content column
                ' widened: one file hides both subfolder and file name, one folder only the
                ' subfolder. Width depends on the word-wrap setting.
                If g_cntFile = 1 Then
                    .Columns(2).Hidden = True
                    .Columns(3).Hidden = True
                    If g_blnCellWordWrap Then
                        .Columns(8).ColumnWidth = 88
                    Else
                        .Columns(8).ColumnWidth = 146
                    End If
                ElseIf g_cntPath = 1 Then
                    .Columns(2).Hidden = True
                    If g_blnCellWordWrap Then
                        .Columns(8).ColumnWidth = 58
                    Else
                        .Columns(8).ColumnWidth = 116
                    End If
                End If

                ' In the header strings &"font" picks the font and &9 or &6 the point size;
                ' page-setup errors are swallowed so they never stop the run.
                Try
                    With .PageSetup
                        .LeftHeader = "&""ＭＳ Ｐゴシック""&9 " & g_strSystemTitle
                        .RightHeader = "&""ＭＳ ゴシック""&9 " & Now.ToString()
                        .LeftFooter = "&""ＭＳ ゴシック""&6 キーワード：" & g_strDispKeyword
                    End With
                Catch ex As Exception
                    'ここでは何もしない
                End Try

            End With
            '表2
            iiEnd = intEnd2 + 2
            ' The summary sheet is written the same way into columns B to F, with no columns
            ' hidden.
            With objSh2
                If intEnd2 >= 0 Then
                    .Range(.Cells(2, 2), .Cells(iiEnd, 6)).Value = tbl2
                    .Range(.Cells(2, 1), .Cells(iiEnd, 1)).FormulaR1C1 = "=ROW()-1"
                End If
                Try
                    With .PageSetup
                        .LeftHeader = "&""ＭＳ Ｐゴシック""&9 " & g_strSystemTitle
                        .RightHeader = "&""ＭＳ ゴシック""&9 " & Now.ToString()
                        .LeftFooter = "&""ＭＳ ゴシック""&6 キーワード：" & g_strDispKeyword
                    End With
                Catch ex As Exception
                    'ここでは何もしない
                End Try
            End With

            '表示抑止解除
            STS_GUIDE.Text = "処理終了．．．．"
            PNL_STATUS.Refresh()
            System.Windows.Forms.Application.DoEvents()
            ' Excel is handed over the same way as on the failure path; only then is the row count
            ' compared with what was written.
            GP_SuspendExcelProc(objExcel, objWbk, True, False)

            '件数制限チェック
            If tblSheet1.Length > intOneLength + 1 Then
                MessageBox2.DialogShow(Me, "実際の件数は、" & tblSheet1.Length.ToString & "件です。" & _
                                       vbCrLf & "※Excelの収容限度を超えました。", _
                                       "ExcelVBAキーワード使用一覧", _
                                       MessageBoxButtons.OK, MessageBoxIcon.Exclamation, _
                                       MessageBoxDefaultButton.Button1)
                g_intReturnValue = 2
            Else
                g_intReturnValue = 1
            End If
        End If

    End Sub

    '-----------------------------------------------------------------------------
    '   名称：フォルダ探索
    '-----------------------------------------------------------------------------
    Private Function FP_FolderProc(ByVal strPathname As String, _
        ByRef tblFilename() As String) As Boolean

        Try
            Dim Dirs() As String
            Dim Fils() As String

            ' Depth first: every subfolder is walked before this folder's own files are added, so
            ' deeper files come earlier in the list; a False from any level is returned straight
            ' up.
            Dirs = System.IO.Directory.GetDirectories(strPathname)
            For Each dir As String In Dirs
                If FP_FolderProc(dir, tblFilename) = False Then
                    Return False
                End If
            Next dir

            ' Counted after the subfolders return, so every folder visited adds one; a root with
            ' no subfolders leaves 1, which GP_BatchMainProc uses to hide the subfolder column.
            g_cntPath += 1

            'ファイル取得
            Fils = System.IO.Directory.GetFiles(strPathname)
            For Each fil As String In Fils

                'ファイル拡張子が対象ならファイル名を追加
                Dim fi As New System.IO.FileInfo(fil)
                ' The extension is compared in upper case, so .xlsm and .XLSM are alike; an
                ' extension not listed leaves ext False and the file is skipped.
                Dim strExt As String = fi.Extension.ToUpper

                Dim ext As Boolean = False
                Select Case strExt
                    Case ".XLS"
                        ext = g_blnExtXls
                    Case ".XLA"
                        ext = g_blnExtXla
                    Case ".XLSM"
                        ext = g_blnExtXlsm
                    Case ".XLAM"
                        ext = g_blnExtXlam
                    Case ".XLSB"
                        ext = g_blnExtXlsb
                End Select

                If ext Then
                    Dim intLen As Integer
                    intLen = tblFilename.Length
                    ' Grows the caller's array by one per accepted file; the empty start array has
                    ' Length 0, so the first file goes to index 0.
                    ReDim Preserve tblFilename(intLen)
                    tblFilename(intLen) = fil

                End If

            Next fil

            Return True

        Catch ex As Exception
            ' Any exception in any folder shows one message and returns False, which every
            ' enclosing call returns in turn, ending the run.
            MessageBox2.DialogShow(Me, "フォルダの探索に失敗しました。(" & _
                                    ex.Message & ")", _
                                    "ExcelVBAキーワード使用一覧", _
                                    MessageBoxButtons.OK, MessageBoxIcon.Error, _
                                    MessageBoxDefaultButton.Button1)
            Return False

        End Try
    End Function

    '-----------------------------------------------------------------------------
    '   名称：Excelファイル内　検索処理
    '-----------------------------------------------------------------------------
    Private Function FP_FileProc(ByRef objExcel As Excel.Application, _
                                 ByRef strFilename As String, _
                                 ByRef tblSheet1() As g_typSheet1, _
                                 ByRef tblSheet2() As g_typSheet2) As Boolean


        ' The counter moves before the file is opened, so a file that fails to open still advances
        ' the progress bar.
        g_cntFile += 1
        GP_SetProgressBarValue(PRB_SYORITYU, g_cntFile)
        STS_GUIDE.Text = FP_GetDispPathName(strFilename, g_intStatusLength)
        Me.Refresh()
        System.Windows.Forms.Application.DoEvents()

        Dim objFileInfo As System.IO.FileInfo = New System.IO.FileInfo(strFilename)

        'ワークブックオープン

        Dim objWbk As Excel.Workbook = Nothing            ' WorkBook
        Dim strMSG As String = String.Empty

        ' FP_OpenWorkbook gives 1 on success, 9 when this file could not be opened and 99 when the
        ' Workbooks collection could not be reached. A 9 becomes a sheet-2 row with no module name
        ' and the run goes on; 99 stops the whole run.
        Select Case FP_OpenWorkbook(objExcel, objWbk, strFilename, strMSG)
            Case 9
                GP_AddSheet2Member(objFileInfo, _
                                   String.Empty, _
                                   0, _
                                   strMSG, _
                                   tblSheet2)

                Return True
            Case 99
                Return False
            Case Else
                'フォールスルー
        End Select

        Dim VBProject As VBE.VBProject = Nothing
        Dim VBCompo As VBE.VBComponent = Nothing
        Dim strWbkName As String = objWbk.Name
        Dim strModuleName As String = String.Empty

        Try
            VBProject = objWbk.VBProject
            ' Every component of the project is scanned; strModuleName keeps the last one reached
            ' so a failure is reported against it, or with an empty name when the project itself
            ' could not be read.
            For Each VBCompo In VBProject.VBComponents
                strModuleName = VBCompo.Name
                GP_ComponentProc(objFileInfo, VBCompo, tblSheet1, tblSheet2)
            Next VBCompo

            '終了処理
            GP_ReleaseComObject(VBCompo)
            GP_ReleaseComObject(VBProject)

        Catch ex As Exception
            '再スローは不要

            GP_AddSheet2Member(objFileInfo, _
                               strModuleName, _
                               0, _
                               ex.Message, _
                               tblSheet2)

        Finally
            ' The workbook is marked saved and closed without saving, even after an error, so
            ' Excel does not prompt; the function then reports True and the run continues.
            objWbk.Saved = True
            objWbk.Close(False)
            FP_FileProc = True

        End Try

    End Function


    '-----------------------------------------------------------------------------
    '   名称：コンポーネント　検索処理
    '-----------------------------------------------------------------------------
    Private Sub GP_ComponentProc(ByVal objFileInfo As System.IO.FileInfo, _
                                 ByRef objVBCompo As VBE.VBComponent, _
                                 ByRef tblSheet1() As g_typSheet1, _
                                 ByRef tblSheet2() As g_typSheet2)

        Dim objCodeMD As VBE.CodeModule = objVBCompo.CodeModule


        Dim intLineNo As Integer = 1                'VBA行によるループ制御用カウンタ
        Dim intLineNo_Target As Integer = 0         '今回の行No
        Dim intLineNo_End As Integer = objCodeMD.CountOfLines
        Dim cntAll As Integer = 0                   '処理件数.ALL
        Dim cntMatch As Integer = 0                 '処理件数.Match

        Dim strProcedure As String = String.Empty
        Dim strScope As String = String.Empty

        Dim strRec_Prev As String = String.Empty    '前行レコード内容

        ' A module with no code lines returns before anything is recorded, so it also gets no
        ' sheet-2 row.
        If intLineNo_End = 0 Then Exit Sub

        Do While intLineNo <= intLineNo_End
            ' blnIsComment is decided from the first physical line only, before continuation lines
            ' are merged into the record.
            intLineNo_Target = intLineNo

            '1行取得
            Dim strRecOrg As String = objCodeMD.Lines(intLineNo, 1)                 '元レコード
            Dim strRec As String = strRecOrg.Trim                                   '空白ナシ
            Dim strRecU As String = strRec.ToUpper()                                '大文字化

            'コメント行 判定
            Dim blnIsComment As Boolean = FP_IsComment(strRecU)

            '〇現行レコード再生成
            '行継続の場合 次行を捨得
            Do While FP_CheckRowContinue(strRec)
                '行継続 次行を取得
                intLineNo += 1
                ' A continuation on the module's last line has nothing to join, so the record
                ' stays as it is.
                If intLineNo > intLineNo_End Then
                    '行継続キャンセル
                    Exit Do
                End If

                ' The trailing underscore is dropped and the next trimmed line appended, e.g.
                ' "Call Foo(a, _" then "b)" gives "Call Foo(a, b)"; intLineNo now points at the
                ' last line used, so the outer loop resumes after it.
                strRecOrg = objCodeMD.Lines(intLineNo, 1)       '元レコード再生成
                strRec = strRec.Substring(0, strRec.Length - 1) & strRecOrg.Trim
            Loop

            '対象判断
            If g_blnOmitComment = False OrElse blnIsComment = False Then
                'ここにきた: コメントオミットしない or 非コメント行
                If strRec.Length <> 0 Then
                    'ここにきた: 非スペース行
                    strRecU = strRec.ToUpper()                              '大文字化

                    ' Position of the first apostrophe outside a string literal, or g_cnsNoComment
                    ' when there is none. Procedure keywords at or after it are ignored.
                    Dim intPosComment As Integer = FP_GetStartComment(strRec)

                    'ここにきた: 対象確定
                    If strRecU <> "OPTION EXPLICIT" Then
                        ' Option Explicit is not counted, so a module whose only non-blank line is
                        ' Option Explicit gets no sheet-2 row unless that line matches, which the
                        ' final cntAll/cntMatch test allows for.
                        cntAll += 1
                    End If

                    '〇プロシージャ判定（対象候補行に対して）
                    '2016/03/17
                    If blnIsComment = False Then
                        ' END SUB/FUNCTION/PROPERTY clears the current procedure so later
                        ' module-level lines carry no name; any other code line may start a new
                        ' one. This runs before the match test, so a matching declaration line is
                        ' reported under its own procedure.
                        If strRecU.StartsWith("END SUB") OrElse _
                            strRecU.StartsWith("END FUNCTION") OrElse _
                            strRecU.StartsWith("END PROPERTY") Then
                            strProcedure = String.Empty
                            strScope = String.Empty
                        Else
                            GP_CheckProcedure(strRec, strRecU, intPosComment, _
                                              strProcedure, strScope)
                        End If

                    End If

                    '〇キーワード含有判定
                    Dim ii As Integer = 0
                    Dim cntHit As Integer = 0

                    ' cntHit counts how many different keywords occur, not how often: keywords A
                    ' and B against a line holding A twice give 1.
                    If g_blnRegex = False Then
                        If g_blnCase = True Then
                            Do While ii <= g_tblKeywordMAX
                                If strRec.IndexOf(g_tblKeyword(ii)) >= 0 Then
                                    cntHit += 1
                                End If
                                ii += 1
                            Loop
                        Else
                            ' Case-insensitive plain search looks in the upper-cased record, so
                            ' keyword letters must be upper case to match.
                            Do While ii <= g_tblKeywordMAX
                                If strRecU.IndexOf(g_tblKeyword(ii)) >= 0 Then
                                    cntHit += 1
                                End If
                                ii += 1
                            Loop
                        End If
                    Else
                        If g_blnCase Then
                            Do While ii <= g_tblKeywordMAX
                                If System.Text.RegularExpressions.Regex.IsMatch(strRec, g_tblKeyword(ii), System.Text.RegularExpressions.RegexOptions.None) Then
                                    cntHit += 1
                                End If
                                ii += 1
                            Loop
                        Else
                            Do While ii <= g_tblKeywordMAX
                                ' An invalid pattern makes Regex.IsMatch throw; FP_FileProc
                                ' catches it, records the message against this module and scans no
                                ' further components of that file.
                                If System.Text.RegularExpressions.Regex.IsMatch(strRecU, g_tblKeyword(ii), System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                    cntHit += 1
                                End If
                                ii += 1
                            Loop
                        End If
                    End If


                    ' With no keywords g_tblKeywordNeed is 0 in AND mode, so every counted record
                    ' is stored, and 1 in OR mode, so none is.
                    If cntHit >= g_tblKeywordNeed Then
                        cntMatch += 1

                        Dim strRecord2 As String = String.Empty
                        '2016/03/15
                        If blnIsComment Then
                            ' In the single-line form this puts an apostrophe at the start of a
                            ' comment record, including REM lines; the first sheet's
                            ' content-column rule colours text starting with an apostrophe.
                            strRecord2 = "'"
                        End If
                        '〇対象レコードテーブル登録

                        If g_blnPrevNext = False Then
                            strRecord2 &= strRec
                        Else
                            If strRec_Prev.Length <> 0 Then
                                ' Context form: previous logical record, the current record and
                                ' the physical line after the last continuation line as written in
                                ' the module, untrimmed, joined by line feeds. The first line has
                                ' no previous part and the last no next part.
                                strRecord2 = strRec_Prev & vbLf
                            End If

                            strRecord2 &= strRec

                            If intLineNo < intLineNo_End Then
                                strRecord2 &= vbLf & objCodeMD.Lines(intLineNo + 1, 1)
                            End If
                        End If

                        ' The row stored is the statement's first line, even when continuation
                        ' lines were merged.
                        GP_AddSheet1Member(objFileInfo, _
                                           objVBCompo.Name, _
                                           intLineNo_Target, _
                                           strProcedure, _
                                           strScope, _
                                           strRecord2, _
                                           tblSheet1)

                    End If
                End If
            End If

            ' Kept for every line, skipped blank or comment lines included, so the context shows
            ' the line directly above, not the previous match.
            strRec_Prev = strRec

            ' Steps past the current line, or past the last continuation line when lines were
            ' merged.
            intLineNo += 1
        Loop

        '処理件数 非ゼロ
        If Not (cntAll = 0 And cntMatch = 0) Then
            'モジュール情報追加
            GP_AddSheet2Member(objFileInfo, _
                               objVBCompo.Name, _
                               cntMatch, _
                               String.Empty, _
                               tblSheet2)

            objCodeMD = Nothing
        End If

    End Sub

    '=====================================================================
    '  処理日付：2016/03/10
    '  処理内容：シートセットアップ
    '=====================================================================
    Private Sub GP_SetUpSheet(ByRef objExcel As Excel.Application, _
                  ByRef objWBK As Excel.Workbook, _
                  ByRef objSH1 As Excel.Worksheet, _
                  ByRef objSH2 As Excel.Worksheet)

        STS_GUIDE.Text = "結果出力シートを作成しています．．．．"
        Me.Refresh()
        Application.DoEvents()

        objExcel.ActiveWindow.Zoom = 100
        ' Sheets beyond the second are deleted from the end with alerts off so Excel does not ask
        ' for confirmation; a single sheet then gets a second added after it, leaving exactly two.
        Dim intSheetCount As Integer = objWBK.Worksheets.Count
        objExcel.DisplayAlerts = False

        'シートが3以上の場合の削除処理
        Do While intSheetCount >= 3
            objWBK.Worksheets(intSheetCount).Delete()
            intSheetCount -= 1
        Loop

        'シートが1の場合のシート追加処理
        ' ※シートが0になるパターンは予めはじいている
        If objWBK.Worksheets.Count = 1 Then
            'シート追加
            objWBK.Worksheets.Add(, objWBK.Worksheets(1))
        End If

        ' Sheet 1 receives the matched lines and sheet 2 the per-module summary.
        objSH1 = objWBK.Worksheets(1)
        objSH2 = objWBK.Worksheets(2)

        Dim intRefStyle As Integer = objExcel.ReferenceStyle

        ' The conditional-format formulas are written in R1C1 notation (RC2, R[-1]C2), which Excel
        ' reads in the current reference style, so R1C1 is set during setup and the user's style
        ' restored after.
        objExcel.ReferenceStyle = Excel.XlReferenceStyle.xlR1C1

        '**************************************************
        'シート設定
        GP_SetUpSheet1(objExcel, objSH1)
        GP_SetUpSheet2(objExcel, objSH2)
        '**************************************************

        If objExcel.ReferenceStyle <> intRefStyle Then
            objExcel.ReferenceStyle = intRefStyle
        End If

        ' GP_SetUpSheet2 left sheet 2 active; sheet 1 is activated again before alerts are turned
        ' back on.
        objSH1.Activate()
        objExcel.DisplayAlerts = True

    End Sub

    '=============================================================================
    '   名称：シートセットアップ１
    '-----------------------------------------------------------------------------
    '   処理内容：
    '-----------------------------------------------------------------------------
    Private Sub GP_SetUpSheet1(ByRef objExcel As Excel.Application, _
                               ByRef objSH1 As Excel.Worksheet)

        ' Records that can span several lines (word wrap, or previous/next context joined by line
        ' feeds) get wrapped, top-aligned cells; otherwise cells are centred vertically.
        Dim shtVAlign As Short = Excel.Constants.xlCenter
        Dim blnTextWrap As Boolean = False
        If g_blnCellWordWrap Or g_blnPrevNext Then
            shtVAlign = Excel.Constants.xlTop
            blnTextWrap = True
        End If

        ' Activation comes first because the AutoFilter, the A2 selection and FreezePanes below
        ' act on the active sheet and window; the row count read next sizes GP_BatchMainProc's
        ' tables.
        With objSH1
            .Activate()

            '行数取得
            g_intExcelRowCount = .Rows.Count

            .Cells.WrapText = blnTextWrap
            With .Cells.Font
                .Name = "ＭＳ ゴシック"
                .FontStyle = "標準"
                .Size = 9
            End With

            'A列
            With .Columns("$A")
                ' Column A holds the =ROW()-1 sequence number and B to H the seven fields of
                ' g_typSheet1; text columns use the "@" format so names are not read as numbers or
                ' dates.
                .ColumnWidth = 3.2
                .NumberFormatLocal = "0"
                .HorizontalAlignment = Excel.Constants.xlRight
                .VerticalAlignment = shtVAlign
            End With

            'B列
            With .Columns("$B")
                .ColumnWidth = 30
                .NumberFormatLocal = "@"
                .HorizontalAlignment = Excel.Constants.xlLeft
                .VerticalAlignment = shtVAlign
            End With

            'C列
            With .Columns("$C")
                .ColumnWidth = 30
                .NumberFormatLocal = "@"
                .HorizontalAlignment = Excel.Constants.xlLeft
                .VerticalAlignment = shtVAlign
            End With

            'D列
            With .Columns("$D")
                .ColumnWidth = 18
                .NumberFormatLocal = "@"
                .HorizontalAlignment = Excel.Constants.xlLeft
                .VerticalAlignment = shtVAlign
            End With

            'E列
            With .Columns("$E")
                .ColumnWidth = 5
                .NumberFormatLocal = "#,##0;[赤]-#,##0"
                .HorizontalAlignment = Excel.Constants.xlRight
                .VerticalAlignment = shtVAlign
            End With

            'F列
            With .Columns("$F")
                .ColumnWidth = 20
                .NumberFormatLocal = "@"
                .HorizontalAlignment = Excel.Constants.xlLeft
                .VerticalAlignment = shtVAlign
            End With

            'G列
            With .Columns("$G")
                .ColumnWidth = 6.75
                .NumberFormatLocal = "@"
                .HorizontalAlignment = Excel.Constants.xlLeft
                .VerticalAlignment = shtVAlign
            End With

            'H列
            With .Columns("$H")
                ' The content column is narrower when word wrap is on, since its text wraps
                ' instead of running across.
                If g_blnCellWordWrap Then
                    .ColumnWidth = 50
                Else
                    .ColumnWidth = 86
                End If
                .NumberFormatLocal = "G/標準"
                .HorizontalAlignment = Excel.Constants.xlLeft
                .VerticalAlignment = shtVAlign
            End With

            'ヘッダー行
            .Range("$A$1").Value = "№"
            .Range("$B$1").Value = "サブフォルダ名"
            .Range("$C$1").Value = "ファイル名"
            .Range("$D$1").Value = "モジュール名"
            .Range("$E$1").Value = "行"
            .Range("$F$1").Value = "プロシージャ名"
            .Range("$G$1").Value = "スコープ"
            .Range("$H$1").Value = "内容"

            Dim objHead1 As Excel.Range = .Range("$A$1:$H$1")
            With objHead1
                .NumberFormatLocal = "@"
                .HorizontalAlignment = Excel.Constants.xlCenter
                .VerticalAlignment = Excel.Constants.xlCenter

                With .Font
                    .Name = "ＭＳ Ｐゴシック"
                    .FontStyle = "標準"
                    .Size = 9
                    .ColorIndex = 2         '白
                End With

                With .Borders(Excel.XlBordersIndex.xlEdgeBottom)
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlThin
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With

                With .Borders(Excel.XlBordersIndex.xlInsideVertical)
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlHairline
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With

                With .Interior
                    .ColorIndex = 23
                    .Pattern = Excel.Constants.xlSolid
                    .PatternColorIndex = Excel.Constants.xlAutomatic
                End With

                'オートフィルタ未設定の場合には設定する
                Try
                    ' AutoFilter is called only when the sheet has none, because calling it with
                    ' no arguments on a filtered sheet turns the filter off; failures are ignored.
                    If objSH1.AutoFilterMode = False Then
                        objHead1.Select()
                        objExcel.Selection.AutoFilter()

                    End If
                Catch ex As Exception
                End Try
            End With    'objHead1

            'エクセルバージョン別処理：
            ' 条件付き書式
            If g_intExcelVersion > 11 Then
                GP_SetFormatConditions1(objSH1)
            End If

            If blnTextWrap Then

                '行幅自動調整
                .Rows.AutoFit()
            End If


            ' Freezing with A2 selected keeps the header row in view while scrolling.
            .Range("A2").Select()
            objExcel.ActiveWindow.FreezePanes = True

            'シート名設定
            .Name = "検索結果一覧"

            'ページ設定
            GP_SetPageSetup1(objExcel, objSH1)

        End With

    End Sub

    '=============================================================================
    '   名称：シートセットアップ１　条件付き書式
    '-----------------------------------------------------------------------------
    '   処理内容：
    '-----------------------------------------------------------------------------
    Private Sub GP_SetFormatConditions1(ByRef objSH1 As Excel.Worksheet)

        ' Existing rules are removed first so a reused workbook does not gather duplicate rules.
        With objSH1

            '条件付き書式の設定
            .Cells.FormatConditions.Delete()

            'A～B列
            If g_blnSeparateModule Then
                ' In separate-module mode B:C get a thin top border where subfolder or file
                ' differs from the row above, and D:H also where the module differs; ROW()>2
                ' leaves out the first data row, which would otherwise be compared with the
                ' header.
                With .Columns("$B:$C").FormatConditions
                    .Add(Type:=Excel.XlFormatConditionType.xlExpression, _
                        Formula1:="=AND(ROW()>2,OR(RC2<>R[-1]C2,RC3<>R[-1]C3))")
                    With .Item(.Count).Borders(Excel.Constants.xlTop)
                        .LineStyle = Excel.XlLineStyle.xlContinuous
                        .TintAndShade = 0
                        .Weight = Excel.XlBorderWeight.xlThin
                    End With
                    .Item(.Count).StopIfTrue = False
                End With

                With .Columns("$D:$H").FormatConditions
                    .Add(Type:=Excel.XlFormatConditionType.xlExpression, _
                        Formula1:="=AND(ROW()>2,OR(RC2<>R[-1]C2,RC3<>R[-1]C3,RC4<>R[-1]C4))")
                    With .Item(.Count).Borders(Excel.Constants.xlTop)
                        .LineStyle = Excel.XlLineStyle.xlContinuous
                        .TintAndShade = 0
                        .Weight = Excel.XlBorderWeight.xlThin
                    End With
                    .Item(.Count).StopIfTrue = False
                End With

            Else
                ' Otherwise one border rule spans B:H and marks only changes of subfolder or file.
                With .Columns("$B:$H").FormatConditions
                    .Add(Type:=Excel.XlFormatConditionType.xlExpression, _
                        Formula1:="=AND(ROW()>2,OR(RC2<>R[-1]C2,RC3<>R[-1]C3))")
                    With .Item(.Count).Borders(Excel.Constants.xlTop)
                        .LineStyle = Excel.XlLineStyle.xlContinuous
                        .TintAndShade = 0
                        .Weight = Excel.XlBorderWeight.xlThin
                    End With
                    .Item(.Count).StopIfTrue = False
                End With

            End If

            'C列のフォント
            With .Columns("$B:$C").FormatConditions
                ' Where subfolder and file equal the row above and the file name is not blank, B:C
                ' get theme colour 1 for text and a hairline top border in that colour.
                .Add(Type:=Excel.XlFormatConditionType.xlExpression, _
                    Formula1:="=AND(ROW()>2,RC3<>"""",RC2=R[-1]C2,RC3=R[-1]C3)")
                With .Item(.Count).Font
                    .ThemeColor = 1
                    .TintAndShade = 0
                End With
                With .Item(.Count).Borders(Excel.Constants.xlTop)
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .ThemeColor = 1
                    .TintAndShade = 0
                    .Weight = Excel.XlBorderWeight.xlHairline
                End With
                .Item(.Count).StopIfTrue = False

            End With

            'H列のフォント
            With .Columns("$H").FormatConditions
                ' Records starting with an apostrophe get one font colour and records starting
                ' with ※ bold text in another; StopIfTrue False lets the border rules still apply
                ' to those cells.
                .Add(Type:=Excel.XlFormatConditionType.xlExpression, _
                    Formula1:="=AND(RC<>"""",LEFT(RC,1)=""'"")")
                With .Item(.Count).Font
                    .Color = -16744448
                    .TintAndShade = 0
                End With
                .Item(.Count).StopIfTrue = False

                .Add(Type:=Excel.XlFormatConditionType.xlExpression, _
                    Formula1:="=AND(RC<>"""",LEFT(RC,1)=""※"")")
                With .Item(.Count).Font
                    .Bold = True
                    .Italic = False
                    .Color = -16776961
                    .TintAndShade = 0
                End With
                .Item(.Count).StopIfTrue = False
            End With
        End With

    End Sub


    '=============================================================================
    '   名称：シートセットアップ１　ページ設定
    '-----------------------------------------------------------------------------
    '   処理内容：
    '-----------------------------------------------------------------------------
    Private Sub GP_SetPageSetup1(ByRef objExcel As Excel.Application, _
                                 ByRef objSH1 As Excel.Worksheet)

        With objSH1

            ' Page-setup failures are ignored so preparing the sheet continues.
            Try
                With .PageSetup
                    ' Row 1 repeats on every printed page and printing covers columns A to H; &P /
                    ' &N in the centre footer print page number and page total.
                    .PrintTitleRows = "$1:$1"
                    .PrintTitleColumns = ""
                    .PrintArea = "$A:$H"

                    .CenterHeader = "&""ＭＳ Ｐゴシック""&B&11 ExcelVBAキーワード使用一覧"
                    .CenterFooter = "&""ＭＳ ゴシック""&9 - &P / &N -"
                    .RightFooter = ""
                    .LeftMargin = objExcel.InchesToPoints(0.2)
                    .RightMargin = objExcel.InchesToPoints(0.2)
                    .TopMargin = objExcel.InchesToPoints(0.68)
                    .BottomMargin = objExcel.InchesToPoints(0.35)
                    .HeaderMargin = objExcel.InchesToPoints(0.48)
                    .FooterMargin = objExcel.InchesToPoints(0.22)
                    .PrintHeadings = False
                    .PrintGridlines = True
                    .CenterHorizontally = True
                    .CenterVertically = False
                    .Orientation = Excel.XlPageOrientation.xlLandscape
                    .Draft = False
                    .PaperSize = Excel.XlPaperSize.xlPaperA4
                    .FirstPageNumber = Excel.Constants.xlAutomatic

                    ' With word wrap the sheet prints at 100%; otherwise Zoom False with
                    ' FitToPagesWide 1 and FitToPagesTall False scales it to one page wide and as
                    ' many pages tall as needed.
                    If g_blnCellWordWrap Then
                        .Zoom = 100
                    Else
                        .Zoom = False
                        .FitToPagesWide = 1
                        .FitToPagesTall = False
                    End If

                End With
            Catch ex As Exception
            End Try
        End With
    End Sub

    '=====================================================================
    '  処理日付：2016/03/10
    '  処理内容：シートセットアップ２
    '=====================================================================
    Private Sub GP_SetUpSheet2(ByRef objExcel As Excel.Application, _
                               ByRef objSH2 As Excel.Worksheet)

        With objSH2
            ' Same steps as GP_SetUpSheet1 for the five summary fields, without wrap handling or
            ' reading the row count.
            .Activate()

            With .Cells.Font
                .Name = "ＭＳ ゴシック"
                .FontStyle = "標準"
                .Size = 9
            End With

            'A列
            With .Columns("$A")
                .ColumnWidth = 4.5
                .NumberFormatLocal = "0"
                .HorizontalAlignment = Excel.Constants.xlRight
                .VerticalAlignment = Excel.Constants.xlCenter
            End With

            'B列
            With .Columns("$B")
                .ColumnWidth = 30
                .NumberFormatLocal = "@"
                .HorizontalAlignment = Excel.Constants.xlLeft
                .VerticalAlignment = Excel.Constants.xlCenter
            End With

            'C列
            With .Columns("$C")
                .ColumnWidth = 30
                .NumberFormatLocal = "@"
                .HorizontalAlignment = Excel.Constants.xlLeft
                .VerticalAlignment = Excel.Constants.xlCenter
            End With

            'D列
            With .Columns("$D")
                .ColumnWidth = 18
                .NumberFormatLocal = "@"
                .HorizontalAlignment = Excel.Constants.xlLeft
                .VerticalAlignment = Excel.Constants.xlCenter
            End With

            'E列
            With .Columns("$E")
                .ColumnWidth = 6
                .NumberFormatLocal = "#,##0;[赤]-#,##0"
                .HorizontalAlignment = Excel.Constants.xlRight
                .VerticalAlignment = Excel.Constants.xlCenter
            End With

            'F列
            With .Columns("$F")
                .ColumnWidth = 17.13
                .NumberFormatLocal = "@"
                .HorizontalAlignment = Excel.Constants.xlLeft
                .VerticalAlignment = Excel.Constants.xlCenter
            End With

            'ヘッダー行
            .Range("$A$1").Value = "№"
            .Range("$B$1").Value = "サブフォルダ名"
            .Range("$C$1").Value = "ファイル名"
            .Range("$D$1").Value = "モジュール名"
            ' E holds HitCount and F the Comment, which carries the error text for files or
            ' projects that could not be read.
            .Range("$E$1").Value = "件数"
            .Range("$F$1").Value = "備考"

            Dim objHead1 As Excel.Range = .Range("$A$1:$F$1")
            With objHead1
                .NumberFormatLocal = "@"
                .HorizontalAlignment = Excel.Constants.xlCenter
                .VerticalAlignment = Excel.Constants.xlCenter

                With .Font
                    .Name = "ＭＳ Ｐゴシック"
                    .FontStyle = "標準"
                    .Size = 9
                    .ColorIndex = 2         '白
                End With

                With .Borders(Excel.XlBordersIndex.xlEdgeBottom)
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlThin
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With

                With .Borders(Excel.XlBordersIndex.xlInsideVertical)
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlHairline
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With

                With .Interior
                    .ColorIndex = 23
                    .Pattern = Excel.Constants.xlSolid
                    .PatternColorIndex = Excel.Constants.xlAutomatic
                End With

                'オートフィルタ未設定の場合には設定する
                Try
                    If objSH2.AutoFilterMode = False Then
                        objHead1.Select()
                        objExcel.Selection.AutoFilter()

                    End If
                Catch ex As Exception
                End Try

            End With    'objHead1

            'エクセルバージョン別処理：
            ' 条件付き書式
            If g_intExcelVersion > 11 Then
                GP_SetFormatConditions2(objSH2)
            End If

            .Range("A2").Select()
            objExcel.ActiveWindow.FreezePanes = True

            'シート名設定
            .Name = "モジュール別状態"

            'ページ設定
            GP_SetPageSetup2(objExcel, objSH2)

        End With

    End Sub

    '=============================================================================
    '   名称：シートセットアップ２　条件付き書式
    '-----------------------------------------------------------------------------
    '   処理内容：
    '-----------------------------------------------------------------------------
    Private Sub GP_SetFormatConditions2(ByRef objSH2 As Excel.Worksheet)

        With objSH2

            '条件付き書式の設定
            .Cells.FormatConditions.Delete()

            'A～B列
            If g_blnSeparateModule Then
                ' Same border rules as the first sheet, limited to columns B to F; this sheet has
                ' no content-column colour rule.
                With .Columns("$B:$C").FormatConditions
                    .Add(Type:=Excel.XlFormatConditionType.xlExpression, _
                        Formula1:="=AND(ROW()>2,OR(RC2<>R[-1]C2,RC3<>R[-1]C3))")
                    With .Item(.Count).Borders(Excel.Constants.xlTop)
                        .LineStyle = Excel.XlLineStyle.xlContinuous
                        .TintAndShade = 0
                        .Weight = Excel.XlBorderWeight.xlThin
                    End With
                    .Item(.Count).StopIfTrue = False
                End With

                With .Columns("$D:$F").FormatConditions
                    .Add(Type:=Excel.XlFormatConditionType.xlExpression, _
                        Formula1:="=AND(ROW()>2,OR(RC2<>R[-1]C2,RC3<>R[-1]C3,RC4<>R[-1]C4))")
                    With .Item(.Count).Borders(Excel.Constants.xlTop)
                        .LineStyle = Excel.XlLineStyle.xlContinuous
                        .TintAndShade = 0
                        .Weight = Excel.XlBorderWeight.xlThin
                    End With
                    .Item(.Count).StopIfTrue = False
                End With

            Else
                With .Columns("$B:$F").FormatConditions
                    .Add(Type:=Excel.XlFormatConditionType.xlExpression, _
                        Formula1:="=AND(ROW()>2,OR(RC2<>R[-1]C2,RC3<>R[-1]C3))")
                    With .Item(.Count).Borders(Excel.Constants.xlTop)
                        .LineStyle = Excel.XlLineStyle.xlContinuous
                        .TintAndShade = 0
                        .Weight = Excel.XlBorderWeight.xlThin
                    End With
                    .Item(.Count).StopIfTrue = False
                End With

            End If

            'C列のフォント
            With .Columns("$B:$C").FormatConditions
                .Add(Type:=Excel.XlFormatConditionType.xlExpression, _
                    Formula1:="=AND(ROW()>2,RC3<>"""",RC2=R[-1]C2,RC3=R[-1]C3)")
                With .Item(.Count).Font
                    .ThemeColor = 1
                    .TintAndShade = 0
                End With
                With .Item(.Count).Borders(Excel.Constants.xlTop)
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .ThemeColor = 1
                    .TintAndShade = 0
                    .Weight = Excel.XlBorderWeight.xlHairline
                End With
                .Item(.Count).StopIfTrue = False
            End With

        End With

    End Sub

    '=============================================================================
    '   名称：シートセットアップ２　ページ設定
    '-----------------------------------------------------------------------------
    '   処理内容：
    '-----------------------------------------------------------------------------
    Private Sub GP_SetPageSetup2(ByRef objExcel As Excel.Application, _
                                 ByRef objSH2 As Excel.Worksheet)

        With objSH2

            Try
                With .PageSetup
                    .PrintTitleRows = "$1:$1"
                    .PrintTitleColumns = ""
                    .PrintArea = "$A:$F"

                    .CenterHeader = "&""ＭＳ Ｐゴシック""&B&11 ExcelVBAキーワード一覧(管理シート)"
                    .CenterFooter = "&""ＭＳ ゴシック""&9 - &P / &N -"
                    .RightFooter = ""
                    .LeftMargin = objExcel.InchesToPoints(0.7)
                    .RightMargin = objExcel.InchesToPoints(0.5)
                    .TopMargin = objExcel.InchesToPoints(0.72)
                    .BottomMargin = objExcel.InchesToPoints(0.35)
                    .HeaderMargin = objExcel.InchesToPoints(0.46)
                    .FooterMargin = objExcel.InchesToPoints(0.24)
                    .PrintHeadings = False
                    .PrintGridlines = True
                    .CenterHorizontally = True
                    .CenterVertically = False
                    ' Portrait with wider side margins, and always fitted to one page wide.
                    .Orientation = Excel.XlPageOrientation.xlPortrait
                    .Draft = False
                    .PaperSize = Excel.XlPaperSize.xlPaperA4
                    .FirstPageNumber = Excel.Constants.xlAutomatic
                    .Zoom = False
                    .FitToPagesWide = 1
                    .FitToPagesTall = False
                End With
            Catch ex As Exception
            End Try
        End With

    End Sub

    '-----------------------------------------------------------------------------
    '   名称：結果テーブル　情報格納処理  シート１（手続き）
    '-----------------------------------------------------------------------------
    Private Sub GP_AddSheet1Member(ByVal objFileInfo As System.IO.FileInfo, _
                             ByVal strModulename As String, _
                             ByVal intRow As Integer, _
                             ByVal strProcedure As String, _
                             ByVal strScope As String, _
                             ByVal strRecText As String, _
                             ByRef tblSheet1() As g_typSheet1)

        ' Grows the array by one slot with ReDim Preserve, so cntRec, the old Length, is the index
        ' of the new element.
        Dim cntRec As Integer = tblSheet1.Length

        ReDim Preserve tblSheet1(cntRec)
        With tblSheet1(cntRec)
            ' The relative folder is the directory with the root and one separator cut off, e.g.
            ' root C:\work and folder C:\work\a\b give a\b; files in the root keep SubFolder
            ' unset. DirectoryName must begin with the root exactly as given.
            If objFileInfo.DirectoryName <> g_strRootPathname Then
                .SubFolder = objFileInfo.DirectoryName.Substring(g_strRootPathname.Length + 1)
            End If

            .Filename = objFileInfo.Name
            .ModuleName = strModulename
            .Row = intRow
            .Procedure = strProcedure
            .Scope = strScope

            '2016/04/16 文字数がMAXをオーバーしていたら切り捨て
            ' 910文字以下なら、そのまま。
            ' 超える場合は、先頭から906文字取得し、末尾に「....」を追加

            If strRecText.Length > g_cnsCellMaxChars Then
                ' E.g. a 1,000-character record is stored as its first 906 characters plus "....",
                ' 910 in all.
                .RecText = strRecText.Substring(0, 906) & "...."
            Else
                .RecText = strRecText
            End If
        End With
    End Sub

    '-----------------------------------------------------------------------------
    '   名称：結果テーブル　情報格納処理  シート２（状態）
    '-----------------------------------------------------------------------------
    Private Sub GP_AddSheet2Member(ByVal objFileInfo As System.IO.FileInfo, _
                             ByVal strModulename As String, _
                             ByVal intHitCount As Integer, _
                             ByVal strComment As String, _
                             ByRef tblSheet2() As g_typSheet2)

        ' Same append and relative-folder rules as GP_AddSheet1Member; an empty module name with a
        ' comment marks a file that failed before any module was reached.
        Dim cntRec As Integer = tblSheet2.Length

        ReDim Preserve tblSheet2(cntRec)
        With tblSheet2(cntRec)
            If objFileInfo.DirectoryName <> g_strRootPathname Then
                .SubFolder = objFileInfo.DirectoryName.Substring(g_strRootPathname.Length + 1)
            End If

            .Filename = objFileInfo.Name
            .ModuleName = strModulename
            .HitCount = intHitCount
            .Comment = strComment
        End With

    End Sub

    '-----------------------------------------------------------------------------
    '   名称：Workbookオープン
    '-----------------------------------------------------------------------------
    '   引数：objExcel (I)Application
    '         objWbk   (O)Workbook
    '-----------------------------------------------------------------------------
    Private Function FP_OpenWorkbook(ByRef objExcel As Excel.Application, _
                                     ByRef objWbk As Excel.Workbook, _
                                     ByVal strFilename As String, _
                                     ByRef strMSG As String) As Integer

        Dim intRtn As Integer = 0
        Dim objWbks As Excel.Workbooks = Nothing

        Try
            ' Reading Workbooks is the first call into Excel for this file; failing here shows the
            ' message at once and returns 99, which ends the whole run.
            objWbks = objExcel.Workbooks
        Catch ex As Exception
            strMSG = "Excelワークブックが開けませんでした。" & vbCrLf & _
                    ex.Message & vbCrLf & vbCrLf & _
                    "※セル内編集中、マクロ実行中の場合は状態解除後に再実行して下さい。"

            MessageBox2.DialogShow(Me, strMSG, _
                                   "ExcelVBAキーワード使用一覧", _
                                   MessageBoxButtons.OK, MessageBoxIcon.Error, _
                                   MessageBoxDefaultButton.Button1)

            Return 99
        End Try

        Try
            ' Opened with UpdateLinks 0 and ReadOnly True, so external links are not refreshed and
            ' the file is never written.
            objWbk = objWbks.Open(strFilename, 0, True)
            intRtn = 1

        Catch ex As Exception

            '再スローは不要
            strMSG = ex.Message
            ' A file-level failure returns 9 with the message in strMSG; FP_FileProc records it
            ' and moves to the next file.
            intRtn = 9

        Finally
            '終了処理
            GP_ReleaseComObject(objWbks)
        End Try

        Return intRtn

    End Function

    '-----------------------------------------------------------------------------
    '   名称：コメント判定
    '-----------------------------------------------------------------------------
    Private Function FP_IsComment(ByVal strRecU As String) As Boolean

        ' The argument is already trimmed and upper-cased. Empty records count as comments, and
        ' REM counts only alone or followed by a space, so REMARK = 1 is code.
        Return strRecU.Length = 0 OrElse _
                strRecU.StartsWith("'") OrElse _
                strRecU = "REM" OrElse _
                strRecU.StartsWith("REM ")

    End Function


    '-----------------------------------------------------------------------------
    '   名称：レコード行継続判定
    '-----------------------------------------------------------------------------
    Private Function FP_CheckRowContinue(ByVal strRec As String) As Boolean

        ' Only a space followed by an underscore at the very end counts, as in VBA line
        ' continuation; a name ending in an underscore does not.
        Return strRec.EndsWith(" _")

    End Function


    '-----------------------------------------------------------------------------
    '   名称：コメント開始位置 取得
    '-----------------------------------------------------------------------------
    Private Function FP_GetStartComment(ByVal strRec As String) As Integer

        ' g_cnsNoComment means no comment. It is larger than any real position, so
        ' GP_CheckProcedure accepts keywords anywhere on the line.
        Dim intStart As Integer = g_cnsNoComment
        Dim ii As Integer = 0
        Dim intEnd As Integer = strRec.Length
        Dim blnStart As Boolean = False

        ' Scans left to right and toggles the in-string flag at each double quote; a doubled quote
        ' inside a string toggles twice and leaves it as it was. E.g. x = "it's" ' note returns
        ' 11, the second apostrophe.
        Do While ii < intEnd
            Select Case strRec.Substring(ii, 1)
                Case """"
                    '文字列リテラルの内外を切り替える
                    blnStart = Not blnStart
                Case "'"
                    '文字列リテラル外ならコメント開始位置とする
                    If blnStart = False Then
                        intStart = ii
                        Exit Do
                    End If
                Case Else
            End Select
            ii += 1
        Loop

        Return intStart

    End Function

    '-----------------------------------------------------------------------------
    '   名称：プロシージャ開始行判定
    '-----------------------------------------------------------------------------
    '   引数：strRec    (I)行処理の場合編集前レコード内容
    '         strRecU   (I)行処理中レコード内容（空白除却・大文字化済）
    '-----------------------------------------------------------------------------
    Private Sub GP_CheckProcedure(ByVal strRec As String, _
                                  ByVal strRecU As String, _
                                  ByVal lngPosComment As Long, _
                                  ByRef strProcedure As String, _
                                  ByRef strScope As String)

        ' Sub, then Function, then Property is tried, and the first hit sets both outputs and
        ' exits; a line matching none leaves them unchanged, so the current procedure carries on.
        ' Sub and Function lines containing " DECLARE " are not taken as procedure starts.
        Dim intPos As Integer = strRecU.IndexOf(" SUB ")

        If strRecU.StartsWith("SUB ") Then
            Dim strWk As String = strRec.Substring(4)
            Dim intPos0 As Integer = strWk.IndexOf("(")

            ' A line starting with Sub has no scope word; the name is the text after the keyword
            ' up to the opening parenthesis.
            strProcedure = strWk.Substring(0, intPos0).Trim()
            strScope = "(無)"
            Exit Sub

        ElseIf 0 <= intPos AndAlso _
            intPos < lngPosComment AndAlso _
            strRecU.IndexOf(" DECLARE ") < 0 Then

            'ここにきた：intPos    は SUB キーワード位置
            If intPos >= 4 Then
                ' " SUB " preceded by "EXIT " is an Exit Sub inside a body, e.g. IF A THEN EXIT
                ' SUB ELSE B = 1, and leaves the current procedure as it is.
                Dim p As Integer = intPos - 4
                'EXIT SUBならば、エントリーポイントではないので処理なし
                If strRecU.Substring(p, 5) = "EXIT " Then
                    Exit Sub
                End If
            End If

            ' Scope is everything before the keyword, e.g. "Private Sub Foo(ByVal a)": intPos 7,
            ' scope "Private", and the text from index 11 up to "(" trimmed gives "Foo".
            strScope = strRec.Substring(0, intPos).Trim()

            Dim strWk As String = strRec.Substring(intPos + 4)
            Dim intPos0 As Integer = strWk.IndexOf("(")

            strProcedure = strWk.Substring(0, intPos0).Trim()
            Exit Sub
        End If

        intPos = strRecU.IndexOf(" FUNCTION ")

        If strRecU.StartsWith("FUNCTION ") Then
            Dim strWk As String = strRec.Substring(9)
            Dim intPos0 As Integer = strWk.IndexOf("(")

            strProcedure = strWk.Substring(0, intPos0).Trim()
            strScope = "(無)"
            Exit Sub

        ElseIf 0 <= intPos AndAlso _
            intPos < lngPosComment AndAlso _
            strRecU.IndexOf(" DECLARE ") < 0 Then

            'ここにきた：intPos    は FUNCTION キーワード位置
            If intPos >= 4 Then
                Dim p As Integer = intPos - 4
                'EXIT FUNCTIONならば、エントリーポイントではないので処理なし
                If strRecU.Substring(p, 5) = "EXIT " Then
                    Exit Sub
                End If
            End If

            strScope = strRec.Substring(0, intPos).Trim()

            ' Index intPos + 9 is the space after FUNCTION, e.g. "Public Function Calc(x) As Long"
            ' gives intPos 6, scope "Public" and name "Calc".
            Dim strWk As String = strRec.Substring(intPos + 9)
            Dim intPos0 As Integer = strWk.IndexOf("(")

            strProcedure = strWk.Substring(0, intPos0).Trim()
            Exit Sub
        End If

        intPos = strRecU.IndexOf(" PROPERTY ")

        If strRecU.StartsWith("PROPERTY ") Then
            Dim strWk As String = strRec.Substring(9)
            Dim intPos0 As Integer = strWk.IndexOf("(")

            strProcedure = strWk.Substring(0, intPos0).Trim()
            strScope = "(無)"
            Exit Sub

        ElseIf 0 <= intPos AndAlso intPos < lngPosComment Then

            'ここにきた：intPos    は PROPERTY キーワード位置
            If intPos >= 4 Then
                Dim p As Integer = intPos - 4
                'EXIT PROPERTYならば、エントリーポイントではないので処理なし
                If strRecU.Substring(p, 5) = "EXIT " Then
                    Exit Sub
                End If
            End If

            strScope = strRec.Substring(0, intPos).Trim()

            ' The text after PROPERTY keeps the accessor word, e.g. "Public Property Get Name() As
            ' String" gives scope "Public" and procedure "Get Name".
            Dim strWk As String = strRec.Substring(intPos + 9)
            Dim intPos0 As Integer = strWk.IndexOf("(")

            strProcedure = strWk.Substring(0, intPos0).Trim()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' The write-only properties are set by the caller before the form is shown; each stores its
    ''' value in the field the batch run reads.
    ''' </summary>
    Friend WriteOnly Property prpSystemTitle() As String
        Set(ByVal strProp As String)
            g_strSystemTitle = strProp
        End Set
    End Property

    ''' <summary>
    ''' Used as given both for the folder walk and for cutting relative folders from each file's
    ''' directory, so it must match the start of those directory names exactly.
    ''' </summary>
    Friend WriteOnly Property prpRootPathname() As String
        Set(ByVal strProp As String)
            g_strRootPathname = strProp
        End Set
    End Property

    ''' <summary>
    ''' Stores the keyword array and its upper bound; an empty array gives -1, so the keyword loops
    ''' never run.
    ''' </summary>
    Friend WriteOnly Property prpKeyword() As String()
        Set(ByVal tblProp() As String)
            g_tblKeyword = tblProp
            g_tblKeywordMAX = g_tblKeyword.GetUpperBound(0)
        End Set
    End Property

    ''' <summary>
    ''' Printed in both sheets' page footer only; searching uses prpKeyword.
    ''' </summary>
    Friend WriteOnly Property prpDispKeyword() As String
        Set(ByVal strProp As String)
            g_strDispKeyword = strProp
        End Set
    End Property

    ''' <summary>
    ''' When True, records whose first physical line is blank or a comment are neither counted nor
    ''' searched, and they start no procedure.
    ''' </summary>
    Friend WriteOnly Property prpOmitComment() As Boolean
        Set(ByVal blnProp As Boolean)
            g_blnOmitComment = blnProp
        End Set
    End Property

    Friend WriteOnly Property prpCase() As Boolean
        Set(ByVal blnProp As Boolean)
            g_blnCase = blnProp
        End Set
    End Property

    ''' <summary>
    ''' When True each keyword is a regular-expression pattern tested with Regex.IsMatch.
    ''' </summary>
    Friend WriteOnly Property prpRegex() As Boolean
        Set(ByVal blnProp As Boolean)
            g_blnRegex = blnProp
        End Set
    End Property

    ''' <summary>
    ''' Adds the surrounding lines to each stored record and turns on wrapped cells in the first
    ''' sheet.
    ''' </summary>
    Friend WriteOnly Property prpPrevNext() As Boolean
        Set(ByVal blnProp As Boolean)
            g_blnPrevNext = blnProp
        End Set
    End Property

    ''' <summary>
    ''' Adds the module-change border rule to the conditional formats of both sheets.
    ''' </summary>
    Friend WriteOnly Property prpSeparateModule() As Boolean
        Set(ByVal blnProp As Boolean)
            g_blnSeparateModule = blnProp
        End Set
    End Property

    Friend WriteOnly Property prpAndCase() As Boolean
        Set(ByVal blnProp As Boolean)
            g_blnAndCase = blnProp
        End Set
    End Property

    ''' <summary>
    ''' The five extension switches are read by FP_FolderProc; a file is listed only when its
    ''' extension's switch is True, and all start False.
    ''' </summary>
    Friend WriteOnly Property prpExtXls() As Boolean
        Set(ByVal blnProp As Boolean)
            g_blnExtXls = blnProp
        End Set
    End Property

    Friend WriteOnly Property prpExtXla() As Boolean
        Set(ByVal blnProp As Boolean)
            g_blnExtXla = blnProp
        End Set
    End Property

    Friend WriteOnly Property prpExtXlsm() As Boolean
        Set(ByVal blnProp As Boolean)
            g_blnExtXlsm = blnProp
        End Set
    End Property

    Friend WriteOnly Property prpExtXlam() As Boolean
        Set(ByVal blnProp As Boolean)
            g_blnExtXlam = blnProp
        End Set
    End Property

    Friend WriteOnly Property prpExtXlsb() As Boolean
        Set(ByVal blnProp As Boolean)
            g_blnExtXlsb = blnProp
        End Set
    End Property

    ''' <summary>
    ''' Passed to FP_GetWorkbook when Excel is obtained.
    ''' </summary>
    Friend WriteOnly Property prpNewInstance() As Boolean
        Set(ByVal blnProp As Boolean)
            g_blnNewInstance = blnProp
        End Set
    End Property

    '2016/04/21
    Friend WriteOnly Property prpCellWordWrap() As Boolean
        Set(ByVal blnProp As Boolean)
            ' Selects narrower wrapped content columns, top alignment and printing at 100% instead
            ' of fit-to-width.
            g_blnCellWordWrap = blnProp
        End Set
    End Property

    ''' <summary>
    ''' Read after the form closes: 0 for a run that stopped early, 1 for a complete result, 2 when
    ''' the first sheet reached its row limit.
    ''' </summary>
    Friend ReadOnly Property prpReturnValue() As Integer
        Get
            prpReturnValue = g_intReturnValue
        End Get
    End Property

End Class
