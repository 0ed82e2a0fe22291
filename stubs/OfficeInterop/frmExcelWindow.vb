' Stand-in for Excel's own window (no Excel here): one plain window whose title starts with the
' application's Caption, a tab per worksheet of each open workbook with its cell values in a grid,
' hidden columns hidden. Closing it quits that instance.
Imports System.Drawing

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' GP_ShowBooks rebuilds every tab from the application's workbooks, leaves the title on the
    ''' last workbook's name and selects each book's active sheet; FP_MakeGrid sizes the grid to the
    ''' largest row and column decoded from the cell keys, and its cells are read-only, unlike
    ''' Excel's.
    ''' </summary>
    Friend Class frmExcelWindow
        Inherits Form
        Private ReadOnly m_objApp As Application
        Private ReadOnly m_objTabs As New TabControl With {.Dock = DockStyle.Fill}

        Friend Sub New(objApp As Application)
            m_objApp = objApp
            Size = New Size(900, 600)
            Controls.Add(m_objTabs)
        End Sub

        Friend Sub GP_ShowBooks()
            m_objTabs.TabPages.Clear()
            Text = m_objApp.Caption
            For Each objBook As Workbook In m_objApp.Workbooks
                Text = m_objApp.Caption & " - " & objBook.Name
                For Each objSheet As Worksheet In objBook.Worksheets.m_tblSheet
                    Dim objPage As New TabPage("[" & objBook.Name & "]" & objSheet.Name)
                    objPage.Controls.Add(FP_MakeGrid(objSheet))
                    m_objTabs.TabPages.Add(objPage)
                    If objSheet Is objBook.m_objActiveSheet Then m_objTabs.SelectedTab = objPage
                Next
            Next
        End Sub

        Private Function FP_MakeGrid(objSheet As Worksheet) As DataGridView
            Dim intRows As Integer = 1
            Dim intCols As Integer = 1
            For Each lngKey As Long In objSheet.m_tblCell.Keys
                intRows = Math.Max(intRows, CInt(lngKey \ (Worksheet.g_cnsColumnCount + 1)))
                intCols = Math.Max(intCols, CInt(lngKey Mod (Worksheet.g_cnsColumnCount + 1)))
            Next
            Dim objGrid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True,
                .AllowUserToAddRows = False, .ColumnCount = intCols, .RowCount = intRows}
            For intCol As Integer = 1 To intCols
                Dim strName As String = String.Empty
                Dim intRest As Integer = intCol
                Do While intRest > 0
                    strName = ChrW(AscW("A"c) + (intRest - 1) Mod 26) & strName
                    intRest = (intRest - 1) \ 26
                Loop
                objGrid.Columns(intCol - 1).HeaderText = strName
                objGrid.Columns(intCol - 1).Visible = Not objSheet.m_tblHidden.Contains(intCol)
            Next
            For Each objCell As KeyValuePair(Of Long, Object) In objSheet.m_tblCell
                Dim intRow As Integer = CInt(objCell.Key \ (Worksheet.g_cnsColumnCount + 1))
                Dim intCol As Integer = CInt(objCell.Key Mod (Worksheet.g_cnsColumnCount + 1))
                objGrid.Rows(intRow - 1).HeaderCell.Value = intRow.ToString()
                objGrid.Rows(intRow - 1).Cells(intCol - 1).Value = objCell.Value
            Next
            Return objGrid
        End Function

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            MyBase.OnFormClosed(e)
            m_objApp.Quit()
        End Sub
    End Class

End Namespace
