' Shows a borderless, right-to-left modal dialog that asks for a device name. The constructor sets
' the window's look and calls BuildUi, which builds every control in code and wires the buttons.
' BtnAdd_Click trims and checks the text; only then does it store the name in DeviceName and close
' with OK. Callers should read DeviceName only after an OK result, because both cancel paths leave
' it empty.
Imports System.Drawing
Imports System.Windows.Forms

Public Class FrmWhatsAppDeviceName

#Region "Properties"
    Private _DeviceName As String

    Public Property DeviceName() As String
        Get
            Return _DeviceName
        End Get

        Set(ByVal value As String)
            _DeviceName = value
        End Set

    End Property
#End Region

    Public Sub New()
        MyBase.New()
        ' Starting from an empty string means a cancelled dialog yields "" rather than Nothing.
        Me.DeviceName = ""

        Me.Text = ""
        Me.StartPosition = FormStartPosition.CenterParent
        ' With no border there is no system close box, so btnX supplies its own close path.
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ClientSize = New Size(430, 205)
        Me.BackColor = Color.White
        Me.RightToLeft = RightToLeft.Yes
        ' Mirroring the layout makes the X values given to SetBounds below count from the right
        ' edge.
        Me.RightToLeftLayout = True
        Me.Font = New Font("Cairo", 9)
        Me.ShowInTaskbar = False

        Me.BuildUi()
    End Sub

    Private Sub BuildUi()

        Dim card As New Panel()
        card.Dock = DockStyle.Fill
        card.BackColor = Color.White
        ' The one-pixel padding leaves a thin margin of the form around the card.
        card.Padding = New Padding(1)

        Me.Controls.Add(card)

        Dim side As New Panel()
        side.Width = 5
        side.Height = 48
        side.Left = 408
        side.Top = 18
        side.BackColor = Color.FromArgb(0, 150, 136)
        card.Controls.Add(side)


        btnX = New Button()
        btnX.Text = "×"
        btnX.Font = New Font("Segoe UI", 13)
        btnX.FlatStyle = FlatStyle.Flat
        btnX.FlatAppearance.BorderSize = 0
        btnX.BackColor = Color.White
        btnX.ForeColor = Color.FromArgb(45, 55, 70)
        btnX.SetBounds(12, 10, 34, 30)
        ' This does the same as btnCancel, so closing from the corner also returns Cancel.
        AddHandler btnX.Click, Sub()
                                   Me.DialogResult = DialogResult.Cancel
                                   Close()
                               End Sub
        card.Controls.Add(btnX)

        Dim title As New Label()
        title.Text = "إضافة جهاز واتساب"
        title.Font = New Font("Cairo", 13, FontStyle.Bold)
        title.ForeColor = Color.FromArgb(11, 42, 92)
        title.TextAlign = ContentAlignment.MiddleRight
        title.SetBounds(150, 20, 240, 35)
        card.Controls.Add(title)

        Dim subTitle As New Label()
        subTitle.Text = "أدخل اسمًا واضحًا للجهاز"
        subTitle.Font = New Font("Cairo", 8.5F)
        subTitle.ForeColor = Color.FromArgb(115, 125, 140)
        subTitle.TextAlign = ContentAlignment.MiddleRight
        subTitle.SetBounds(150, 52, 240, 25)
        card.Controls.Add(subTitle)

        txtName = New TextBox()
        txtName.Font = New Font("Cairo", 10)
        txtName.RightToLeft = RightToLeft.Yes
        txtName.TextAlign = HorizontalAlignment.Right
        txtName.BorderStyle = BorderStyle.FixedSingle
        txtName.SetBounds(40, 92, 350, 36)
        card.Controls.Add(txtName)

        btnAdd = New Button()
        btnAdd.Text = "إضافة"
        btnAdd.Font = New Font("Cairo", 9, FontStyle.Bold)
        btnAdd.BackColor = Color.FromArgb(11, 42, 92)
        btnAdd.ForeColor = Color.White
        btnAdd.FlatStyle = FlatStyle.Flat
        btnAdd.FlatAppearance.BorderSize = 0
        btnAdd.SetBounds(265, 150, 125, 34)
        AddHandler btnAdd.Click, AddressOf BtnAdd_Click
        card.Controls.Add(btnAdd)

        btnCancel = New Button()
        btnCancel.Text = "إلغاء"
        btnCancel.Font = New Font("Cairo", 9, FontStyle.Bold)
        btnCancel.BackColor = Color.FromArgb(105, 115, 130)
        btnCancel.ForeColor = Color.White
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.FlatAppearance.BorderSize = 0
        btnCancel.SetBounds(130, 150, 125, 34)
        AddHandler btnCancel.Click, Sub()
                                        Me.DialogResult = DialogResult.Cancel
                                        Close()
                                    End Sub
        card.Controls.Add(btnCancel)

        ' Enter runs BtnAdd_Click, so the same validation applies, and Esc clicks btnCancel.
        AcceptButton = btnAdd
        CancelButton = btnCancel
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As EventArgs)
        ' Trimming makes whitespace-only input count as empty, and "  Phone 1 " is stored as
        ' "Phone 1".
        Dim val As String = txtName.Text.Trim()

        If val = "" Then
            AppMsg.Warning("أدخل اسم الجهاز.")
            txtName.Focus()
            ' Returning here keeps the dialog open with its result unchanged, so the user can
            ' correct the name.
            Exit Sub
        End If
        Me.DeviceName = val
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
