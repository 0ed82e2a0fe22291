Option Explicit On

''' <summary>
''' オーナーフォームの上に出すモーダルのメッセージボックス
''' </summary>
Friend Class MessageBox2

    '   メッセージボックスを表示する
    Friend Shared Function DialogShow(ByVal objOwner As IWin32Window, ByVal strText As String, _
                                      ByVal strCaption As String, ByVal intButtons As MessageBoxButtons, _
                                      ByVal intIcon As MessageBoxIcon, _
                                      ByVal intDefaultButton As MessageBoxDefaultButton) As DialogResult
        ' Passing the owner makes the box modal to that window. The call blocks until a button is
        ' chosen.
        Return MessageBox.Show(objOwner, strText, strCaption, intButtons, intIcon, intDefaultButton)
    End Function

    '   指定秒数で自動的に閉じるメッセージボックスを表示する
    Friend Shared Function DialogShowTm(ByVal objOwner As IWin32Window, ByVal strText As String, _
                                        ByVal intSeconds As Integer, ByVal strCaption As String, _
                                        ByVal intButtons As MessageBoxButtons, ByVal intIcon As MessageBoxIcon, _
                                        ByVal intDefaultButton As MessageBoxDefaultButton) As DialogResult
        ' Interval is in milliseconds. Math.Max keeps it at least 1, because a Windows Forms Timer
        ' rejects values below 1, so a zero or negative intSeconds fires on the first possible
        ' tick. Ticks arrive on the UI thread while the modal box's message loop runs.
        Using objTimer As New Timer With {.Interval = Math.Max(intSeconds * 1000, 1)}
            AddHandler objTimer.Tick, _
                Sub()
                    ' 表示中のメッセージボックス（キャプションが一致するモーダルフォーム）を閉じる
                    For Each objForm As Form In Application.OpenForms
                        ' The first open form that is modal and whose Text equals strCaption is
                        ' closed. The timer is stopped only when such a form is found; otherwise
                        ' the handler runs again every interval until the Using block disposes the
                        ' timer.
                        If objForm.Modal AndAlso objForm.Text = strCaption Then
                            objTimer.Stop()
                            objForm.Close()
                            Exit For
                        End If
                    Next
                End Sub
            objTimer.Start()
            ' DialogShow blocks here, so the timer lives for as long as the box is shown. It is
            ' disposed once the result has been returned.
            Return DialogShow(objOwner, strText, strCaption, intButtons, intIcon, intDefaultButton)
        End Using
    End Function

End Class
