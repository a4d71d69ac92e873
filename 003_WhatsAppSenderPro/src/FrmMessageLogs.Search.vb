Partial Public Class FrmMessageLogs
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The search box hint set in BuildMessageLogsLayout; NormalizeSearchPhone reads the same text
    ''' as an empty search.
    ''' </summary>
    Private Const LogSearchPlaceholder As String = "بحث ذكي: عنوان، نص الرسالة، جوال..."

    Private Sub LogSearchEnter(sender As Object, e As EventArgs)
        If txtSearchPhone.Text = LogSearchPlaceholder Then
            txtSearchPhone.Text = ""
            txtSearchPhone.ForeColor = Color.FromArgb(35, 45, 65)
        End If
    End Sub

    Private Sub LogSearchLeave(sender As Object, e As EventArgs)
        If txtSearchPhone.Text.Trim() = "" Then
            txtSearchPhone.Text = LogSearchPlaceholder
            txtSearchPhone.ForeColor = Color.FromArgb(145, 150, 160)
        End If
    End Sub

End Class
