Imports ExcelVBASearchKeywords

''' <summary>
''' 処理開始 through the main window, then the search rules through the search dialog run as
''' GP_OK_Click runs it, each read back from the Excel stand-in.
''' </summary>
Public Class SearchTests
    Implements IDisposable
    Private ReadOnly m_strRoot As String = Path.Combine(Path.GetTempPath(), "evsk" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' A search saves the profile into these settings, as the first test checks, so each test
        ' starts from defaults.
        Global.ExcelVBASearchKeywords.My.MySettings.Default.Reset()
        Directory.CreateDirectory(m_strRoot)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_strRoot, True)
    End Sub

    ''' <summary>
    ''' Hits, States and HiddenColumns start empty, so when no Excel is running after a search the
    ''' result reads as no hits rather than Nothing; Header stays Nothing in that case.
    ''' </summary>
    Private Class Result
        Public ReturnValue As Integer
        Public Messages As List(Of String)
        Public Hits As New List(Of String())
        Public States As New List(Of String())
        Public HiddenColumns As String = String.Empty
        Public Header As String
    End Class

    ''' <summary>Runs the search dialog with the form's default options, changed by objSetUp.</summary>
    Private Function RunSearch(objSetUp As Action(Of dlgExcelVBASearchKeywordsBt), tblKeyword() As String) As Result
        Dim objResult As New Result
        ' The answerer is given no answers here; its texts become Messages once the dialog has
        ' run.
        Using objBoxes As New BoxAnswerer(), dlgSearch As New dlgExcelVBASearchKeywordsBt()
            dlgSearch.prpSystemTitle = "Test"
            dlgSearch.prpRootPathname = m_strRoot
            dlgSearch.prpKeyword = tblKeyword
            dlgSearch.prpDispKeyword = tblKeyword(0)
            ' These defaults skip comments, ignore case, take all five workbook types and open a
            ' new Excel. prpAndCase is left unset, which gives the OR matching that the OR test
            ' relies on.
            dlgSearch.prpOmitComment = True
            dlgSearch.prpCase = False
            dlgSearch.prpExtXls = True
            dlgSearch.prpExtXla = True
            dlgSearch.prpExtXlsm = True
            dlgSearch.prpExtXlam = True
            dlgSearch.prpExtXlsb = True
            dlgSearch.prpNewInstance = True
            ' The setup runs after the defaults, so it can override any of them.
            If objSetUp IsNot Nothing Then objSetUp(dlgSearch)
            ' prpReturnValue is read only after the modal dialog has closed.
            dlgSearch.ShowDialog()
            objResult.ReturnValue = dlgSearch.prpReturnValue
            objResult.Messages = objBoxes.Texts
        End Using
        Return objResult
    End Function

    ''' <summary>Runs one search, reads its sheets from Excel and quits Excel.</summary>
    Private Function Search(objSetUp As Action(Of dlgExcelVBASearchKeywordsBt), ParamArray tblKeyword() As String) As Result
        Dim objResult As Result = Nothing
        OnUiThread(
            Sub()
                objResult = RunSearch(objSetUp, tblKeyword)
                Dim objExcel As Object = RunningExcel()
                ' A search that found no target files leaves no Excel to read, so the result stays
                ' empty.
                If objExcel Is Nothing Then Return
                Dim objSheet As Object = objExcel.Workbooks(1).Worksheets(1)
                objResult.Hits = SheetRows(objSheet, 8)
                ' A1 holds the heading of the number column, №, even when no hit is written.
                objResult.Header = objSheet.Cells(1, 1).Value
                objResult.States = SheetRows(objExcel.Workbooks(1).Worksheets(2), 6)
                For Each strColumn As String In {"B", "C", "D"}
                    ' Columns are checked in the order B, C, D and their letters appended, so
                    ' hidden folder and file columns read "BC".
                    If objSheet.Columns("$" & strColumn).Hidden Then objResult.HiddenColumns &= strColumn
                Next
                ' Quitting leaves no running instance behind, which the reuse test expects at its
                ' start.
                objExcel.Quit()
            End Sub)
        Return objResult
    End Function

    Private Sub Make(strFile As String, ParamArray tblLine() As String)
        ' Writes a single module named Module1 whose lines are joined with CR LF.
        MakeWorkbook(Path.Combine(m_strRoot, strFile), "Module1", String.Join(vbCrLf, tblLine))
    End Sub

    ''' <summary>Column E (line) and H (text) of each hit.</summary>
    Private Shared Function LinesAndTexts(objResult As Result) As String()
        Return objResult.Hits.Select(Function(r) r(4) & ":" & r(7)).ToArray()
    End Function

    <Fact>
    Public Sub StartSearchShowsTheHitsOfEveryWorkbookTypeInExcelAndSavesTheProfile()
        MakeWorkbook(Path.Combine(m_strRoot, "Book1.xlsm"), "Module1",
                     "Attribute VB_Name = ""Module1""" & vbCrLf & "Option Explicit" & vbCrLf & "Sub Main()" & vbCrLf &
                     "    Range(""A1"").Value = ""合計""" & vbCrLf & "End Sub")
        MakeWorkbook(Path.Combine(m_strRoot, "sub", "Book2.xls"), "Sheet1", "Private Function 計算(x)" & vbCrLf & "    計算 = Range(x)")
        MakeWorkbook(Path.Combine(m_strRoot, "sub", "Add.xla"), "modAdd", "x = Range")
        MakeWorkbook(Path.Combine(m_strRoot, "Add.xlam"), "modX", "x = Range")
        MakeWorkbook(Path.Combine(m_strRoot, "Bin.xlsb"), "modY", "x = Range")
        ' This file is not a workbook, so it appears only on the state sheet, with no module, 0
        ' hits and an error that names the file.
        File.WriteAllText(Path.Combine(m_strRoot, "broken.xlsm"), "not a workbook")
        OnUiThread(
            Sub()
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm("Old", m_strRoot)
                frmMain.CBO_SYSTEM_TITLE.Text = "Test"
                SetKeywords(frmMain, "range")
                Using objBoxes As New BoxAnswerer(DialogResult.Yes)
                    ' Starting asks for confirmation once, and the Yes answer lets the search run.
                    frmMain.BTN_OK.PerformClick()
                    Assert.StartsWith("本画面の指定内容で処理を開始します。", objBoxes.Texts.Single())
                End Using
                Dim objExcel As Object = RunningExcel()
                Dim objBook As Object = objExcel.Workbooks(1)
                Dim tblName() As String = {objBook.Worksheets(1).Name, objBook.Worksheets(2).Name}
                Dim tblHit As List(Of String()) = SheetRows(objBook.Worksheets(1), 8)
                Dim tblState As List(Of String()) = SheetRows(objBook.Worksheets(2), 6)
                Dim strWindow As String = Application.OpenForms.Cast(Of Form)().Last().Text
                objExcel.Quit()
                Assert.Equal({"検索結果一覧", "モジュール別状態"}, tblName)
                Assert.StartsWith("Microsoft Excel", strWindow)
                Assert.Equal({"Add.xla", "Add.xlam", "Bin.xlsb", "Book1.xlsm", "Book2.xls"}, tblHit.Select(Function(r) r(2)).OrderBy(Function(f) f))
                ' Column 0, the № number, is skipped. The remaining columns are the relative
                ' folder, file, module, line, procedure, scope and text.
                Assert.Equal({"sub", "Book2.xls", "Sheet1", "2", "計算", "Private", "計算 = Range(x)"}, tblHit.Single(Function(r) r(2) = "Book2.xls").Skip(1))
                Assert.Equal({"", "Book1.xlsm", "Module1", "3", "Main", "(無)", "Range(""A1"").Value = ""合計"""}, tblHit.Single(Function(r) r(2) = "Book1.xlsm").Skip(1))
                Dim tblBroken() As String = tblState.Single(Function(r) r(2) = "broken.xlsm")
                Assert.Equal({"", "broken.xlsm", "", "0"}, tblBroken.Skip(1).Take(4))
                Assert.Contains("broken.xlsm", tblBroken(5))
                ' Starting under the title Test with Old's folder leaves Test as the only profile,
                ' and Close saves it.
                Assert.Equal({"Test"}, frmMain.CBO_SYSTEM_TITLE.Items.Cast(Of String)())
                frmMain.Close()
                Dim objSettings As Global.ExcelVBASearchKeywords.My.MySettings = Global.ExcelVBASearchKeywords.My.MySettings.Default
                Assert.Equal({"Test"}, objSettings.SystemTitle.Cast(Of String)())
                Assert.Equal({m_strRoot}, objSettings.RootPathname.Cast(Of String)())
            End Sub)
    End Sub

    <Fact>
    Public Sub SecondSearchIntoTheOpenExcelAddsItsBookThere()
        Make("Book1.xlsm", "x = Range")
        OnUiThread(
            Sub()
                Assert.Null(RunningExcel())
                ' Without a new instance, the first search still starts Excel because none is
                ' running yet. The second search reuses that instance and adds its book, so the
                ' books are Book1 and Book2 and each search returns 1.
                Dim intFirst As Integer = RunSearch(Sub(d) d.prpNewInstance = False, {"RANGE"}).ReturnValue
                Dim objExcel As Object = RunningExcel()
                Dim intSecond As Integer = RunSearch(Sub(d) d.prpNewInstance = False, {"RANGE"}).ReturnValue
                Dim objSecond As Object = RunningExcel()
                Dim tblBook() As String = {objExcel.Workbooks(1).Name, objExcel.Workbooks(2).Name}
                objExcel.Quit()
                Assert.Equal({1, 1}, {intFirst, intSecond})
                Assert.Same(objExcel, objSecond)
                Assert.Equal({"Book1", "Book2"}, tblBook)
            End Sub)
    End Sub

    <Fact>
    Public Sub OrNeedsOneKeywordAndAndNeedsAllInTheLine()
        Make("Book1.xlsm", "a = Foo", "b = Bar", "c = Foo + Bar")
        ' By default one keyword is enough, and with case ignored, FOO and BAR match Foo and Bar;
        ' prpAndCase keeps only the line that holds both.
        Assert.Equal({"1:a = Foo", "2:b = Bar", "3:c = Foo + Bar"}, LinesAndTexts(Search(Nothing, "FOO", "BAR")))
        Assert.Equal({"3:c = Foo + Bar"}, LinesAndTexts(Search(Sub(d) d.prpAndCase = True, "FOO", "BAR")))
    End Sub

    <Fact>
    Public Sub CaseAndRegularExpressionsDecideAMatch()
        Make("Book1.xlsm", "x = Foo", "y = FOO", "z = foo1")
        Assert.Equal({"1:x = Foo"}, LinesAndTexts(Search(Sub(d) d.prpCase = True, "Foo")))
        Assert.Equal({"1:x = Foo", "2:y = FOO", "3:z = foo1"}, LinesAndTexts(Search(Nothing, "FOO")))
        ' The pattern is anchored at the start of the line, and with case ignored, ^Y = F matches
        ' only y = FOO. With case on, ^Y matches nothing, yet the sheet still gets its № heading.
        Assert.Equal({"2:y = FOO"}, LinesAndTexts(Search(Sub(d) d.prpRegex = True, "^Y = F")))
        Dim objNone As Result = Search(Sub(d)
                                           d.prpRegex = True
                                           d.prpCase = True
                                       End Sub, "^Y")
        Assert.Empty(objNone.Hits)
        Assert.Equal("№", objNone.Header)
    End Sub

    <Fact>
    Public Sub CommentLinesAreSkippedOrKeptAndMarked()
        Make("Book1.xlsm", "' Foo in a comment", "Rem Foo again", "Remainder = Foo", "x = ""it's"" & Foo")
        ' Lines that start with ' or Rem are skipped, while Remainder is not a Rem and the
        ' apostrophe in "it's" sits inside a string. When comments are kept, they get an extra
        ' leading apostrophe.
        Assert.Equal({"3:Remainder = Foo", "4:x = ""it's"" & Foo"}, LinesAndTexts(Search(Nothing, "FOO")))
        Assert.Equal({"1:'' Foo in a comment", "2:'Rem Foo again", "3:Remainder = Foo", "4:x = ""it's"" & Foo"},
                     LinesAndTexts(Search(Sub(d) d.prpOmitComment = False, "FOO")))
    End Sub

    <Fact>
    Public Sub ContinuedLinesAreJoinedAndReportedAtTheirFirstLine()
        Make("Book1.xlsm", "x = 1", "Call Run(a, _", "    Foo)", "y = Foo _")
        Assert.Equal({"2:Call Run(a, Foo)", "4:y = Foo _"}, LinesAndTexts(Search(Nothing, "FOO")))
    End Sub

    <Fact>
    Public Sub HitsCarryTheProcedureAndScopeTheyStandIn()
        Make("Book1.xlsm",
             "Private Declare Function KwTick Lib ""k"" () As Long",
             "Sub Plain()", "  x = Kw", "  Exit Sub", "  y = Kw", "End Sub",
             "z = Kw",
             "Public Function Calc(v) ' Kw", "End Function",
             "Public Property Get Total()", "  Total = Kw", "End Property")
        ' Each hit shows its procedure and then its scope. The Declare line and the line after End
        ' Sub stand in no procedure, and Exit Sub does not end Plain. A hit in the Function line's
        ' trailing comment belongs to Calc, and a Property Get is named Get Total.
        Assert.Equal({"||", "Plain|(無)|", "Plain|(無)|", "||", "Calc|Public|", "Get Total|Public|"},
                     Search(Nothing, "KW").Hits.Select(Function(r) r(5) & "|" & r(6) & "|"))
    End Sub

    <Fact>
    Public Sub PreviousAndNextLinesJoinTheHit()
        Make("Book1.xlsm", "a = 1", "b = Kw", "c = 3", "d = Kw")
        ' Each hit keeps its own line number. Neighbouring lines are joined with LF, and the hit
        ' on the last line has only its previous line.
        Assert.Equal({"2:a = 1" & vbLf & "b = Kw" & vbLf & "c = 3", "4:c = 3" & vbLf & "d = Kw"},
                     LinesAndTexts(Search(Sub(d) d.prpPrevNext = True, "KW")))
    End Sub

    <Fact>
    Public Sub TextOverTheCellLimitIsCut()
        Dim strLong As String = "x = Kw" & New String("y"c, 1000)
        Make("Book1.xlsm", strLong)
        ' The line is 6 + 1000 = 1006 characters long; the cell gets the first 906 and four dots,
        ' 910 in all.
        Assert.Equal(strLong.Substring(0, 906) & "....", Search(Nothing, "KW").Hits.Single()(7))
    End Sub

    <Fact>
    Public Sub FilesAreChosenByTypeAndListedWithFolderAndModuleState()
        Make("A.XLSM", "x = Kw")
        Make("b.xlsx", "x = Kw")
        Make(Path.Combine("sub", "c.xla"), "x = Kw")
        Make(Path.Combine("sub", "deep", "d.xls"), "x = 1", "y = Kw")
        MakeWorkbook(Path.Combine(m_strRoot, "e.xlam"), "Module1", "Option Explicit", "Module2", "x = 1")
        File.WriteAllText(Path.Combine(m_strRoot, "f.xlsb"), "not a workbook")
        ' With .xla off, sub/c.xla is skipped, and b.xlsx is never a target. A.XLSM matches
        ' despite its upper-case extension, and sub/deep is searched too.
        Dim objResult As Result = Search(Sub(d) d.prpExtXla = False, "KW")
        Assert.Equal({"|A.XLSM|1", Path.Combine("sub", "deep") & "|d.xls|2"},
                     objResult.Hits.Select(Function(r) r(1) & "|" & r(2) & "|" & r(4)).OrderBy(Function(t) t))
        ' The states list each module with its hit count, with the last cell shown as X when an
        ' error is recorded. e.xlam shows only Module2 with 0, and the unreadable f.xlsb has no
        ' module.
        Assert.Equal({"|A.XLSM|Module1|1|", "|e.xlam|Module2|0|", "|f.xlsb||0|X", Path.Combine("sub", "deep") & "|d.xls|Module1|1|"},
                     objResult.States.Select(Function(r) String.Join("|", r.Skip(1).Take(4)) & "|" & If(r(5) = "", "", "X")).OrderBy(Function(t) t))
        ' The folders and files differ here, so neither column is hidden.
        Assert.Equal("", objResult.HiddenColumns)
    End Sub

    <Fact>
    Public Sub FolderAndFileColumnsHideWhenTheyHoldOneValue()
        Make("a.xlsm", "x = Kw")
        ' One file at the root gives a single folder value and a single file value, hiding B and
        ' C; a second file at the root hides only B.
        Assert.Equal("BC", Search(Nothing, "KW").HiddenColumns)
        Make("b.xlsm", "x = Kw")
        Assert.Equal("B", Search(Nothing, "KW").HiddenColumns)
    End Sub

    <Fact>
    Public Sub FolderWithoutTargetFilesShowsAMessageAndReturnsZero()
        File.WriteAllText(Path.Combine(m_strRoot, "a.txt"), "x = Kw")
        Dim objResult As Result = Search(Nothing, "KW")
        ' A .txt file is not a target, so the message is shown, 0 is returned and no Excel is left
        ' to read.
        Assert.Equal({"指定のフォルダには探索対象のファイルがありません。"}, objResult.Messages)
        Assert.Equal(0, objResult.ReturnValue)
        Assert.Empty(objResult.Hits)
    End Sub
End Class
