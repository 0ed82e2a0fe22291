' Wraps Excel automation through COM interop: it checks that Excel is registered, attaches to or
' starts an Excel instance, opens or creates a workbook and fetches sheets, then closes the book
' and either quits Excel or hands it back to the user. Callers go from FP_GetWorkbook to
' FP_GetWorksheet, bracket the bulk work with GP_ExcelStopScreenUpdate and
' GP_ExcelStartScreenUpdate, and finish with GP_SuspendExcelProc. Failures are reported through
' the shared g_strFatalErrMSG. Every COM reference is dropped through GP_ReleaseComObject, so the
' Excel process is not held alive by stray references.
Option Explicit On

Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Module modAboutExcel2
    '
    '   Office関連操作モジュール
    '
    'Excel固定値
    '注意：必要とされる定数だけ利用します
    'ps: MS提供のOTM作成時に生成される一部の定数のみです。
    Friend Const g_cnsExcelApplication As String = "Excel.Application"

    'xlCalculationValue
    Friend Const xlCalculationAutomatic As Short = -4105
    Friend Const xlCalculationManual As Short = -4135
    '
    'Excel他取り敢えず全部定数
    Friend Const xlSheetVisible As Short = -1
    ''' <summary>
    ''' These are Short copies of Excel enumeration values used instead of the interop enums. Some
    ''' values are shared: xlCenter and xlHAlignCenter are both -4108, and xlAutomatic and
    ''' xlCalculationAutomatic are both -4105.
    ''' </summary>
    Friend Const xlSheetHidden As Short = 0
    Friend Const xlSheetVeryHidden As Short = 2
    Friend Const xlPasteValues As Short = -4163
    Friend Const xlHAlignCenter As Short = -4108
    Friend Const xlSolid As Short = 1
    Friend Const xlInsideVertical As Short = 11
    Friend Const xlInsideHorizontal As Short = 12
    Friend Const xlContinuous As Short = 1
    Friend Const xlHairline As Short = 1
    Friend Const xlThin As Short = 2
    Friend Const xlMedium As Short = -4138
    Friend Const xlThick As Short = 4
    Friend Const xlDouble As Short = -4119
    Friend Const xlEdgeLeft As Short = 7
    Friend Const xlEdgeRight As Short = 10
    Friend Const xlEdgeTop As Short = 8
    Friend Const xlEdgeBottom As Short = 9
    Friend Const xlCenter As Short = -4108
    Friend Const xlRight As Short = -4152
    Friend Const xlLeft As Short = -4131
    Friend Const xlTop As Short = -4160
    Friend Const xlBottom As Short = -4107
    Friend Const xlCellTypeLastCell As Short = 11
    Friend Const xlCellTypeFormulas As Short = -4123
    Friend Const xlCellTypeVisible As Short = 12
    Friend Const xlUp As Short = -4162
    Friend Const xlDown As Short = -4121
    Friend Const xlToLeft As Short = -4159
    Friend Const xlToRight As Short = -4161
    Friend Const xlMaximized As Short = -4137
    Friend Const xlMinimized As Short = -4140
    Friend Const xlNormal As Short = -4143
    Friend Const xlAscending As Short = 1
    Friend Const xlDescending As Short = 2
    Friend Const xlYes As Short = 1
    Friend Const xlNo As Short = 2
    Friend Const xlTopToBottom As Short = 1
    Friend Const xlCodePage As Short = 2
    Friend Const xlSortTextAsNumbers As Short = 1
    Friend Const xlAutomatic As Short = -4105
    Friend Const xlPortrait As Short = 1
    Friend Const xlLandscape As Short = 2
    Friend Const xlExpression As Short = 2
    Friend Const xlA1 As Short = 1
    Friend Const xlR1C1 As Short = -4150
    Friend Const xlPaperA4 As Short = 9

    '***** 2000 *****
    Friend Const xlExcel8 As Short = 56
    Friend Const xlTemplate8 As Short = 17

    '***** 2007 *****
    Friend Const xlOpenXMLWorkbook As Short = 51
    Friend Const xlOpenXMLWorkbookMacroEnabled As Short = 52
    Friend Const xlOpenXMLTemplate As Short = 54
    Friend Const xlOpenXMLTemplateMacroEnabled As Short = 53

    Friend Const xlAddIn8 As Short = 18
    Friend Const xlOpenXMLAddIn As Short = 55
    Friend Const xlExcel12 As Short = 50

    Friend g_swPrintCancel As Boolean = False

    ''' <summary>
    ''' Cleared at the end of GP_SuspendExcelProc, which marks the Excel session as finished.
    ''' </summary>
    Friend g_swExcelDuringProc As Boolean = False
    Friend g_swExcelEnableEvents As Boolean = True

    ''' <summary>
    ''' The button captions come in a fixed order: start a new Excel, use the running Excel, cancel.
    ''' The second choice relies on FP_GetWorkbook starting a new instance when none is running, as
    ''' the guide text promises.
    ''' </summary>
    Friend ReadOnly g_tblExcelButtonText() As String = _
            {"新規にExcelを起動して出力", "開いているExcelに出力", "キャンセル"}
    Friend ReadOnly g_cnsExcelMessageGuide As String _
        = "新規にExcelを起動して出力するか、開いている(実行中)Excelに出力するかの指定です。" _
        & vbCrLf & "｢開いているExcelに出力｣を選択してもExcelが起動していない場合は新規に起動して出力されます。" _
        & vbCrLf & "※特に指定がない場合は｢新規にExcelを起動して出力｣を選択して下さい。" _
        & vbCrLf & "※出力処理中はExcelを操作しないで下さい。"

    '   インストールされているExcelの有無を確認する
    Friend Function FP_CheckExcelInstalled(ByRef OwnerWindow As Form, _
                              Optional ByVal blnDispFatalError As Boolean = True) As Boolean
        Dim objExcelTS As Type = Nothing
        ' Cleared first, so a caller that gets True reads an empty message rather than one left
        ' over from an earlier call.
        g_strFatalErrMSG = String.Empty
        Try
            ' GetTypeFromProgID returns Nothing, without throwing, when the ProgID is not
            ' registered. Both outcomes lead to the "not installed" branch. Only lookup exceptions
            ' reach the Catch.
            objExcelTS = Type.GetTypeFromProgID(g_cnsExcelApplication)
            If objExcelTS Is Nothing Then
                g_strFatalErrMSG = "Excelがインストールされていません。"
                If blnDispFatalError Then _
                          MessageBox2.DialogShow(OwnerWindow, g_strFatalErrMSG, OwnerWindow.Text, MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
                Return False
            End If
        Catch exExcel As Exception
            g_strFatalErrMSG = "Excel.Applicationの探索に失敗しました。"
            g_strFatalErrMSG &= vbCrLf & exExcel.Message
            If blnDispFatalError Then _
                      MessageBox2.DialogShow(OwnerWindow, g_strFatalErrMSG, OwnerWindow.Text, MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
            Return False
        End Try
        Return True
    End Function

    '   Excel Workbookオブジェクトを取得する
    '       objExcel    : IN-OUT
    '       objWBK      : ファイルをオープンしたオブジェクト(IN-OUT)
    '       strExcelFileName: ファイル名（フルパスで指定）
    '       intUpdateLinks  : 外部参照の処理
    '           省略可（省略すると0が指定される）。モード値は下記のとおりです：
    '        0以外 　Excelは外部参照を読み込み、更新された情報を取得します。
    '       　0    　Excelは外部参照を更新しません。
    '       省略した場合は、"UpdateLinks Application プロパティ"が参照され、
    '       "Microsoft Excel使用する"ダイアログボックスは表示されません。
    '       ただし、このプロパティが設定されていない場合はダイアログボックスが表示されます
    '       blnReadOnly : BOOLEAN変数でTrueの時読み取り専用でファイルをオープンする。
    '       blnNewInstance : BOOLEAN変数、TrueでかつExcelアプリケーションが存在している
    '           場合は新規インスタンスを起動し、Falseの時は既存のExcelアプリケーションを利用する
    Friend Function FP_GetWorkbook(ByRef OwnerWindow As Form,
                        strExcelFileName As String, ByRef objExcel As Excel.Application, _
                        Optional ByRef objWBK As Excel.Workbook = Nothing, _
                        Optional intUpdateLinks As Short = 0, _
                        Optional blnReadOnly As Boolean = True, _
                        Optional blnNewInstance As Boolean = False, _
                        Optional ByVal blnDispFatalError As Boolean = True, _
                        Optional ByVal blnEnableEvents As Boolean = True) As Boolean
        Dim swNewInstance As Boolean = False
        Dim objExcelTS As Type = Nothing
        Dim objBooks As Excel.Workbooks = Nothing
        ' Starts as False, so every Exit Function before the success points reports failure.
        FP_GetWorkbook = False
        g_strFatalErrMSG = String.Empty
        Try
            Try
                objExcelTS = Type.GetTypeFromProgID(g_cnsExcelApplication)
            Catch exProgID As NotImplementedException
                ' Mono has no unmanaged activation. CreateObject there makes the class whose ProgId
                ' attribute fits, and its type stands in for the registered one.
                objExcelTS = CreateObject(g_cnsExcelApplication).GetType()
            End Try
            If objExcelTS Is Nothing Then
                g_strFatalErrMSG = "Excelがインストールされていません。"
                If blnDispFatalError Then _
                         MessageBox2.DialogShow(OwnerWindow, g_strFatalErrMSG, OwnerWindow.Text, MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
                Exit Function
            End If
        Catch exExcel As Exception
            g_strFatalErrMSG = "Excel.Applicationの探索に失敗しました。" & vbCrLf _
                        & exExcel.Message
            If blnDispFatalError Then _
                MessageBox2.DialogShow(OwnerWindow, g_strFatalErrMSG, OwnerWindow.Text, MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
            Exit Function
        End Try

        ' The default path attaches to a running Excel through GetObject and falls back to a new
        ' instance only when that throws. swNewInstance records whether this call owns the
        ' process, and it decides later whether a failure should quit Excel.
        If blnNewInstance = False Then
            Try
                objExcel = DirectCast(GetObject(, g_cnsExcelApplication), Excel.Application)
            Catch exEA As Exception
                objExcel = DirectCast(Activator.CreateInstance(objExcelTS), Excel.Application)
                swNewInstance = True
            End Try
        Else
            objExcel = DirectCast(Activator.CreateInstance(objExcelTS), Excel.Application)
            swNewInstance = True
        End If
        objExcelTS = Nothing

        ' Reading Workbooks can throw while Excel is busy, for example while a cell is being
        ' edited. The message tells the user to leave that state and retry.
        Try
            objBooks = objExcel.Workbooks
        Catch exWBKs As Exception
            g_strFatalErrMSG = "Excelワークブックが開けませんでした。" & vbCrLf _
                        & exWBKs.Message & vbCrLf _
                        & vbCrLf & "※セル内編集中、マクロ実行中の場合は状態解除後に再実行して下さい。"
            If blnDispFatalError Then _
              MessageBox2.DialogShow(OwnerWindow, g_strFatalErrMSG, "ExcelVBAキーワード使用一覧", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
            ' Only an instance this call started is quit. A user's running Excel is released but
            ' left open.
            If swNewInstance Then _
                objExcel.Quit()
            GP_ReleaseComObject(objExcel)
            Exit Function
        End Try

        ' With no file name, a freshly started Excel reuses its first workbook if it already has
        ' one, and otherwise a blank book is added. CObj passes a temporary, so objBooks must be
        ' cleared by hand afterwards.
        If strExcelFileName Is Nothing OrElse strExcelFileName.Length = 0 Then
            If swNewInstance AndAlso objBooks.Count <> 0 Then
                objWBK = objBooks.Item(1)
            Else
                objWBK = objBooks.Add()
            End If
            GP_ReleaseComObject(CObj(objBooks))
            objBooks = Nothing
            FP_GetWorkbook = True
            Exit Function
        End If

        ' InStrRev gives the 1-based position of the last dot, and Substring treats it as a
        ' 0-based start, so it yields the text after the dot. For "C:\a\b.xlsx", position 7 gives
        ' "XLSX". A name without a dot gives 0, and the whole name is used.
        Dim intExtension As Integer = InStrRev(strExcelFileName, ".", , CompareMethod.Text)
        Dim strExtension As String = strExcelFileName.Substring(intExtension).ToUpper
        Dim strDirectorySeparatorChar As String = System.IO.Path.DirectorySeparatorChar
        ' Set before any open or add, so with False the workbook's event macros do not run while
        ' it loads.
        objExcel.EnableEvents = blnEnableEvents

        Try
            ' Templates are not opened directly. Workbooks.Add with the template path creates a
            ' new, unsaved book based on it.
            If strExtension = "XLT" OrElse _
               strExtension = "XLTM" OrElse _
               strExtension = "XLTX" Then
                objWBK = objBooks.Add(strExcelFileName)
            Else
                ' Only an Excel that was already running can hold the target book. A book whose
                ' FullName matches exactly is returned as is. The Finally block still releases
                ' objBooks on this early Return.
                If swNewInstance = False Then
                    For Each ExcelBook As Excel.Workbook In objBooks
                        If ExcelBook.FullName = strExcelFileName Then
                            objWBK = ExcelBook
                            Return True
                        End If
                    Next
                    ' Reuses intExtension for the last separator. For "C:\a\b.xlsx", position 5
                    ' gives "b.xlsx". A different path with the same book name already open is
                    ' refused, with only the message set and no dialog shown.
                    intExtension = InStrRev(strExcelFileName, strDirectorySeparatorChar, , CompareMethod.Binary)
                    Dim strFileName As String = strExcelFileName.Substring(intExtension)
                    For Each ExcelBook As Excel.Workbook In objBooks
                        If ExcelBook.Name = strFileName Then
                            g_strFatalErrMSG = "指定ワークブックと同じブック名のファイルが開かれています。"
                            Exit Function
                        End If
                    Next
                End If
                ' intUpdateLinks and blnReadOnly are passed positionally as Open's UpdateLinks and
                ' ReadOnly arguments.
                objWBK = objBooks.Open(strExcelFileName, intUpdateLinks, blnReadOnly)
            End If
            FP_GetWorkbook = True
            Exit Function
        Catch exOfficeWBK As Exception
            g_strFatalErrMSG = "指定ワークブックが開けません。" & vbCrLf _
                        & exOfficeWBK.Message & vbCrLf _
                        & strExcelFileName
            If blnDispFatalError Then _
                MessageBox2.DialogShow(OwnerWindow, g_strFatalErrMSG, OwnerWindow.Text, MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)

            If swNewInstance Then _
                objExcel.Quit()
            ' Because objExcel is ByRef, the release also sets the caller's reference to Nothing.
            ' The caller must not use it after a False result from this branch.
            GP_ReleaseComObject(objExcel)
            Exit Function
        Finally
            GP_ReleaseComObject(CObj(objBooks))
            objBooks = Nothing
        End Try

    End Function

    '   Excel Worksheetオブジェクトを取得する
    '       objWBK          : IN
    '       objSH           : OUT   検出したシートが設定される
    '       strSheetName    : シート名（未指定時はシート番号で取得）
    '       strMSG          : シート取得時のエラーメッセージが設定される
    '       intNo           : シートのオープン順、未指定時は先頭のシートを取得する
    Friend Function FP_GetWorksheet(ByRef objWBK As Excel.Workbook, _
          ByRef objSH As Excel.Worksheet, ByVal strSheetName As String, _
          ByRef strMSG As String, Optional ByVal intNo As Integer = 1) As Boolean

        Dim objSHs As Excel.Worksheets = Nothing
        Try
            objSHs = objWBK.Worksheets
            ' A non-zero length converts to True, so a sheet name takes precedence over intNo.
            ' Excel's sheet index is 1-based, so the default 1 picks the first sheet.
            If strSheetName.Length Then
                objSH = objSHs.Item(strSheetName)
            Else
                ' Replaced only so the error message has a label. The caller's string is ByVal and
                ' stays unchanged.
                strSheetName = "処理対象"
                objSH = objSHs.Item(intNo)
            End If
            Return True
        Catch exSheet As Exception
            strMSG = strSheetName & "シートが参照できません。" _
                & vbCrLf & exSheet.Message
            Return False
        Finally
            ' Only the Worksheets collection is released here. objSH is returned to the caller,
            ' who owns it.
            GP_ReleaseComObject(CObj(objSHs))
            objSHs = Nothing
        End Try
    End Function

    '   ブックのクローズやExcelの終了、画面再表示を行う
    '       objExcel:   Excel.Applicationオブジェクト
    '       objWBK  :   Excel.Workbookオブジェクト
    '       blnOmitQuit :   Trueの時ブックのクローズを行わない
    '       blnOmitSaved:   Trueの時更新フラグをクリアしない
    Friend Sub GP_SuspendExcelProc(ByRef objExcel As Excel.Application, _
                              ByRef objWBK As Excel.Workbook, _
                              Optional ByVal blnOmitQuit As Boolean = False, _
                              Optional ByVal blnOmitSaved As Boolean = False)
        Dim objCOM As Object
        Try
            ' Reading Name is a liveness probe. A Nothing workbook, or one whose COM object is
            ' gone, throws here, and the routine returns without touching objExcel.
            Dim strDummy As String = objWBK.Name
        Catch exDummy As Exception  '正常にCloseされている？
            Exit Sub
        End Try
        If blnOmitQuit = False Then
            With objExcel
                ' Restores automatic calculation and screen updating before closing. Saved is set
                ' to True so Close(False) does not prompt.
                .Calculation = xlCalculationAutomatic
                .ScreenUpdating = True

                objWBK.Saved = True
                objWBK.Close(False)

                ' Routed through an Object variable so the Nothing written by the release reaches
                ' the typed ByRef argument. After this, objWBK is Nothing, so the Saved line in
                ' the else branch runs only when blnOmitQuit was passed as True.
                objCOM = objWBK
                GP_ReleaseComObject(objCOM)
                objWBK = DirectCast(objCOM, Excel.Workbook)
            End With
        End If
        Application.DoEvents()

        Dim objBooks As Excel.Workbooks = Nothing
        objBooks = objExcel.Workbooks
        ' Any book still open, such as one the user had before, forces the keep-open path, so
        ' Excel is never quit from under other workbooks.
        If objBooks.Count <> 0 Then
            blnOmitQuit = True
        End If

        objCOM = objBooks
        GP_ReleaseComObject(objCOM)
        objBooks = DirectCast(objCOM, Excel.Workbooks)
        objBooks = Nothing
        Application.DoEvents()

        Try
            If blnOmitQuit = False Then
                objExcel.Quit()
                Application.DoEvents()
            Else
                ' On the keep-open path, Excel is shown, restored if minimised, given calculation,
                ' events and redraw back, and brought to the front by its caption.
                objExcel.Visible = True
                If objExcel.WindowState = xlMinimized Then
                    objExcel.WindowState = xlNormal
                End If

                GP_ExcelStartScreenUpdate(objExcel)
                AppActivate(objExcel.Caption)
                If objWBK IsNot Nothing AndAlso blnOmitSaved = False Then objWBK.Saved = True
            End If
        Finally
            ' Runs even if Quit or AppActivate throws, so both references are released and come
            ' back to the caller as Nothing.
            objCOM = objWBK
            GP_ReleaseComObject(objCOM)
            objWBK = DirectCast(objCOM, Excel.Workbook)

            objCOM = objExcel
            GP_ReleaseComObject(objCOM)
            objExcel = DirectCast(objCOM, Excel.Application)
        End Try
        g_swExcelDuringProc = False
        Application.DoEvents()
    End Sub

    '   ワークブックのプロパティを設定する
    Friend Sub GP_SetDocumentProperties(ByRef objWBK As Excel.Workbook, _
            strTitle As String, strSubject As String, strCategory As String, _
            strAuthor As String, strManager As String, strLoginId As String, _
            Optional intSEQ As Integer = 0, _
            Optional strPassword As String = "", _
            Optional blnProtect As Boolean = False)

        ' The comment text is "SN" plus a yyyyMMddHHmmss timestamp, then "USER=" and the login id.
        ' A non-zero intSEQ adds a six-digit, zero-padded line, so 42 becomes "SEQ=000042". Zero
        ' leaves that line out.
        Dim strComments As String = "SN" & Now.ToString("yyyyMMddHHmmss")
        strComments &= vbCrLf & "USER=" & strLoginId
        If intSEQ <> 0 Then _
         strComments &= vbCrLf & "SEQ=" & intSEQ.ToString("000000")

        With objWBK
            .BuiltinDocumentProperties("Title").Value = strTitle
            .BuiltinDocumentProperties("Subject").Value = strSubject
            .BuiltinDocumentProperties("Category").Value = strCategory
            .BuiltinDocumentProperties("Author").Value = strAuthor
            .BuiltinDocumentProperties("Manager").Value = strManager
            .BuiltinDocumentProperties("Comments").Value = strComments

            ' Protection is applied only on request, and the password defaults to empty.
            If blnProtect = True Then .Protect(strPassword)
        End With

    End Sub

    '   Excelの画面出力を抑止する
    Friend Sub GP_ExcelStopScreenUpdate(ByRef objExcel As Excel.Application)
        ' Turning off redraw, recalculation and events speeds up bulk cell writes. Each call
        ' should be paired with GP_ExcelStartScreenUpdate, which GP_SuspendExcelProc also calls
        ' when it leaves Excel open.
        With objExcel
            .ScreenUpdating = False
            .Calculation = xlCalculationManual
            .EnableEvents = False
        End With
    End Sub
    '   Excelの画面出力を再開する
    Friend Sub GP_ExcelStartScreenUpdate(ByRef objExcel As Excel.Application)
        With objExcel
            .Calculation = xlCalculationAutomatic
            .EnableEvents = True
            .ScreenUpdating = True
        End With
    End Sub

    '   Office COMオブジェクトの状態をを開放する(objCOMにはnothingが設定される)
    Friend Sub GP_ReleaseComObject(ByRef objCOM As Object)
        Try
            ' FinalReleaseComObject drops every reference count on the runtime wrapper, not just
            ' one, so other variables holding the same wrapper become unusable.
            If objCOM IsNot Nothing AndAlso _
                    Marshal.IsComObject(objCOM) Then _
                    Marshal.FinalReleaseComObject(objCOM)
        Finally
            objCOM = Nothing
        End Try
    End Sub

    Friend Function FP_GetTextFromCell(ByRef objCell As Excel.Range) As String
        ' Concatenating with an empty string turns an empty cell's Nothing into "" and a number
        ' into its text, so a cell holding 12 gives "12". Surrounding spaces are then trimmed.
        Return CStr(String.Empty & objCell.Value()).Trim()
    End Function

    Friend Function FP_SetCellDate(ByRef objField As Object) As Object
        Dim dtDate As Date
        Dim strInput As String = String.Empty
        ' DBNull and Nothing both become an empty input, which falls through to return Nothing.
        If Not DBNull.Value.Equals(objField) AndAlso objField IsNot Nothing Then
            strInput = objField.ToString().Trim()
        End If

        ' Only text that parses as a date and falls between the two bounds, inclusive, is
        ' converted. The result is Excel's serial-date Double from ToOADate. Anything else returns
        ' Nothing.
        If strInput.Length <> 0 AndAlso Date.TryParse(strInput, dtDate) AndAlso _
                Date.Compare(dtDate, New Date(1900, 1, 1)) >= 0 AndAlso _
                Date.Compare(dtDate, New Date(2049, 12, 31)) <= 0 Then
            Return dtDate.ToOADate()
        Else
            Return Nothing
        End If

    End Function

    '   シートタイトル名として不正な文字を取り除く
    Friend Function FP_ChangeSheetName(ByVal strInTitle As String) As String
        '   strInTitleには"[????.XLS]"と言う文字を含む場合がある
        Dim intIX As Integer = strInTitle.IndexOf("]")
        Dim strOutTitle As String
        If intIX >= 0 Then
            ' Drops everything up to and including the first "]". For "[Book1.xls]Sales", only
            ' "Sales" is left.
            strOutTitle = strInTitle.Substring(intIX + 1)
        Else
            strOutTitle = strInTitle
        End If

        ' Each forbidden character is handled in both ASCII and full-width forms. Colons and
        ' slashes become "_", and the others are removed, so "A/B:C" becomes "A_B_C".
        strOutTitle = Replace(strOutTitle, "\", String.Empty)
        strOutTitle = Replace(strOutTitle, ":", "_")
        strOutTitle = Replace(strOutTitle, "/", "_")
        strOutTitle = Replace(strOutTitle, "[", String.Empty)
        strOutTitle = Replace(strOutTitle, "]", String.Empty)
        strOutTitle = Replace(strOutTitle, "?", String.Empty)
        strOutTitle = Replace(strOutTitle, "*", String.Empty)

        strOutTitle = Replace(strOutTitle, "￥", String.Empty)
        strOutTitle = Replace(strOutTitle, "：", "_")
        strOutTitle = Replace(strOutTitle, "／", "_")
        strOutTitle = Replace(strOutTitle, "［", String.Empty)
        strOutTitle = Replace(strOutTitle, "］", String.Empty)
        strOutTitle = Replace(strOutTitle, "？", String.Empty)
        strOutTitle = Replace(strOutTitle, "＊", String.Empty)

        ' The name is cut to its first 30 characters after cleaning.
        If strOutTitle.Length > 30 Then _
                strOutTitle = strOutTitle.Substring(0, 30)
        Return strOutTitle
    End Function


End Module
