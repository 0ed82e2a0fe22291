Imports ExcelVBASearchKeywords

''' <summary>The main window's jobs, driven through its controls and menus.</summary>
Public Class FormTests
    Implements IDisposable
    ''' <summary>
    ''' Runs the main window's jobs against a fresh root under the temp path, holding folders A and
    ''' B and named with a GUID in the N format (32 hex digits, no hyphens), so instances do not
    ''' share a root. xUnit makes one instance per test, so the constructor and Dispose bracket each
    ''' test. Each test does its form work inside OnUiThread and starts the window through
    ''' StartMainForm with title and folder pairs. It then checks control state, the message texts
    ''' that BoxAnswerer collects and the saved settings. Settings is the shared MySettings.Default,
    ''' so without the Reset, values that one test saves on Close would reach the next.
    ''' </summary>
    Private ReadOnly m_strRoot As String = Path.Combine(Path.GetTempPath(), "evsk" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_strFolderA As String = Path.Combine(m_strRoot, "A")
    Private ReadOnly m_strFolderB As String = Path.Combine(m_strRoot, "B")

    Public Sub New()
        ' The reset comes before any form starts, so the window reads defaults and not what an
        ' earlier test's Close saved.
        Settings.Reset()
        Directory.CreateDirectory(m_strFolderA)
        Directory.CreateDirectory(m_strFolderB)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive, so files the tests write under the root, such as keys.TXT and
        ' the xdg-open script, are removed too.
        Directory.Delete(m_strRoot, True)
    End Sub

    Private Shared ReadOnly Property Settings As Global.ExcelVBASearchKeywords.My.MySettings
        Get
            Return Global.ExcelVBASearchKeywords.My.MySettings.Default
        End Get
    End Property

    <Fact>
    Public Sub StartRestoresPlaceProfilesWithoutDuplicateFoldersAndOptions()
        OnUiThread(
            Sub()
                Settings.FormLocation = New Drawing.Point(40, 50)
                Settings.OmitComment = False
                Settings.UCase = True
                Settings.Regex = True
                Settings.CellWordWrap = True
                ' The arguments are pairs of title and then folder. "Again" repeats folder A, and
                ' the combo below lists only Alpha and Beta, so a later title for a folder already
                ' listed is left out of the list.
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm("Alpha", m_strFolderA, "Beta", m_strFolderB, "Again", m_strFolderA)
                Assert.Equal(New Drawing.Point(40, 50), frmMain.Location)
                Assert.Equal({"Alpha", "Beta"}, frmMain.CBO_SYSTEM_TITLE.Items.Cast(Of String)())
                ' With two profiles nothing is preselected; with a single profile, as in the next
                ' test, index 0 is selected.
                Assert.Equal(-1, frmMain.CBO_SYSTEM_TITLE.SelectedIndex)
                Assert.False(frmMain.CHK_OMIT_COMMENTS.Checked)
                Assert.True(frmMain.CHK_CASE.Checked AndAlso frmMain.CHK_REGEX.Checked AndAlso frmMain.CHK_WORDWRAP.Checked)
                ' The status line ends with the version in brackets, here 1.0.0.0.
                Assert.Equal("タイトル、ルートフォルダ、キーワード等を指定して「処理開始」をクリックして下さい。 (Ver1.0.0.0)",
                             frmMain.STS_STATUS.Text)
                frmMain.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub StartCentresWhenThePlaceIsOffScreenAndPreselectsTheOnlyProfile()
        OnUiThread(
            Sub()
                ' An x of -5000 puts the saved place off every screen, so the window is centred
                ' instead. For a working area at 0 that is 1920 wide and a window 800 wide, the
                ' left edge is 0 + (1920 - 800) \ 2 = 560, using integer division as the assertion
                ' does.
                Settings.FormLocation = New Drawing.Point(-5000, 10)
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm("Alpha", m_strFolderA)
                Dim rctArea As Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
                Assert.Equal(rctArea.Left + (rctArea.Width - frmMain.Width) \ 2, frmMain.Left)
                Assert.Equal(0, frmMain.CBO_SYSTEM_TITLE.SelectedIndex)
                Assert.Equal(m_strFolderA, frmMain.CCN_PATHNAME.PathName)
                ' When the only profile is preselected, its folder is filled in and focus goes to
                ' the keyword grid.
                Assert.Same(frmMain.DGV_KEYWORDS, frmMain.ActiveControl)
                frmMain.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub ChoosingATitleFillsItsFolderAndOffersDeletion()
        OnUiThread(
            Sub()
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm("Alpha", m_strFolderA, "Beta", m_strFolderB)
                ' The delete menu stays hidden until a title is chosen, and choosing Beta fills in
                ' folder B.
                Assert.False(frmMain.MNU_DELETE_TITLE.Visible)
                frmMain.CBO_SYSTEM_TITLE.SelectedIndex = 1
                Assert.Equal(m_strFolderB, frmMain.CCN_PATHNAME.PathName)
                Assert.True(frmMain.MNU_DELETE_TITLE.Visible)
                frmMain.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub FolderDroppedOnTheWindowOrTheBoxIsTakenAndSeveralItemsAreRefused()
        OnUiThread(
            Sub()
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm()
                Drop(frmMain, m_strFolderA)
                Assert.Equal(m_strFolderA, frmMain.CCN_PATHNAME.PathName)
                Drop(frmMain.CCN_PATHNAME, m_strFolderB)
                Assert.Equal(m_strFolderB, frmMain.CCN_PATHNAME.PathName)
                Using objBoxes As New BoxAnswerer()
                    ' Two items dropped on either target each give the same refusal, and the
                    ' folder stays at B.
                    Drop(frmMain, m_strFolderA, m_strFolderB)
                    Drop(frmMain.CCN_PATHNAME, m_strFolderA, m_strFolderB)
                    Assert.Equal({"１フォルダのみドラッグして下さい。", "１フォルダのみドラッグして下さい。"}, objBoxes.Texts)
                End Using
                Assert.Equal(m_strFolderB, frmMain.CCN_PATHNAME.PathName)
                frmMain.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub PasteTakesTheNonEmptyClipboardLinesAndADroppedTextFileEveryLine()
        Dim strText As String = Path.Combine(m_strRoot, "keys.TXT")
        ' The file holds Cells, an empty line and Range, then a final CR LF that adds no line, so
        ' the drop below gives three rows, including the empty one.
        File.WriteAllText(strText, "Cells" & vbCrLf & vbCrLf & "Range" & vbCrLf)
        OnUiThread(
            Sub()
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm()
                SetKeywords(frmMain, "old")
                ' Here the empty lines are dropped, a lone CR also ends a line, and the paste
                ' replaces the earlier keyword old, giving Range, Cells and Value.
                Clipboard.SetText("Range" & vbCrLf & vbCrLf & "Cells" & vbCr & vbCr & "Value")
                frmMain.CMS_PASTE.PerformClick()
                Raise(frmMain.DGV_KEYWORDS, "OnLeave", EventArgs.Empty)
                Assert.Equal({"Range", "Cells", "Value"}, Keywords(frmMain))
                ' Dropping the file replaces the pasted rows rather than adding to them.
                Drop(frmMain.DGV_KEYWORDS, strText)
                Raise(frmMain.DGV_KEYWORDS, "OnLeave", EventArgs.Empty)
                Assert.Equal({"Cells", "", "Range"}, Keywords(frmMain))
                frmMain.Close()
            End Sub)
    End Sub

    Private Shared Function Keywords(frmMain As frmExcelVBASearchKeywords) As String()
        ' Skips the grid's new-row placeholder and turns an empty cell's Nothing into "", so an
        ' empty line reads back as an empty string.
        Return frmMain.DGV_KEYWORDS.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).
            Select(Function(r) If(CStr(r.Cells(0).Value), "")).ToArray()
    End Function

    <Fact>
    Public Sub ClearKeywordsAsksAndEmptiesTheGridOnlyOnYes()
        OnUiThread(
            Sub()
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm()
                SetKeywords(frmMain, "Range", "Cells")
                Raise(frmMain.DGV_KEYWORDS, "OnLeave", EventArgs.Empty)
                ' The answers are used in order. No to the first confirmation keeps both rows, and
                ' Yes to the second empties the grid, with exactly two questions asked.
                Using objBoxes As New BoxAnswerer(DialogResult.No, DialogResult.Yes)
                    frmMain.MNU_CLEAR_KEYWORD.PerformClick()
                    Assert.Equal({"Range", "Cells"}, Keywords(frmMain))
                    ' Pumping between the clicks lets the second one count as a new click rather
                    ' than a repeat within the double-click time.
                    Pump()
                    frmMain.MNU_CLEAR_KEYWORD.PerformClick()
                    Assert.Empty(Keywords(frmMain))
                    Assert.Equal(2, objBoxes.Texts.Count)
                End Using
                frmMain.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub DeleteTitleRemovesTheProfileClearsTheFormAndIsSavedOnClose()
        OnUiThread(
            Sub()
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm("Alpha", m_strFolderA, "Beta", m_strFolderB)
                frmMain.CBO_SYSTEM_TITLE.SelectedIndex = 0
                ' Yes deletes Alpha. The second deletion, now of Beta at index 0, is answered No,
                ' so Beta survives and is what Close saves.
                Using objBoxes As New BoxAnswerer(DialogResult.Yes, DialogResult.No)
                    frmMain.MNU_DELETE_TITLE.PerformClick()
                    Assert.Equal("システムタイトル「Alpha」を削除します。" & vbCrLf & "よろしいですね？", objBoxes.Texts.Single())
                    Assert.Equal({"Beta"}, frmMain.CBO_SYSTEM_TITLE.Items.Cast(Of String)())
                    ' Deleting a profile also clears the folder box.
                    Assert.Equal("", frmMain.CCN_PATHNAME.PathName)
                    ' Once the form is idle again after the deletion, the menu takes clicks as before.
                    Pump()
                    frmMain.CBO_SYSTEM_TITLE.SelectedIndex = 0
                    frmMain.MNU_DELETE_TITLE.PerformClick()
                    Assert.Equal(2, objBoxes.Texts.Count)
                End Using
                frmMain.Close()
                ' Only Beta and its folder are saved, so the deletion reached the settings on
                ' Close.
                Assert.Equal({"Beta"}, Settings.SystemTitle.Cast(Of String)())
                Assert.Equal({m_strFolderB}, Settings.RootPathname.Cast(Of String)())
            End Sub)
    End Sub

    <Fact>
    Public Sub CloseWithoutChangeKeepsTheSavedProfilesAndOptions()
        OnUiThread(
            Sub()
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm("Alpha", m_strFolderA, "Again", m_strFolderA)
                ' Checking Case without starting a search does not save it, so UCase stays False,
                ' while the window's place is saved on Close. The saved titles keep both Alpha and
                ' Again, although Again shares Alpha's folder.
                frmMain.CHK_CASE.Checked = True
                frmMain.Close()
                Assert.Equal({"Alpha", "Again"}, Settings.SystemTitle.Cast(Of String)())
                Assert.False(Settings.UCase)
                Assert.Equal(frmMain.Location, Settings.FormLocation)
            End Sub)
    End Sub

    <Fact>
    Public Sub EscClosesTheWindow()
        OnUiThread(
            Sub()
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm()
                ' Escape handed to ProcessDialogKey must close and dispose the window.
                Raise(frmMain, "ProcessDialogKey", Keys.Escape)
                Assert.True(frmMain.IsDisposed)
            End Sub)
    End Sub

    <Fact>
    Public Sub GuideOpensThroughXdgOpenAndAFailureToOpenItShowsAMessage()
        ' The guide text file sits beside the application's assembly and must begin with its
        ' title.
        Dim strGuide As String = Path.Combine(Path.GetDirectoryName(GetType(frmExcelVBASearchKeywords).Assembly.Location), "ExcelVBAキーワード使用一覧.txt")
        Assert.StartsWith("ExcelVBAキーワード使用一覧", File.ReadAllText(strGuide))
        ' A recording xdg-open first on PATH stands for the desktop's opener.
        Dim strRecord As String = Path.Combine(m_strRoot, "opened")
        ' The script writes its first argument, the path it was asked to open, into the record
        ' file; the quotes around $1 keep a path that contains spaces as one argument.
        File.WriteAllText(Path.Combine(m_strRoot, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > '" & strRecord & "'" & vbLf)
        ' Without the execute bit, the script could not be run from PATH.
        Process.Start("chmod", "+x " & Path.Combine(m_strRoot, "xdg-open")).WaitForExit()
        Dim strPath As String = Environment.GetEnvironmentVariable("PATH")
        ' The colon is the Unix PATH separator. The original PATH is restored in Finally even when
        ' an assertion fails.
        Environment.SetEnvironmentVariable("PATH", m_strRoot & ":" & strPath)
        Try
            OnUiThread(
                Sub()
                    Dim frmMain As frmExcelVBASearchKeywords = StartMainForm()
                    Using objBoxes As New BoxAnswerer()
                        frmMain.MNU_GUIDE.PerformClick()
                        ' The opener runs as a separate process, so the test pumps messages for up
                        ' to ten seconds until the record file holds text.
                        Dim datLimit As Date = Date.Now.AddSeconds(10)
                        Do Until File.Exists(strRecord) AndAlso File.ReadAllText(strRecord) <> "" OrElse Date.Now > datLimit
                            Pump()
                        Loop
                        ' echo adds a newline, which TrimEnd removes before the comparison with
                        ' the guide's full path.
                        Assert.Equal(strGuide, File.ReadAllText(strRecord).TrimEnd())
                        Assert.Empty(objBoxes.Texts)

                        ' With the guide moved away, opening it must fail and show exactly one
                        ' non-empty message. The Finally puts the file back so that later runs
                        ' find it.
                        File.Move(strGuide, strGuide & ".moved")
                        Try
                            ' Past the double-click time, so this click is not taken as a repeat.
                            Pump()
                            frmMain.MNU_GUIDE.PerformClick()
                            Assert.NotEmpty(objBoxes.Texts.Single())
                        Finally
                            File.Move(strGuide & ".moved", strGuide)
                        End Try
                    End Using
                    frmMain.Close()
                End Sub)
        Finally
            Environment.SetEnvironmentVariable("PATH", strPath)
        End Try
    End Sub

    <Fact>
    Public Sub ElapsedTimeMessageClosesItself()
        OnUiThread(
            Sub()
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm()
                Dim objWatch As Stopwatch = Stopwatch.StartNew()
                ' The argument 1, together with the 900 to 5000 ms bounds, means the box closes on
                ' its own after about a second without being answered; the upper bound leaves room
                ' for a slow machine.
                MessageBox2.DialogShowTm(frmMain, "処理が終了しました。", 1, "ExcelVBAキーワード使用一覧",
                                         MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Assert.InRange(objWatch.ElapsedMilliseconds, 900, 5000)
                frmMain.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub ClicksBeforeTheWindowIsShownOrRepeatedWithinTheDoubleClickTimeAreIgnored()
        OnUiThread(
            Sub()
                ' The form is made but not shown, so the first click gives no message. The two
                ' quick clicks after Show give one message, and one more click after Pump gives
                ' the second.
                Dim frmMain As New frmExcelVBASearchKeywords()
                Using objBoxes As New BoxAnswerer()
                    frmMain.BTN_OK.PerformClick()
                    frmMain.Show()
                    Pump()
                    frmMain.BTN_OK.PerformClick()
                    frmMain.BTN_OK.PerformClick()
                    Pump()
                    Assert.Single(objBoxes.Texts)
                    frmMain.BTN_OK.PerformClick()
                    Pump()
                    Assert.Equal(2, objBoxes.Texts.Count)
                End Using
                frmMain.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub CheckListsEveryProblemInOneMessage()
        OnUiThread(
            Sub()
                Dim frmMain As frmExcelVBASearchKeywords = StartMainForm()
                ' Every control in GRB_MODE is taken as a CheckBox, so another kind of control
                ' there would make this loop throw InvalidCastException. Unchecking them all
                ' brings the missing file-type line.
                For Each objCheck As CheckBox In frmMain.GRB_MODE.Controls
                    objCheck.Checked = False
                Next
                Using objBoxes As New BoxAnswerer()
                    ' With everything blank, all four missing items come in a single message
                    ' rather than one box each.
                    frmMain.BTN_OK.PerformClick()
                    Pump()
                    frmMain.CBO_SYSTEM_TITLE.Text = "Alpha"
                    frmMain.CCN_PATHNAME.PathName = Path.Combine(m_strRoot, "missing")
                    frmMain.CHK_EXT_XLSB.Checked = True
                    ' Range and RANGE count as duplicates. The folder now fails for not existing
                    ' rather than for being empty. XLSB is checked, so no file-type line comes
                    ' back.
                    SetKeywords(frmMain, "Range", "Cells", "RANGE")
                    frmMain.BTN_OK.PerformClick()
                    Assert.Equal({"「システムタイトル」が入力されていません。" & vbCrLf &
                                  "「ルートフォルダ」が指定されていません。" & vbCrLf &
                                  "「検索キーワード」が指定されていません。" & vbCrLf &
                                  "「検索ファイル種別」が指定されていません。",
                                  "「ルートフォルダ」が存在しません。" & vbCrLf &
                                  "「検索キーワード」が重複しています。"}, objBoxes.Texts)
                End Using
                frmMain.Close()
            End Sub)
    End Sub
End Class
