' Shows a borderless modal yes/no question with a title, a message and a question-mark badge, and
' reports the answer as a Boolean. Callers can only go through the shared Ask function, because
' the constructor is private. Ask shows the dialog modally over the owner and reads resultValue
' after it closes, before disposal. Only the Yes button sets the field to True; No, the × button
' and any other way of closing leave it False.
Imports System.Drawing
Imports System.Windows.Forms

Public Class FrmZenletraConfirm
    Inherits Form

    Private resultValue As Boolean = False

    Public Shared Function Ask(owner As IWin32Window, title As String, message As String) As Boolean
        Using f As New FrmZenletraConfirm(title, message)
            f.ShowDialog(owner)
            ' The field is read inside the Using block, while the form object still exists, and
            ' the form is disposed afterwards.
            Return f.resultValue
        End Using
    End Function

    Private Sub New(title As String, message As String)

        Me.Text = ""
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ClientSize = New Size(455, 230)
        Me.BackColor = Color.White
        ' RightToLeft Yes together with RightToLeftLayout True mirrors the layout, so the X values
        ' given in BuildUi count from the right edge of the 455-wide client area.
        Me.RightToLeft = RightToLeft.Yes
        Me.RightToLeftLayout = True
        Me.Font = New Font("Cairo", 9.0F)
        Me.ShowInTaskbar = False

        BuildUi(title, message)
    End Sub

    Private Sub BuildUi(title As String, message As String)
        ' حافة برتقالية بسيطة

        ' ===== خط جانبي برتقالي فقط =====
        Dim sideBar As New Panel()
        sideBar.Width = 5
        sideBar.Height = 48
        sideBar.Left = 432
        sideBar.Top = 18
        sideBar.BackColor = Color.FromArgb(225, 145, 0)
        Me.Controls.Add(sideBar)

        ' زر الإغلاق
        Dim btnClose As New Button()
        btnClose.Text = "×"
        btnClose.Font = New Font("Segoe UI", 13.0F)
        btnClose.FlatStyle = FlatStyle.Flat
        btnClose.FlatAppearance.BorderSize = 0
        btnClose.BackColor = Color.White
        btnClose.ForeColor = Color.FromArgb(45, 55, 70)
        btnClose.SetBounds(12, 10, 34, 30)
        AddHandler btnClose.Click, Sub()
                                       resultValue = False
                                       Me.Close()
                                   End Sub
        Me.Controls.Add(btnClose)

        ' العنوان

        ' ===== العنوان واضح بخط Cairo =====
        Dim lblTitle As New Label()
        lblTitle.Text = title
        lblTitle.Font = New Font("Cairo", 13.0F, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(11, 42, 92)
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.SetBounds(180, 22, 235, 35)
        Me.Controls.Add(lblTitle)

        Dim lblIcon As New Label()
        lblIcon.Text = "?"
        lblIcon.Font = New Font("Segoe UI", 18.0F, FontStyle.Bold)
        lblIcon.ForeColor = Color.White
        lblIcon.BackColor = Color.FromArgb(0, 130, 185)
        lblIcon.TextAlign = ContentAlignment.MiddleCenter
        lblIcon.SetBounds(365, 82, 44, 44)
        Me.Controls.Add(lblIcon)

        ' النص الرئيسي
        Dim lblMsg As New Label()
        lblMsg.Text = message
        lblMsg.Font = New Font("Cairo", 9.2F)
        lblMsg.ForeColor = Color.FromArgb(65, 75, 90)
        lblMsg.TextAlign = ContentAlignment.MiddleRight
        lblMsg.SetBounds(45, 78, 305, 70)
        Me.Controls.Add(lblMsg)

        ' زر نعم
        Dim btnYes As New Button()
        btnYes.Text = "نعم"
        btnYes.Font = New Font("Cairo", 9.0F, FontStyle.Bold)
        btnYes.BackColor = Color.FromArgb(11, 42, 92)
        btnYes.ForeColor = Color.White
        btnYes.FlatStyle = FlatStyle.Flat
        btnYes.FlatAppearance.BorderSize = 0
        btnYes.SetBounds(245, 172, 120, 34)
        ' Each handler stores the answer before calling Close, so Ask finds it once ShowDialog
        ' returns.
        AddHandler btnYes.Click, Sub()
                                     resultValue = True
                                     Me.Close()
                                 End Sub
        Me.Controls.Add(btnYes)

        ' زر لا
        Dim btnNo As New Button()
        btnNo.Text = "لا"
        btnNo.Font = New Font("Cairo", 9.0F, FontStyle.Bold)
        btnNo.BackColor = Color.FromArgb(125, 130, 140)
        btnNo.ForeColor = Color.White
        btnNo.FlatStyle = FlatStyle.Flat
        btnNo.FlatAppearance.BorderSize = 0
        btnNo.SetBounds(115, 172, 120, 34)
        AddHandler btnNo.Click, Sub()
                                    resultValue = False
                                    Me.Close()
                                End Sub
        Me.Controls.Add(btnNo)
    End Sub

End Class
