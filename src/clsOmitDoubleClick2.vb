Option Explicit On

''' <summary>
''' クリック処理のダブルクリック（連続クリック）を抑止する
''' </summary>
Friend Class clsOmitDoubleClick2
    ''' <summary>
    ''' The form whose Enabled state GP_Idle checks.
    ''' </summary>
    Private ReadOnly m_objForm As Form
    Private m_blnShown As Boolean = False
    Private m_blnOmit As Boolean = False
    Private m_blnClicked As Boolean = False
    ''' <summary>
    ''' Environment.TickCount of the last click that was accepted.
    ''' </summary>
    Private m_intLastTick As Integer

    '   blnEnabled をフラグ（各クリック処理の実行可否）に返す
    Friend Sub New(ByVal objForm As Form, ByVal blnEnabled As Boolean, ByRef blnEnabledODC As Boolean)
        m_objForm = objForm
        ' The caller's flag receives blnEnabled through ByRef; the constructor itself does nothing
        ' else with it.
        blnEnabledODC = blnEnabled
    End Sub

    '   フォーム表示完了（それまでのクリックは無視する）
    Friend WriteOnly Property Shown As Boolean
        Set(ByVal blnValue As Boolean)
            m_blnShown = blnValue
        End Set
    End Property

    '   True：長い処理の間に溜まったクリックを、フォームが有効なアイドル状態に戻るまで無視する
    Friend WriteOnly Property OmitDoubleClick As Boolean
        Set(ByVal blnValue As Boolean)
            ' The Idle handler is attached only when the flag turns from False to True, so
            ' repeated True assignments do not attach it twice.
            If blnValue AndAlso Not m_blnOmit Then
                AddHandler Application.Idle, AddressOf GP_Idle
            End If
            m_blnOmit = blnValue
        End Set
    End Property

    Private Sub GP_Idle(ByVal sender As Object, ByVal e As EventArgs)
        ' While the form is still disabled during a long task, the handler stays attached. The
        ' first idle moment with the form enabled detaches it and stops the omitting.
        If m_objForm.Enabled Then
            RemoveHandler Application.Idle, AddressOf GP_Idle
            m_blnOmit = False
        End If
    End Sub

    '   True：無視するクリック（直前のクリックからダブルクリック時間内）
    '       blnCancel : True はキャンセル(Esc)ボタン（処理中の溜まったクリック抑止の対象外）
    Friend Function CheckDoubleClick(ByVal blnCancel As Boolean) As Boolean
        ' Clicks are ignored until Shown is set. While omitting, every click except the cancel
        ' button is ignored.
        If m_blnShown = False OrElse (m_blnOmit AndAlso blnCancel = False) Then
            Return True
        End If
        Dim intTick As Integer = Environment.TickCount
        ' Rejected clicks do not move m_intLastTick. For example, with a DoubleClickTime of 500
        ' ms, clicks at ticks 1000 and 1300 give 300 < 500, so the second is ignored, and a third
        ' click at 1600 is measured from 1000 and accepted.
        If m_blnClicked AndAlso intTick - m_intLastTick < SystemInformation.DoubleClickTime Then
            Return True
        End If
        m_blnClicked = True
        m_intLastTick = intTick
        Return False
    End Function

End Class
