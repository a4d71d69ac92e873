''' <summary>
''' Small modeless "please wait" window shown over a form while a long export runs on the UI
''' thread. Callers show it, call Application.DoEvents so it paints, and close it before any
''' message of their own.
''' </summary>
Public Class FrmPleaseWait
    Inherits Form

    Private ReadOnly lblMessage As Label

    Public Sub New(messageText As String, titleText As String)
        Text = If(titleText, "")
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(380, 110)
        BackColor = Color.White
        RightToLeft = RightToLeft.Yes
        Font = New Font("Cairo", 10.0F, FontStyle.Regular)
        UseWaitCursor = True

        lblMessage = New Label() With {
            .Dock = DockStyle.Fill,
            .Text = If(messageText, ""),
            .ForeColor = Color.FromArgb(8, 31, 78),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Padding = New Padding(12)
        }
        Controls.Add(lblMessage)
    End Sub

    ''' <summary>
    ''' The owner may be a form or any control on it (a grid, for example); the window is centred
    ''' on that control's form. Without a form it is centred on the screen.
    ''' </summary>
    Public Shared Function ShowWait(owner As Control, messageText As String, titleText As String) As FrmPleaseWait
        Dim wait As New FrmPleaseWait(messageText, titleText)
        Dim ownerForm As Form = If(owner Is Nothing, Nothing, owner.FindForm())

        If ownerForm IsNot Nothing AndAlso ownerForm.Visible Then
            ' Show(owner) does not honour CenterParent, so the position is worked out here.
            wait.StartPosition = FormStartPosition.Manual
            wait.Location = New Point(ownerForm.Left + (ownerForm.Width - wait.Width) \ 2,
                                      ownerForm.Top + (ownerForm.Height - wait.Height) \ 2)
            wait.Show(ownerForm)
        Else
            wait.StartPosition = FormStartPosition.CenterScreen
            wait.Show()
        End If

        wait.Refresh()
        Return wait
    End Function

    ''' <summary>
    ''' Safe to call with Nothing or with a window that is already closed.
    ''' </summary>
    Public Shared Sub CloseWait(wait As FrmPleaseWait)
        If wait Is Nothing OrElse wait.IsDisposed Then Return
        wait.Close()
    End Sub

End Class
