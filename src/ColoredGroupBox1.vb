Option Explicit On

''' <summary>
''' 枠線を BorderColor で描くグループボックス
''' </summary>
Friend Class ColoredGroupBox1
    Inherits GroupBox

    '   枠線の色
    Friend Property BorderColor As Color = Color.DarkGray
    '   キャプション前後の枠線の切れ目（ピクセル）
    Friend Property AddWidth As Integer = 0
    '   枠の上端の位置（ピクセル）
    Friend Property AdjustHeight As Integer = 0

    ''' <summary>
    ''' Replaces the GroupBox's own painting: it clears to BackColor, draws the frame with a
    ''' BorderColor pen leaving a gap for the caption, then draws the caption at x = 8, y = 0.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Const scintCAPTION_LEFT As Integer = 8
        Dim objCaption As Size = TextRenderer.MeasureText(e.Graphics, Me.Text, Me.Font)
        Dim intTop As Integer = AdjustHeight
        ' Width - 1 and Height - 1 put the right and bottom lines on the last pixel column and row
        ' inside the control.
        Dim intRight As Integer = Me.Width - 1
        Dim intBottom As Integer = Me.Height - 1
        e.Graphics.Clear(Me.BackColor)
        Using objPen As New Pen(BorderColor)
            ' The top edge is drawn in two pieces around the measured caption, each AddWidth
            ' pixels away from it. For example, a caption 40 px wide with AddWidth 2 ends the left
            ' piece at x = 6 and starts the right piece at x = 50.
            e.Graphics.DrawLine(objPen, 0, intTop, scintCAPTION_LEFT - AddWidth, intTop)
            e.Graphics.DrawLine(objPen, scintCAPTION_LEFT + objCaption.Width + AddWidth, intTop, intRight, intTop)
            e.Graphics.DrawLine(objPen, 0, intTop, 0, intBottom)
            e.Graphics.DrawLine(objPen, intRight, intTop, intRight, intBottom)
            e.Graphics.DrawLine(objPen, 0, intBottom, intRight, intBottom)
        End Using
        ' The caption is drawn last, so it sits over anything drawn beneath it.
        TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, New Point(scintCAPTION_LEFT, 0), Me.ForeColor)
    End Sub

End Class
