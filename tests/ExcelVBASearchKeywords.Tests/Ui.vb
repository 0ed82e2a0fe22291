Imports System.Reflection
Imports System.Threading
Imports ExcelVBASearchKeywords

' Windows Forms runs one window thread at a time here.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's forms as the program does: on one STA thread with a message loop, answering
''' MessageBox2's modal boxes as a user would.
''' </summary>
Public Module Ui

    Public Sub OnUiThread(objBody As Action)
        Dim objError As Exception = Nothing
        Dim objThread As New Thread(
            Sub()
                Try
                    objBody()
                Catch ex As Exception
                    objError = ex
                End Try
            End Sub)
        objThread.SetApartmentState(ApartmentState.STA)
        objThread.Start()
        objThread.Join()
        If objError IsNot Nothing Then Throw New Exception(objError.ToString(), objError)
    End Sub

    ''' <summary>
    ''' Lets the message loop run, e.g. past the double-click time the form keeps, then go idle as
    ''' Application.Run does when no message waits (DoEvents alone raises no Idle under Mono).
    ''' </summary>
    Public Sub Pump(Optional intMilliseconds As Integer = 0)
        If intMilliseconds = 0 Then intMilliseconds = SystemInformation.DoubleClickTime + 100
        Dim objWatch As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While objWatch.ElapsedMilliseconds < intMilliseconds
        GetType(Application).GetMethod("RaiseIdle", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).
            Invoke(Nothing, {EventArgs.Empty})
    End Sub

    ''' <summary>Starts the main window from the given profiles (title, folder, …) as saved settings.</summary>
    Public Function StartMainForm(ParamArray tblProfile() As String) As frmExcelVBASearchKeywords
        Dim objSettings As Global.ExcelVBASearchKeywords.My.MySettings = Global.ExcelVBASearchKeywords.My.MySettings.Default
        objSettings.UpgradeRequired = False
        If tblProfile.Length > 0 Then
            objSettings.SystemTitle = New Specialized.StringCollection
            objSettings.RootPathname = New Specialized.StringCollection
            For ii As Integer = 0 To tblProfile.Length - 1 Step 2
                objSettings.SystemTitle.Add(tblProfile(ii))
                objSettings.RootPathname.Add(tblProfile(ii + 1))
            Next
        End If
        Dim frmMain As New frmExcelVBASearchKeywords()
        frmMain.Show()
        Pump()
        Return frmMain
    End Function

    Public Sub SetKeywords(frmMain As frmExcelVBASearchKeywords, ParamArray tblKeyword() As String)
        frmMain.DGV_KEYWORDS.Rows.Clear()
        ' Typed as a user does: each keyword into the new row's cell, the edit ended by leaving it.
        With frmMain.DGV_KEYWORDS
            For ii As Integer = 0 To tblKeyword.Length - 1
                .CurrentCell = .Rows(ii).Cells(0)
                .BeginEdit(True)
                .EditingControl.Text = tblKeyword(ii)
                .NotifyCurrentCellDirty(True)
                .EndEdit()
            Next
            .CurrentCell = Nothing
        End With
    End Sub

    ''' <summary>Raises one of the control's events as Windows Forms does, e.g. "OnLeave".</summary>
    Public Sub Raise(objControl As Control, strMethod As String, objArgs As Object)
        objControl.GetType().GetMethod(strMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(objControl, {objArgs})
    End Sub

    ''' <summary>Drops the given files or folders on the control.</summary>
    Public Sub Drop(objControl As Control, ParamArray tblPath() As String)
        Dim objData As New DataObject(DataFormats.FileDrop, tblPath)
        Raise(objControl, "OnDragDrop", New DragEventArgs(objData, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.None))
    End Sub

    ''' <summary>The running Excel stand-in that the search showed, or Nothing.</summary>
    Public Function RunningExcel() As Object
        Try
            Return GetObject(, "Excel.Application")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub QuitAllExcel()
        Dim objExcel As Object = RunningExcel()
        Do While objExcel IsNot Nothing
            objExcel.Quit()
            objExcel = RunningExcel()
        Loop
    End Sub

    ''' <summary>Data rows of a result sheet from row 2 on, each cell as text, columns A..lastColumn.</summary>
    Public Function SheetRows(objSheet As Object, intLastColumn As Integer) As List(Of String())
        Dim tblRow As New List(Of String())
        Dim intRow As Integer = 2
        ' Column A holds =ROW()-1 in the header's row and below, so a data row is one with any other value.
        Do While Enumerable.Range(2, intLastColumn - 1).Any(Function(c) objSheet.Cells(intRow, c).Value IsNot Nothing)
            Dim tblCell(intLastColumn - 1) As String
            For intCol As Integer = 1 To intLastColumn
                tblCell(intCol - 1) = CStr(objSheet.Cells(intRow, intCol).Value) & ""
            Next
            tblRow.Add(tblCell)
            intRow += 1
        Loop
        Return tblRow
    End Function
End Module

''' <summary>Answers each MessageBox2 box in turn and keeps its text.</summary>
Public Class BoxAnswerer
    Implements IDisposable
    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly m_objTimer As New System.Windows.Forms.Timer With {.Interval = 50}
    Private ReadOnly m_tblAnswer As Queue(Of DialogResult)

    Public Sub New(ParamArray tblAnswer() As DialogResult)
        m_tblAnswer = New Queue(Of DialogResult)(tblAnswer)
        AddHandler m_objTimer.Tick, AddressOf Answer
        m_objTimer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each objForm As Form In Application.OpenForms
            If objForm.GetType().Name = "MessageBoxForm" AndAlso objForm.Visible AndAlso objForm.DialogResult = DialogResult.None Then
                Dim objText As FieldInfo = objForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Texts.Add(CStr(objText.GetValue(objForm)))
                objForm.DialogResult = If(m_tblAnswer.Count > 0, m_tblAnswer.Dequeue(), DialogResult.OK)
                Exit For
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_objTimer.Dispose()
    End Sub
End Class
