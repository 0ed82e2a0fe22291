Imports ExcelVBASearchKeywords

Public Class SearchTests
    Implements IDisposable
    Private ReadOnly m_strRoot As String = Path.Combine(Path.GetTempPath(), "evsk" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_strRoot, True)
    End Sub

    <Fact>
    Public Sub StartSearchShowsHitsOfEveryWorkbookTypeInExcel()
        MakeWorkbook(Path.Combine(m_strRoot, "Book1.xlsm"), "Module1",
                     "Attribute VB_Name = ""Module1""" & vbCrLf & "Option Explicit" & vbCrLf & "Sub Main()" & vbCrLf & "    Range(""A1"").Value = 1" & vbCrLf & "End Sub")
        MakeWorkbook(Path.Combine(m_strRoot, "sub", "Book2.xls"), "Sheet1", "Private Function 計算(x)" & vbCrLf & "    計算 = Range(x)" & vbCrLf & "End Function")
        MakeWorkbook(Path.Combine(m_strRoot, "sub", "Add.xla"), "modAdd", "Sub A()" & vbCrLf & "Range")
        MakeWorkbook(Path.Combine(m_strRoot, "Add.xlam"), "modX", "Range")
        MakeWorkbook(Path.Combine(m_strRoot, "Bin.xlsb"), "modY", "x = Range")
        File.WriteAllText(Path.Combine(m_strRoot, "broken.xlsm"), "not a workbook")
        OnUiThread(
            Sub()
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm()
                frmMain.CBO_SYSTEM_TITLE.Text = "Test"
                frmMain.CCN_PATHNAME.PathName = m_strRoot
                SetKeywords(frmMain, "range")
                Using objBoxes As New BoxAnswerer(DialogResult.Yes)
                    frmMain.BTN_OK.PerformClick()
                    Assert.Single(objBoxes.Texts)
                End Using
                Dim objExcel As Object = RunningExcel()
                Dim objBook As Object = objExcel.Workbooks(1)
                Dim tblHit As List(Of String()) = SheetRows(objBook.Worksheets(1), 8)
                Assert.Equal("検索結果一覧", objBook.Worksheets(1).Name)
                Dim tblState0 As List(Of String()) = SheetRows(objBook.Worksheets(2), 6)
                File.WriteAllText("/tmp/dump.txt", String.Join(vbLf, tblHit.Select(Function(r) String.Join("|", r))) & vbLf & vbLf & String.Join(vbLf, tblState0.Select(Function(r) String.Join("|", r))))
                Assert.Equal(5, tblHit.Count)
                Dim tblState As List(Of String()) = SheetRows(objBook.Worksheets(2), 6)
                Assert.Equal(6, tblState.Count)
                objExcel.Quit()
                frmMain.Close()
            End Sub)
    End Sub
End Class
