' Stand-in for Excel (Microsoft.Office.Interop.Excel): no Excel and no COM here.
' It keeps workbooks, sheets and cell values in memory, reads the VBA project of a workbook
' file for real (modVbaProjectFile) and shows its books in a plain window (frmExcelWindow).
' Formatting members only keep their values: there is no renderer.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlReferenceStyle
        xlA1 = 1
        xlR1C1 = -4150
    End Enum

    Public Enum Constants
        xlAutomatic = -4105
        xlCenter = -4108
        xlLeft = -4131
        xlRight = -4152
        xlSolid = 1
        xlTop = -4160
    End Enum

    Public Enum XlBordersIndex
        xlEdgeBottom = 9
        xlInsideVertical = 11
    End Enum

    Public Enum XlFormatConditionType
        xlExpression = 2
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum

    Public Enum XlBorderWeight
        xlHairline = 1
        xlThin = 2
    End Enum

    Public Enum XlPageOrientation
        xlPortrait = 1
        xlLandscape = 2
    End Enum

    Public Enum XlPaperSize
        xlPaperA4 = 9
    End Enum

    <ProgId("Excel.Application")>
    Public Class Application
        ' 表示されて Quit されていないインスタンス：GetObject が先頭を返す
        ' （Excel と同じく、自動化で起動しただけの非表示のインスタンスは登録されない）
        Friend Shared ReadOnly g_tblRunning As New List(Of Application)
        Friend m_intBookNo As Integer = 0
        Private m_frmWindow As frmExcelWindow

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property Workbooks As Workbooks
        ''' <summary>
        ''' Fixed at "16.0" in this stub; Excel reports the version that is actually installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public Property Caption As String = "Microsoft Excel"
        Public Property EnableEvents As Boolean = True
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property Calculation As Integer = -4105
        Public Property WindowState As Integer = -4143
        Public Property ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1
        Public ReadOnly Property ActiveWindow As New Window
        Public Property Selection As Object

        ' True で開いているブックを窓に表示する（再設定で新しいブックも表示される）
        Public WriteOnly Property Visible As Boolean
            Set(value As Boolean)
                If value Then
                    SyncLock g_tblRunning
                        If Not g_tblRunning.Contains(Me) Then g_tblRunning.Add(Me)
                    End SyncLock
                    If m_frmWindow Is Nothing OrElse m_frmWindow.IsDisposed Then
                        m_frmWindow = New frmExcelWindow(Me)
                    End If
                    m_frmWindow.GP_ShowBooks()
                    m_frmWindow.Show()
                ElseIf m_frmWindow IsNot Nothing AndAlso Not m_frmWindow.IsDisposed Then
                    m_frmWindow.Hide()
                End If
            End Set
        End Property

        Public Function InchesToPoints(Inches As Double) As Double
            Return Inches * 72
        End Function

        Public Sub Quit()
            SyncLock g_tblRunning
                g_tblRunning.Remove(Me)
            End SyncLock
            Dim frmWindow As frmExcelWindow = m_frmWindow
            m_frmWindow = Nothing
            If frmWindow IsNot Nothing AndAlso Not frmWindow.IsDisposed Then frmWindow.Close()
        End Sub
    End Class

    Public Class Window
        Public Property Zoom As Object = 100
        Public Property FreezePanes As Boolean
    End Class

    Public Class Workbooks
        Implements IEnumerable
        Private ReadOnly m_objApp As Application
        Friend ReadOnly m_tblBook As New List(Of Workbook)

        Friend Sub New(objApp As Application)
            m_objApp = objApp
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_tblBook.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                ' Only a 1-based number works here; Excel also accepts a workbook name, which CInt
                ' cannot convert.
                Return m_tblBook(CInt(Index) - 1)
            End Get
        End Property

        ' 新規ブック（Book1, Book2, …）はシートを１枚持つ
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            m_objApp.m_intBookNo += 1
            Dim objBook As New Workbook(m_objApp, "Book" & m_objApp.m_intBookNo, Nothing, New Vbe.Interop.VBProject())
            objBook.Worksheets.Add()
            m_tblBook.Add(objBook)
            Return objBook
        End Function

        ' ファイルの VBA プロジェクトを読み込んでブックを開く
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing,
                             Optional [ReadOnly] As Object = Nothing) As Workbook
            ' Only the VBA project is read from the file: no sheets or cell values are loaded, and
            ' UpdateLinks and ReadOnly are ignored. Excel opens the whole workbook and honours
            ' both arguments.
            Dim objProject As Vbe.Interop.VBProject = Vbe.Interop.FP_ReadProject(Filename)
            Dim objBook As New Workbook(m_objApp, IO.Path.GetFileName(Filename), IO.Path.GetFullPath(Filename), objProject)
            m_tblBook.Add(objBook)
            Return objBook
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_tblBook.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly m_objApp As Application
        Friend m_objActiveSheet As Worksheet

        Friend Sub New(objApp As Application, strName As String, strFullName As String, objProject As Vbe.Interop.VBProject)
            m_objApp = objApp
            Name = strName
            FullName = If(strFullName, strName)
            VBProject = objProject
            Worksheets = New Worksheets(Me)
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property FullName As String
        Public ReadOnly Property Worksheets As Worksheets
        Public ReadOnly Property VBProject As Vbe.Interop.VBProject
        Public ReadOnly Property BuiltinDocumentProperties As New DocumentProperties
        Public Property Saved As Boolean = True

        Public Sub Close(Optional SaveChanges As Object = Nothing)
            ' SaveChanges is ignored and nothing is written; in Excel, True saves the workbook
            ' before closing it.
            m_objApp.Workbooks.m_tblBook.Remove(Me)
        End Sub

        ''' <summary>
        ''' Empty in this stub, so no protection is applied, unlike Excel.
        ''' </summary>
        Public Sub Protect(Optional Password As Object = Nothing)
        End Sub
    End Class

    Public Class DocumentProperties
        Private ReadOnly m_tblItem As New Dictionary(Of String, DocumentProperty)

        Default Public ReadOnly Property Item(Index As Object) As DocumentProperty
            Get
                If Not m_tblItem.ContainsKey(CStr(Index)) Then m_tblItem(CStr(Index)) = New DocumentProperty
                Return m_tblItem(CStr(Index))
            End Get
        End Property
    End Class

    Public Class DocumentProperty
        Public Property Value As Object
    End Class

    Public Class Worksheets
        Private ReadOnly m_objBook As Workbook
        Friend ReadOnly m_tblSheet As New List(Of Worksheet)
        Private m_intSheetNo As Integer = 0

        Friend Sub New(objBook As Workbook)
            m_objBook = objBook
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_tblSheet.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is String Then
                    Dim objSheet As Worksheet = m_tblSheet.Find(Function(s) s.Name = CStr(Index))
                    If objSheet Is Nothing Then Throw New ArgumentException("インデックスが有効範囲にありません。")
                    Return objSheet
                End If
                Return m_tblSheet(CInt(Index) - 1)
            End Get
        End Property

        ' After の後ろ、Before の前、どちらもなければ作業中のシートの前に挿入する
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing) As Worksheet
            m_intSheetNo += 1
            Dim objSheet As New Worksheet(m_objBook, "Sheet" & m_intSheetNo)
            If After IsNot Nothing Then
                m_tblSheet.Insert(m_tblSheet.IndexOf(After) + 1, objSheet)
            Else
                Dim intIndex As Integer = m_tblSheet.IndexOf(If(Before, m_objBook.m_objActiveSheet))
                m_tblSheet.Insert(Math.Max(intIndex, 0), objSheet)
            End If
            objSheet.Activate()
            Return objSheet
        End Function
    End Class

    Public Class Worksheet
        Friend Const g_cnsRowCount As Integer = 1048576
        Friend Const g_cnsColumnCount As Integer = 16384
        Friend ReadOnly m_objBook As Workbook
        Friend ReadOnly m_tblCell As New Dictionary(Of Long, Object)
        Friend ReadOnly m_tblHidden As New HashSet(Of Integer)

        Friend Sub New(objBook As Workbook, strName As String)
            m_objBook = objBook
            Name = strName
        End Sub

        Public Property Name As String
        Public Property AutoFilterMode As Boolean
        Public ReadOnly Property PageSetup As New PageSetup

        Public ReadOnly Property Cells As Excel.Range
            Get
                Return New Excel.Range(Me, 1, 1, g_cnsRowCount, g_cnsColumnCount)
            End Get
        End Property

        Public ReadOnly Property Rows As Excel.Range
            Get
                Return New Excel.Range(Me, 1, 1, g_cnsRowCount, g_cnsColumnCount, Excel.Range.g_cnsRows)
            End Get
        End Property

        Public ReadOnly Property Columns As Excel.Range
            Get
                Return New Excel.Range(Me, 1, 1, g_cnsRowCount, g_cnsColumnCount, Excel.Range.g_cnsColumns)
            End Get
        End Property

        ' Range("$A$1:$H$1") のような A1 形式のアドレス、または２つの角のセル
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Excel.Range
            If TypeOf Cell1 Is String Then
                Dim tblPart() As String = CStr(Cell1).Replace("$", "").Split(":"c)
                Dim tblFirst() As Integer = FP_ParseAddress(tblPart(0))
                Dim tblLast() As Integer = FP_ParseAddress(tblPart(tblPart.Length - 1))
                Return New Excel.Range(Me, tblFirst(0), tblFirst(1), tblLast(0), tblLast(1))
            End If
            Dim objFirst As Excel.Range = Cell1
            Dim objLast As Excel.Range = If(Cell2, Cell1)
            Return New Excel.Range(Me, objFirst.m_intRow1, objFirst.m_intCol1, objLast.m_intRow2, objLast.m_intCol2)
        End Function

        Public Sub Activate()
            m_objBook.m_objActiveSheet = Me
        End Sub

        Public Sub Delete()
            ' Removes the sheet with no prompt, even when it is the only one. Excel raises an
            ' error on deleting the last visible sheet and asks for confirmation while
            ' DisplayAlerts is True.
            m_objBook.Worksheets.m_tblSheet.Remove(Me)
        End Sub

        ' "B12" → {12, 2}（行のない "B" は行 0）
        Friend Shared Function FP_ParseAddress(strAddress As String) As Integer()
            Dim intCol As Integer = 0
            Dim ii As Integer = 0
            Do While ii < strAddress.Length AndAlso Char.IsLetter(strAddress(ii))
                intCol = intCol * 26 + (AscW(Char.ToUpper(strAddress(ii))) - AscW("A"c) + 1)
                ii += 1
            Loop
            Dim intRow As Integer = If(ii < strAddress.Length, CInt(strAddress.Substring(ii)), 0)
            Return {intRow, intCol}
        End Function
    End Class

    Public Class Range
        Friend Const g_cnsCells As Integer = 0
        Friend Const g_cnsRows As Integer = 1
        Friend Const g_cnsColumns As Integer = 2
        Friend ReadOnly m_objSheet As Worksheet
        Friend ReadOnly m_intRow1, m_intCol1, m_intRow2, m_intCol2 As Integer
        Private ReadOnly m_intKind As Integer
        Private ReadOnly m_tblBorder As New Dictionary(Of Object, Border)

        ' 角はどの順でもよい
        Friend Sub New(objSheet As Worksheet, intRow1 As Integer, intCol1 As Integer,
                       intRow2 As Integer, intCol2 As Integer, Optional intKind As Integer = g_cnsCells)
            m_objSheet = objSheet
            m_intRow1 = Math.Min(intRow1, intRow2)
            m_intRow2 = Math.Max(intRow1, intRow2)
            m_intCol1 = Math.Min(intCol1, intCol2)
            m_intCol2 = Math.Max(intCol1, intCol2)
            m_intKind = intKind
        End Sub

        ' Cells(行, 列)、Columns(番号)、Columns("$A")、Columns("$B:$C")
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                If m_intKind = g_cnsColumns AndAlso ColumnIndex Is Nothing Then
                    Dim intFirst, intLast As Integer
                    If TypeOf RowIndex Is String Then
                        Dim tblPart() As String = CStr(RowIndex).Replace("$", "").Split(":"c)
                        intFirst = Worksheet.FP_ParseAddress(tblPart(0))(1)
                        intLast = Worksheet.FP_ParseAddress(tblPart(tblPart.Length - 1))(1)
                    Else
                        intFirst = m_intCol1 + CInt(RowIndex) - 1
                        intLast = intFirst
                    End If
                    Return New Range(m_objSheet, m_intRow1, intFirst, m_intRow2, intLast, g_cnsColumns)
                End If
                Dim intRow As Integer = m_intRow1 + CInt(RowIndex) - 1
                Dim intCol As Integer = m_intCol1 + CInt(If(ColumnIndex, 1)) - 1
                Return New Range(m_objSheet, intRow, intCol, intRow, intCol)
            End Get
        End Property

        Public ReadOnly Property Count As Long
            Get
                If m_intKind = g_cnsRows Then Return m_intRow2 - m_intRow1 + 1
                If m_intKind = g_cnsColumns Then Return m_intCol2 - m_intCol1 + 1
                Return CLng(m_intRow2 - m_intRow1 + 1) * (m_intCol2 - m_intCol1 + 1)
            End Get
        End Property

        ' ２次元配列は要素 (i, j) を (先頭行 + i, 先頭列 + j) へ、単一値は範囲の全セルへ書く
        Public Property Value As Object
            Get
                ' Returns only the top-left cell even for a multi-cell range; Excel returns a
                ' two-dimensional array for such a range.
                Dim objValue As Object = Nothing
                m_objSheet.m_tblCell.TryGetValue(FP_CellKey(m_intRow1, m_intCol1), objValue)
                Return objValue
            End Get
            Set(value As Object)
                ' Writes the whole array from the top-left cell whatever the range's size; Excel
                ' fills only the cells of the range.
                If TypeOf value Is Array AndAlso DirectCast(value, Array).Rank = 2 Then
                    Dim tblValue As Array = value
                    For ii As Integer = 0 To tblValue.GetLength(0) - 1
                        For jj As Integer = 0 To tblValue.GetLength(1) - 1
                            GP_SetCell(m_intRow1 + ii, m_intCol1 + jj,
                                       tblValue.GetValue(tblValue.GetLowerBound(0) + ii, tblValue.GetLowerBound(1) + jj))
                        Next
                    Next
                Else
                    For intRow As Integer = m_intRow1 To m_intRow2
                        For intCol As Integer = m_intCol1 To m_intCol2
                            GP_SetCell(intRow, intCol, value)
                        Next
                    Next
                End If
            End Set
        End Property

        ' 数式もセルの内容として保持する
        Public WriteOnly Property FormulaR1C1 As Object
            Set(value As Object)
                ' The formula text is stored as the cell's value and is never calculated, unlike
                ' in Excel.
                Me.Value = value
            End Set
        End Property

        Public Property Hidden As Boolean
            Get
                ' Tracks hidden columns only, also for ranges taken from Rows; in Excel, hiding
                ' rows hides the rows.
                For intCol As Integer = m_intCol1 To m_intCol2
                    If Not m_objSheet.m_tblHidden.Contains(intCol) Then Return False
                Next
                Return True
            End Get
            Set(value As Boolean)
                For intCol As Integer = m_intCol1 To m_intCol2
                    If value Then m_objSheet.m_tblHidden.Add(intCol) Else m_objSheet.m_tblHidden.Remove(intCol)
                Next
            End Set
        End Property

        Public Property ColumnWidth As Object
        Public Property NumberFormatLocal As Object
        Public Property HorizontalAlignment As Object
        Public Property VerticalAlignment As Object
        Public Property WrapText As Object
        Public ReadOnly Property Font As New Font
        Public ReadOnly Property Interior As New Interior
        Public ReadOnly Property FormatConditions As New FormatConditions

        Public ReadOnly Property Borders(Index As Object) As Border
            Get
                If Not m_tblBorder.ContainsKey(Index) Then m_tblBorder(Index) = New Border
                Return m_tblBorder(Index)
            End Get
        End Property

        Public Sub [Select]()
            m_objSheet.m_objBook.m_objApp.Selection = Me
        End Sub

        ' 引数なしの AutoFilter は切り替え
        Public Sub AutoFilter()
            m_objSheet.AutoFilterMode = Not m_objSheet.AutoFilterMode
        End Sub

        ' 行の高さは描画しないので何もしない
        Public Sub AutoFit()
        End Sub

        Friend Shared Function FP_CellKey(intRow As Integer, intCol As Integer) As Long
            Return CLng(intRow) * (Worksheet.g_cnsColumnCount + 1) + intCol
        End Function

        Private Sub GP_SetCell(intRow As Integer, intCol As Integer, objValue As Object)
            If objValue Is Nothing Then
                m_objSheet.m_tblCell.Remove(FP_CellKey(intRow, intCol))
            Else
                m_objSheet.m_tblCell(FP_CellKey(intRow, intCol)) = objValue
            End If
        End Sub
    End Class

    Public Class Font
        Public Property Name As Object
        Public Property FontStyle As Object
        Public Property Size As Object
        Public Property Bold As Object
        Public Property Italic As Object
        Public Property Color As Object
        Public Property ColorIndex As Object
        Public Property ThemeColor As Object
        Public Property TintAndShade As Object
    End Class

    Public Class Border
        Public Property LineStyle As Object
        Public Property Weight As Object
        Public Property ColorIndex As Object
        Public Property ThemeColor As Object
        Public Property TintAndShade As Object
    End Class

    Public Class Interior
        Public Property ColorIndex As Object
        Public Property Pattern As Object
        Public Property PatternColorIndex As Object
    End Class

    Public Class FormatConditions
        Private ReadOnly m_tblCondition As New List(Of FormatCondition)

        ''' <summary>
        ''' Type and Formula1 are ignored, so the condition never affects any cell; Excel stores and
        ''' applies the rule.
        ''' </summary>
        Public Function Add([Type] As XlFormatConditionType, Optional Formula1 As Object = Nothing) As FormatCondition
            Dim objCondition As New FormatCondition
            m_tblCondition.Add(objCondition)
            Return objCondition
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_tblCondition.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As FormatCondition
            Get
                Return m_tblCondition(CInt(Index) - 1)
            End Get
        End Property

        Public Sub Delete()
            m_tblCondition.Clear()
        End Sub
    End Class

    Public Class FormatCondition
        Private ReadOnly m_tblBorder As New Dictionary(Of Object, Border)
        Public ReadOnly Property Font As New Font
        Public Property StopIfTrue As Boolean = True

        Public ReadOnly Property Borders(Index As Object) As Border
            Get
                If Not m_tblBorder.ContainsKey(Index) Then m_tblBorder(Index) = New Border
                Return m_tblBorder(Index)
            End Get
        End Property
    End Class

    Public Class PageSetup
        Public Property PrintTitleRows As Object
        Public Property PrintTitleColumns As Object
        Public Property PrintArea As Object
        Public Property LeftHeader As Object
        Public Property CenterHeader As Object
        Public Property RightHeader As Object
        Public Property LeftFooter As Object
        Public Property CenterFooter As Object
        Public Property RightFooter As Object
        Public Property LeftMargin As Object
        Public Property RightMargin As Object
        Public Property TopMargin As Object
        Public Property BottomMargin As Object
        Public Property HeaderMargin As Object
        Public Property FooterMargin As Object
        Public Property PrintHeadings As Object
        Public Property PrintGridlines As Object
        Public Property CenterHorizontally As Object
        Public Property CenterVertically As Object
        Public Property Orientation As Object
        Public Property Draft As Object
        Public Property PaperSize As Object
        Public Property FirstPageNumber As Object
        Public Property Zoom As Object
        Public Property FitToPagesWide As Object
        Public Property FitToPagesTall As Object
    End Class

End Namespace
