' Shows the form and brings it to the front when NotifyIcon1 is clicked, hides it again on
' cmdNodisp, and makes Button1 visible when lblButton is double-clicked.
Partial Public Class albeVo
    Inherits System.Windows.Forms.Form

    Private Sub NotifyIcon1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.Click
        Me.Visible = True
        Me.Activate()
    End Sub

    Private Sub cmdNodisp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNodisp.Click
        Me.Visible = False
    End Sub

    Private Sub lblButton_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblButton.DoubleClick
        Button1.Visible = True
    End Sub

End Class
