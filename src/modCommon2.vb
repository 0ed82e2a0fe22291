Option Explicit On

''' <summary>
''' Holds state shared by all forms: the owner form for dialogs, the fatal error text and the
''' horizontal DPI factor.
''' </summary>
Module modCommon2
    '
    '   共通操作モジュール（フォーム・メッセージ・表示幅）
    '
    'メッセージボックス等のオーナーフォーム（各フォームの Load/Activated で設定）
    Friend g_objOwnerForm As Form
    '致命的エラーのメッセージ（modAboutExcel2 が設定する）
    Friend g_strFatalErrMSG As String = String.Empty
    '画面DPIの倍率（96dpi で 1）
    Friend g_sngMagnifyingPowerX As Single = 1.0!

    '   画面DPIに合わせてフォームを拡大・縮小する（AutoScaleMode None のフォーム用）
    Friend Sub GP_AdjustFormSizeByDpi(ByVal objForm As Form)
        Dim sngPowerY As Single
        Using objGraphics As Graphics = objForm.CreateGraphics()
            ' The factor is DPI / 96; for example, 144 dpi gives 1.5. The X factor is kept
            ' globally for other code, while the Y factor is only used locally.
            g_sngMagnifyingPowerX = objGraphics.DpiX / 96.0!
            sngPowerY = objGraphics.DpiY / 96.0!
        End Using
        If g_sngMagnifyingPowerX <> 1.0! OrElse sngPowerY <> 1.0! Then
            ' Control.Scale multiplies the form and its child controls. It is skipped at 96 dpi,
            ' where both factors are 1.
            objForm.Scale(New SizeF(g_sngMagnifyingPowerX, sngPowerY))
        End If
    End Sub

    '   保存位置にフォームを表示する
    '       ptLocation  : 保存位置（既定値 0,0 は未保存）
    '       blnOwnerCenter, objOwner : 呼び出し元は False, Nothing（保存位置か画面中央）
    '   保存位置でフォーム全体がいずれかの画面の作業領域に収まらない場合は、プライマリ画面の中央に置く
    Friend Sub GP_FormAdjustLocation1(ByVal objForm As Form, ByVal ptLocation As Point, _
                                      ByVal blnOwnerCenter As Boolean, ByVal objOwner As Object)
        Dim rctForm As New Rectangle(ptLocation, objForm.Size)
        ' Point.Empty (0,0) means "never saved", so a form genuinely saved at 0,0 is centred as
        ' well.
        If ptLocation.IsEmpty = False Then
            For Each objScreen As Screen In Screen.AllScreens
                ' The whole form rectangle must lie inside a single screen's working area. A form
                ' straddling two monitors, or one on a monitor that is no longer attached, falls
                ' through to centring.
                If objScreen.WorkingArea.Contains(rctForm) Then
                    objForm.Location = ptLocation
                    Exit Sub
                End If
            Next
        End If
        Dim rctArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' The parameters blnOwnerCenter and objOwner are not read in this body. Integer division
        ' centres the form: a 1920-wide area at Left 0 and a form 800 wide give x = 560.
        objForm.Location = New Point(rctArea.Left + (rctArea.Width - objForm.Width) \ 2, _
                                     rctArea.Top + (rctArea.Height - objForm.Height) \ 2)
    End Sub

    '   メッセージを改行で区切って追加する
    Friend Sub GP_AppendMessage(ByRef strMSG As String, ByVal strAdd As String)
        ' strMSG is passed ByRef, so the caller's string grows. An empty message gets no leading
        ' line break.
        If strMSG.Length <> 0 Then
            strMSG &= vbCrLf
        End If
        strMSG &= strAdd
    End Sub

    '   テキストボックスの幅に表示できる（半角）文字数
    Friend Function FP_GetLengthShowable(ByVal objTB As TextBox) As Integer
        Const scintSAMPLE As Integer = 10
        ' Ten zeros are measured without padding to estimate one half-width character. For
        ' example, if they measure 70 px, a 210 px box gives 210 * 10 \ 70 = 30. Math.Max avoids
        ' dividing by zero.
        Dim intWidth As Integer = TextRenderer.MeasureText(New String("0"c, scintSAMPLE), objTB.Font, _
                                    Size.Empty, TextFormatFlags.NoPadding).Width
        Return objTB.Width * scintSAMPLE \ Math.Max(intWidth, 1)
    End Function

    '   パス名を指定文字数に収める（中間を"..."で省略し、ファイル名は残す）
    '       例：("C:\aaa\bbb\ccc\file.xls", 16) → "C:\a...\file.xls"
    Friend Function FP_GetDispPathName(ByVal strPathName As String, ByVal intLength As Integer) As String
        If strPathName.Length <= intLength Then
            Return strPathName
        End If
        Dim strTail As String = System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileName(strPathName)
        ' The 3 is reserved for the "..." marker. The tail keeps a separator and the file name.
        Dim intHead As Integer = intLength - 3 - strTail.Length
        If intHead > 0 Then
            Return strPathName.Substring(0, intHead) & "..." & strTail
        End If
        '   ファイル名も収まらない場合は末尾を残す
        Return "..." & strPathName.Substring(strPathName.Length - Math.Max(intLength - 3, 0))
    End Function

    '   プログレスバーに値を設定する（Minimum～Maximum の範囲に収める）
    Friend Sub GP_SetProgressBarValue(ByVal objBar As ProgressBar, ByVal intValue As Integer)
        ' ProgressBar.Value throws outside Minimum to Maximum. Clamping turns such values into the
        ' nearest limit.
        objBar.Value = Math.Max(objBar.Minimum, Math.Min(objBar.Maximum, intValue))
    End Sub

End Module
