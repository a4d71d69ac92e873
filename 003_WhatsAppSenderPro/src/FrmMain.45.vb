' Builds two borderless, right-to-left dialogs in code, one for platform activation and one
' confirming success, and gates editing on the central subscription status by switching the whole
' UI into a read-only mode. The activation dialog validates its two inputs, awaits
' ActivateCentralPlatformWithSchoolCode, and reports success through a captured flag that is
' returned after ShowDialog ends. CreateActivationRoundedPath is shared by the window region and
' the painted outlines, so the clip and the border follow the same curve. CanModifyPlatformData
' sets the read-only flag through SetPlatformSubscriptionReadOnly, which restricts every open
' form. ControlAdded watchers and a half-second timer re-apply the restrictions to controls and
' forms that appear later while the flag is set.
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shows the activation dialog modally and returns True only when the activate handler got True
    ''' back from the activation call. Closing with the top button, Cancel or Esc leaves it False.
    ''' The form and every control built here are disposed by the Using block once ShowDialog
    ''' returns.
    ''' </summary>
    Private Function ShowPlatformActivationDialog() As Boolean
        ' Captured by the activate click lambda and written only there on success; it is read
        ' after the modal loop ends.
        Dim result As Boolean = False

        Using dlg As New System.Windows.Forms.Form()

            ' ===== ألوان المشروع الرسمية =====
            Dim colorDarkBlue = Color.FromArgb(9, 45, 96)         ' #092D60
            Dim colorLightBg = Color.FromArgb(232, 240, 250)      ' #E8F0FA
            Dim colorBorder = Color.FromArgb(210, 218, 230)

            dlg.Text = ""
            dlg.StartPosition = FormStartPosition.CenterScreen
            ' With no system frame, the rounded Region set on Shown and Resize and the outline
            ' drawn in Paint take the place of window chrome, and btnClose takes the place of the
            ' caption close box.
            dlg.FormBorderStyle = FormBorderStyle.None
            dlg.ClientSize = New Size(720, 470)
            dlg.BackColor = Color.White
            dlg.RightToLeft = RightToLeft.Yes
            dlg.RightToLeftLayout = True
            dlg.Font = New Font("Cairo", 9)
            dlg.ShowInTaskbar = True
            dlg.MaximizeBox = False
            dlg.MinimizeBox = False

            AddHandler dlg.Shown, Sub(sender As Object, e As EventArgs)
                                      ' The region is applied once the form is shown, when
                                      ' ClientSize has its final value.
                                      ApplyActivationRoundedRegion(dlg, 18)
                                  End Sub

            AddHandler dlg.Resize, Sub(sender As Object, e As EventArgs)
                                       ' A Region is fixed in pixels, so it is rebuilt whenever
                                       ' the size changes. Radius 18 matches the painted outline.
                                       ApplyActivationRoundedRegion(dlg, 18)
                                   End Sub

            AddHandler dlg.Paint, Sub(sender As Object, e As PaintEventArgs)
                                      ' Width-1 and Height-1 keep the 1-pixel pen on the last
                                      ' column and row inside the client area. For 720x470 the
                                      ' rectangle spans 0..719 by 0..469.
                                      Dim r As New Rectangle(0, 0, dlg.ClientSize.Width - 1, dlg.ClientSize.Height - 1)

                                      Using pen As New Pen(colorBorder, 1)
                                          Using path = CreateActivationRoundedPath(r, 18)
                                              e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                                              e.Graphics.DrawPath(pen, path)
                                          End Using
                                      End Using
                                  End Sub

            ' ===== شريط علوي =====
            Dim topBar As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 9,
            .BackColor = colorDarkBlue
        }

            ' ===== زر إغلاق =====
            Dim btnClose As New Button With {
                .Text = "",
                .BackColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            btnClose.FlatAppearance.BorderSize = 0
            btnClose.Cursor = Cursors.Hand
            btnClose.SetBounds(668, 20, 32, 32)

            ' If loading the image resource throws, the button falls back to a large text glyph in
            ' the dark blue, so it stays visible and clickable.
            Try
                btnClose.BackgroundImage = My.Resources.ActivationCloseIcon
                btnClose.BackgroundImageLayout = ImageLayout.Zoom
            Catch
                btnClose.Text = "×"
                btnClose.Font = New Font("Segoe UI", 18, FontStyle.Regular)
                btnClose.ForeColor = colorDarkBlue
            End Try

            AddHandler btnClose.Click, Sub(sender As Object, e As EventArgs)
                                           ' Close behaves like Cancel, so result stays False.
                                           dlg.DialogResult = DialogResult.Cancel
                                           dlg.Close()
                                       End Sub

            ' ===== لوجو =====
            Dim picLogo As New PictureBox With {
                .BackColor = Color.Transparent,
                .SizeMode = PictureBoxSizeMode.Zoom
            }
            picLogo.SetBounds(35, 32, 180, 95)

            ' A failed logo load leaves an empty picture box instead of aborting the dialog. Every
            ' icon below follows the same pattern.
            Try
                picLogo.Image = My.Resources.ZENLETRA7Logo
            Catch
                picLogo.Image = Nothing
            End Try

            ' ===== العنوان =====
            Dim lblTitle As New Label With {
                .Text = "تفعيل منصة DRAVOVO",
                .Font = New Font("Cairo", 17, FontStyle.Bold),
                .ForeColor = colorDarkBlue,
                .TextAlign = ContentAlignment.MiddleRight
            }
            lblTitle.SetBounds(365, 40, 290, 42)

            Dim lblSubtitle As New Label With {
                .Text = "أدخل بيانات التفعيل الصادرة من إدارة منصة DRAVOVO",
                .Font = New Font("Cairo", 8.5, FontStyle.Regular),
                .ForeColor = Color.FromArgb(100, 110, 128),
                .TextAlign = ContentAlignment.MiddleRight
            }
            lblSubtitle.SetBounds(290, 82, 365, 28)

            ' ===== بطاقة بيانات التفعيل =====
            Dim cardActivation As New Panel With {
                .BackColor = Color.White
            }
            cardActivation.SetBounds(45, 145, 630, 230)

            AddHandler cardActivation.Paint, Sub(sender As Object, e As PaintEventArgs)
                                                 ' DrawCardShadow runs before the 10-radius outline
                                                 ' is stroked, so the outline lands on top of
                                                 ' whatever the shadow paints.
                                                 DrawCardShadow(e.Graphics, cardActivation, 8, 25)

                                                 Using pen As New Pen(colorBorder, 1)
                                                     Using path = GetCardPath(cardActivation, 10)
                                                         e.Graphics.DrawPath(pen, path)
                                                     End Using
                                                 End Using
                                             End Sub

            ' عنوان المعلومات
            Dim lblInfoTitle As New Label With {
                .Text = "الرقم الوزاري",
                .Font = New Font("Cairo", 9, FontStyle.Bold),
                .ForeColor = colorDarkBlue,
                .TextAlign = ContentAlignment.MiddleRight
            }
            ' Bounds from here down to the info strip are relative to cardActivation (630x230),
            ' not to the dialog.
            lblInfoTitle.SetBounds(425, 20, 135, 28)

            Dim picSchoolIcon As New PictureBox With {
                .BackColor = colorLightBg,
                .SizeMode = PictureBoxSizeMode.Zoom
            }
            picSchoolIcon.SetBounds(565, 42, 42, 42)

            Try
                picSchoolIcon.Image = My.Resources.ActivationSchoolIcon
            Catch
                picSchoolIcon.Image = Nothing
            End Try

            ' الرقم الوزاري
            Dim txtSchoolCode As New TextBox With {
                .Font = New Font("Cairo", 10, FontStyle.Bold),
                .RightToLeft = RightToLeft.No,
                .TextAlign = HorizontalAlignment.Center,
                .MaxLength = 50,
                .BorderStyle = BorderStyle.FixedSingle
            }
            ' The text box overrides the form's right-to-left setting so the code is typed left to
            ' right. MaxLength 50 caps input before the click handler trims it.
            txtSchoolCode.SetBounds(25, 48, 525, 34)

            Dim lblCodeTitle As New Label With {
                .Text = "كود التفعيل",
                .Font = New Font("Cairo", 9, FontStyle.Bold),
                .ForeColor = colorDarkBlue,
                .TextAlign = ContentAlignment.MiddleRight
            }
            lblCodeTitle.SetBounds(425, 98, 135, 28)

            Dim picKeyIcon As New PictureBox With {
                .BackColor = colorLightBg,
                .SizeMode = PictureBoxSizeMode.Zoom
            }
            picKeyIcon.SetBounds(565, 120, 42, 42)

            Try
                picKeyIcon.Image = My.Resources.ActivationKeyIcon
            Catch
                picKeyIcon.Image = Nothing
            End Try

            ' Letters typed into the activation code are upper-cased as they are entered; the
            ' limit is 100 characters.
            Dim txtActivationCode As New TextBox With {
                .Font = New Font("Consolas", 10.5, FontStyle.Bold),
                .RightToLeft = RightToLeft.No,
                .TextAlign = HorizontalAlignment.Center,
                .CharacterCasing = CharacterCasing.Upper,
                .MaxLength = 100,
                .BorderStyle = BorderStyle.FixedSingle
            }
            txtActivationCode.SetBounds(25, 126, 525, 34)

            Dim panelInfoBox As New Panel With {
                .BackColor = colorLightBg
            }
            ' The info strip spans the card's full inner width (x 25 to 607) beneath both inputs,
            ' and its children are positioned relative to it.
            panelInfoBox.SetBounds(25, 177, 582, 38)

            AddHandler panelInfoBox.Paint, Sub(sender As Object, e As PaintEventArgs)
                                               ' Same outline technique as the dialog border, with
                                               ' a smaller 9-pixel radius.
                                               Dim r As New Rectangle(0, 0, panelInfoBox.Width - 1, panelInfoBox.Height - 1)

                                               Using pen As New Pen(colorBorder, 1)
                                                   Using path = CreateActivationRoundedPath(r, 9)
                                                       e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                                                       e.Graphics.DrawPath(pen, path)
                                                   End Using
                                               End Using
                                           End Sub

            Dim picInfo As New PictureBox With {
                .BackColor = Color.Transparent,
                .SizeMode = PictureBoxSizeMode.Zoom
            }
            picInfo.SetBounds(542, 7, 24, 24)

            Try
                picInfo.Image = My.Resources.ActivationInfoIcon
            Catch
                picInfo.Image = Nothing
            End Try

            Dim lblInfoBox As New Label With {
                .Text = "سيتم ربط هذا الجهاز بالمدرسة بعد نجاح التفعيل.",
                .Font = New Font("Cairo", 8),
                .ForeColor = colorDarkBlue,
                .TextAlign = ContentAlignment.MiddleCenter
            }
            lblInfoBox.SetBounds(20, 5, 510, 28)

            panelInfoBox.Controls.Add(picInfo)
            panelInfoBox.Controls.Add(lblInfoBox)

            cardActivation.Controls.Add(lblInfoTitle)
            cardActivation.Controls.Add(picSchoolIcon)
            cardActivation.Controls.Add(txtSchoolCode)
            cardActivation.Controls.Add(lblCodeTitle)
            cardActivation.Controls.Add(picKeyIcon)
            cardActivation.Controls.Add(txtActivationCode)
            cardActivation.Controls.Add(panelInfoBox)

            ' ===== أزرار =====
            Dim btnActivate As New Button With {
                .Text = "تفعيل المنصة",
                .Font = New Font("Cairo", 9.5, FontStyle.Bold),
                .BackColor = colorDarkBlue,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Cursor = Cursors.Hand,
                .ImageAlign = ContentAlignment.MiddleRight,
                .TextImageRelation = TextImageRelation.ImageBeforeText
            }
            btnActivate.FlatAppearance.BorderSize = 0
            btnActivate.SetBounds(470, 395, 205, 44)

            Try
                ' Scales the check icon to 22x22 for the button. ImageBeforeText with MiddleRight
                ' places it beside the label.
                btnActivate.Image = New Bitmap(My.Resources.ActivationCheckIcon, New Size(22, 22))
            Catch
                btnActivate.Image = Nothing
            End Try

            Dim btnCancel As New Button With {
                .Text = "إلغاء",
                .Font = New Font("Cairo", 9, FontStyle.Bold),
                .BackColor = Color.White,
                .ForeColor = colorDarkBlue,
                .FlatStyle = FlatStyle.Flat,
                .Cursor = Cursors.Hand
            }
            btnCancel.FlatAppearance.BorderColor = colorBorder
            btnCancel.SetBounds(45, 395, 115, 44)

            ' Cancel matches the close button: DialogResult Cancel, and result stays False.
            AddHandler btnCancel.Click, Sub(sender As Object, e As EventArgs)
                                            dlg.DialogResult = DialogResult.Cancel
                                            dlg.Close()
                                        End Sub

            ' Async, so the dialog keeps pumping messages while activation runs. The two checks
            ' below return before any state changes, leaving the dialog untouched when a field is
            ' empty.
            AddHandler btnActivate.Click, Async Sub(sender As Object, e As EventArgs)
                                              ' The trimmed values are what get checked and passed
                                              ' on, so surrounding spaces do not reach the
                                              ' activation call.
                                              Dim schoolCode = txtSchoolCode.Text.Trim()
                                              Dim inputCode = txtActivationCode.Text.Trim()

                                              If String.IsNullOrWhiteSpace(schoolCode) Then
                                                  AppMsg.Warning("يرجى إدخال الرقم الوزاري.")
                                                  txtSchoolCode.Focus()
                                                  Return
                                              End If

                                              If String.IsNullOrWhiteSpace(inputCode) Then
                                                  AppMsg.Warning("يرجى إدخال كود التفعيل.")
                                                  txtActivationCode.Focus()
                                                  Return
                                              End If

                                              ' Both buttons are disabled for the duration of the
                                              ' call, so neither can be clicked again while it is
                                              ' pending.
                                              btnActivate.Enabled = False
                                              btnCancel.Enabled = False
                                              ' The original cursors and text are saved so they
                                              ' can be put back exactly as they were.
                                              Dim originalCursor = dlg.Cursor
                                              Dim originalBtnCursor = btnActivate.Cursor
                                              dlg.Cursor = Cursors.AppStarting
                                              btnActivate.Cursor = Cursors.AppStarting
                                              Dim originalBtnText = btnActivate.Text
                                              btnActivate.Text = "جاري التفعيل..."
                                              Dim ok As Boolean = False

                                              ' The text boxes and the button are passed along
                                              ' with the trimmed codes.
                                              Try
                                                  ok = Await ActivateCentralPlatformWithSchoolCode(schoolCode, inputCode, txtSchoolCode, txtActivationCode, btnActivate)
                                              Finally
                                                  ' The Finally block restores both cursors even when
                                                  ' the activation call throws.
                                                  dlg.Cursor = originalCursor
                                                  btnActivate.Cursor = originalBtnCursor
                                              End Try

                                              ' On success the captured flag is set before
                                              ' closing, so the function returns True. On failure
                                              ' the dialog stays open with the entered values, and
                                              ' the buttons and text are restored for another try.
                                              If ok = True Then
                                                  result = True
                                                  dlg.DialogResult = DialogResult.OK
                                                  dlg.Close()
                                              Else
                                                  btnActivate.Enabled = True
                                                  btnCancel.Enabled = True
                                                  btnActivate.Text = originalBtnText
                                              End If
                                          End Sub

            ' Enter triggers activation and Esc triggers Cancel.
            dlg.AcceptButton = btnActivate
            dlg.CancelButton = btnCancel

            dlg.Controls.Add(btnClose)
            dlg.Controls.Add(picLogo)
            dlg.Controls.Add(lblTitle)
            dlg.Controls.Add(lblSubtitle)
            dlg.Controls.Add(cardActivation)
            dlg.Controls.Add(btnActivate)
            dlg.Controls.Add(btnCancel)
            dlg.Controls.Add(topBar)

            ' Added last and then brought to the front, so the brand bar draws above any control
            ' that overlaps it.
            topBar.BringToFront()
            ' Shown without an owner; execution waits here until a handler closes the form.
            dlg.ShowDialog()

        End Using

        Return result
    End Function

    ''' <summary>
    ''' Builds a closed rounded-rectangle path from four quarter arcs, clockwise from the top-left.
    ''' The caller owns the returned path and disposes it. Example: rect 0,0,720,470 with radius 18
    ''' gives diameter 36 and 36x36 arcs at (0,0), (684,0), (684,434) and (0,434).
    ''' </summary>
    Private Function CreateActivationRoundedPath(ByVal rect As Rectangle, ByVal radius As Integer) As Drawing2D.GraphicsPath
        Dim path As New Drawing2D.GraphicsPath()
        Dim diameter As Integer = radius * 2

        ' A zero or negative radius gives a plain rectangle, because AddArc needs a positive size.
        If diameter <= 0 Then
            path.AddRectangle(rect)
            Return path
        End If

        ' Angles are in degrees, clockwise from the x-axis: 180 sweeping 90 is the top-left
        ' corner, 270 the top-right, 0 the bottom-right and 90 the bottom-left. The straight edges
        ' come from GraphicsPath joining each arc to the previous one within the figure.
        path.AddArc(rect.Left, rect.Top, diameter, diameter, 180, 90)
        path.AddArc(rect.Right - diameter, rect.Top, diameter, diameter, 270, 90)
        path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
        path.AddArc(rect.Left, rect.Bottom - diameter, diameter, diameter, 90, 90)
        ' Adds the closing left edge back to the first arc.
        path.CloseFigure()

        Return path
    End Function

    ''' <summary>
    ''' Clips the form to the rounded shape, so the square corners outside the arcs are neither
    ''' drawn nor clickable. A missing form or a zero-size client area is skipped.
    ''' </summary>
    Private Sub ApplyActivationRoundedRegion(ByVal targetForm As System.Windows.Forms.Form, ByVal radius As Integer)
        If targetForm Is Nothing Then Exit Sub
        If targetForm.ClientSize.Width <= 0 OrElse targetForm.ClientSize.Height <= 0 Then Exit Sub

        ' Uses the full client size rather than width-1, because the region must include the last
        ' pixel column and row, where the outline is drawn.
        Dim r As New Rectangle(0, 0, targetForm.ClientSize.Width, targetForm.ClientSize.Height)

        Using path = CreateActivationRoundedPath(r, radius)
            targetForm.Region = New Region(path)
        End Using
    End Sub

    ''' <summary>
    ''' Modal confirmation shown after a successful activation; it displays schoolName and
    ''' schoolCode exactly as passed in. Both of its buttons set DialogResult OK, and nothing is
    ''' returned to the caller.
    ''' </summary>
    Private Sub ShowPlatformActivationSuccessDialog(ByVal schoolName As String, ByVal schoolCode As String)

        Using dlg As New System.Windows.Forms.Form()
            dlg.Text = ""
            dlg.StartPosition = FormStartPosition.CenterScreen
            dlg.FormBorderStyle = FormBorderStyle.None
            dlg.ClientSize = New Size(760, 520)
            dlg.BackColor = Color.White
            dlg.RightToLeft = RightToLeft.Yes
            dlg.RightToLeftLayout = True
            dlg.Font = New Font("Cairo", 9)
            ' Unlike the activation dialog, it stays off the taskbar and is owned by FrmMain
            ' through ShowDialog(Me).
            dlg.ShowInTaskbar = False

            ' ===== شريط علوي أخضر =====
            Dim topBar As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 5,
            .BackColor = Color.FromArgb(18, 157, 103)
        }

            ' ===== زر إغلاق =====
            Dim btnClose As New Button With {
                .Text = "×",
                .Font = New Font("Segoe UI", 22),
                .ForeColor = Color.FromArgb(35, 45, 60),
                .BackColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            btnClose.FlatAppearance.BorderSize = 0
            btnClose.Cursor = Cursors.Hand
            btnClose.SetBounds(18, 18, 44, 44)

            AddHandler btnClose.Click, Sub(sender As Object, e As EventArgs)
                                           dlg.DialogResult = DialogResult.OK
                                           dlg.Close()
                                       End Sub

            ' ===== عنوان نتائج التفعيل =====
            Dim lblTitle As New Label With {
                .Text = "نتائج التفعيل",
                .Font = New Font("Cairo", 17, FontStyle.Bold),
                .ForeColor = Color.FromArgb(18, 38, 75),
                .TextAlign = ContentAlignment.MiddleRight
            }
            lblTitle.SetBounds(445, 24, 270, 42)

            ' ===== دائرة الصح =====
            Dim circleCheck As New Panel With {
                .BackColor = Color.FromArgb(232, 248, 241)
            }
            circleCheck.SetBounds(326, 82, 108, 108)

            ' Fill makes the check icon cover the 108x108 circleCheck panel, scaled by Zoom.
            Dim picCheck As New PictureBox With {
                .Dock = DockStyle.Fill,
                .BackColor = Color.Transparent,
                .SizeMode = PictureBoxSizeMode.Zoom
            }

            Try
                picCheck.Image = My.Resources.ActivationCheckIcon
            Catch
                picCheck.Image = Nothing
            End Try

            circleCheck.Controls.Add(picCheck)

            ' ===== رسالة نجاح =====
            Dim lblSuccess As New Label With {
                .Text = "تم تفعيل منصة DRAVOVO بنجاح",
                .Font = New Font("Cairo", 18, FontStyle.Bold),
                .ForeColor = Color.FromArgb(18, 157, 103),
                .TextAlign = ContentAlignment.MiddleCenter
            }
            lblSuccess.SetBounds(120, 198, 520, 48)

            Dim lblWelcome As New Label With {
                .Text = "مرحبًا بك في منصة DRAVOVO",
                .Font = New Font("Cairo", 11),
                .ForeColor = Color.FromArgb(18, 38, 75),
                .TextAlign = ContentAlignment.MiddleCenter
            }
            lblWelcome.SetBounds(170, 245, 420, 34)

            ' ===== بطاقة بيانات المدرسة =====
            Dim cardSchool As New Panel With {
                .BackColor = Color.FromArgb(250, 252, 253),
                .BorderStyle = BorderStyle.FixedSingle
            }
            cardSchool.SetBounds(165, 290, 430, 105)

            Dim lblSchoolTitle As New Label With {
                .Text = "المدرسة",
                .Font = New Font("Cairo", 8.5, FontStyle.Bold),
                .ForeColor = Color.FromArgb(18, 157, 103),
                .TextAlign = ContentAlignment.MiddleRight
            }
            lblSchoolTitle.SetBounds(315, 12, 85, 28)

            ' The name and the code below are shown unformatted, in fixed-size labels inside
            ' cardSchool.
            Dim lblSchoolName As New Label With {
                .Text = schoolName,
                .Font = New Font("Cairo", 9.5, FontStyle.Bold),
                .ForeColor = Color.FromArgb(18, 38, 75),
                .TextAlign = ContentAlignment.MiddleRight
            }
            lblSchoolName.SetBounds(25, 12, 280, 28)

            Dim lineCard As New Panel With {
                .BackColor = Color.FromArgb(225, 230, 235)
            }
            lineCard.SetBounds(25, 51, 375, 1)

            Dim lblCodeTitle As New Label With {
                .Text = "الرقم الوزاري",
                .Font = New Font("Cairo", 8.5, FontStyle.Bold),
                .ForeColor = Color.FromArgb(18, 157, 103),
                .TextAlign = ContentAlignment.MiddleRight
            }
            lblCodeTitle.SetBounds(285, 60, 115, 28)

            Dim lblCodeValue As New Label With {
                .Text = schoolCode,
                .Font = New Font("Consolas", 11, FontStyle.Bold),
                .ForeColor = Color.FromArgb(18, 38, 75),
                .TextAlign = ContentAlignment.MiddleRight
            }
            lblCodeValue.SetBounds(25, 60, 250, 28)

            cardSchool.Controls.Add(lblSchoolTitle)
            cardSchool.Controls.Add(lblSchoolName)
            cardSchool.Controls.Add(lineCard)
            cardSchool.Controls.Add(lblCodeTitle)
            cardSchool.Controls.Add(lblCodeValue)

            ' ===== صندوق الدخول للبرنامج =====
            Dim boxEnter As New Panel With {
                .BackColor = Color.FromArgb(239, 250, 245)
            }
            boxEnter.SetBounds(165, 407, 430, 42)

            Dim lblEnter As New Label With {
                .Text = "تم الدخول إلى البرنامج ويمكنك الآن الاستفادة من جميع المزايا.",
                .Font = New Font("Cairo", 8.2),
                .ForeColor = Color.FromArgb(18, 130, 88),
                .TextAlign = ContentAlignment.MiddleCenter,
                .Dock = DockStyle.Fill
            }
            boxEnter.Controls.Add(lblEnter)

            ' ===== زر موافق =====
            Dim btnOK As New Button With {
                .Text = "✓   موافق",
                .Font = New Font("Cairo", 9.5, FontStyle.Bold),
                .BackColor = Color.FromArgb(18, 157, 103),
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Cursor = Cursors.Hand
            }
            btnOK.FlatAppearance.BorderSize = 0
            btnOK.SetBounds(42, 465, 165, 40)

            ' OK and the corner button both close with DialogResult OK.
            AddHandler btnOK.Click, Sub(sender As Object, e As EventArgs)
                                        dlg.DialogResult = DialogResult.OK
                                        dlg.Close()
                                    End Sub

            ' Enter closes through OK. No CancelButton is assigned here, so Esc does not close
            ' this dialog.
            dlg.AcceptButton = btnOK

            dlg.Controls.Add(btnClose)
            dlg.Controls.Add(lblTitle)
            dlg.Controls.Add(circleCheck)
            dlg.Controls.Add(lblSuccess)
            dlg.Controls.Add(lblWelcome)
            dlg.Controls.Add(cardSchool)
            dlg.Controls.Add(boxEnter)
            dlg.Controls.Add(btnOK)
            dlg.Controls.Add(topBar)
            topBar.BringToFront()

            dlg.ShowDialog(Me)

        End Using

    End Sub

    ''' <summary>
    ''' Checks the current school's subscription and returns True only for ACTIVE or GRACE status.
    ''' Every other outcome, including an exception, switches the UI to read-only, shows a warning
    ''' or error and returns False.
    ''' </summary>
    Private Function CanModifyPlatformData() As Boolean
        Try
            Dim schoolCode As String = GetCurrentSubscriptionLookupCode()

            ' Without a resolvable school code the subscription cannot be looked up, so the UI is
            ' locked.
            If schoolCode = "" Then
                SetPlatformSubscriptionReadOnly(True)
                AppMsg.Warning("تعذر تحديد المدرسة الحالية. النظام متاح للعرض فقط.")
                Return False
            End If

            ' Defaults for the lookup's results. Only status and statusMessage are read after the
            ' call.
            Dim schoolName As String = ""
            Dim status As String = ""
            Dim endDate As Date? = Nothing
            Dim daysLeft As Integer = 0
            Dim licensesCount As Integer = 0
            Dim statusMessage As String = ""

            ' A failed lookup locks the UI and shows the lookup's own message, falling back to a
            ' generic view-only notice when that message is blank.
            If Not TryGetCentralPlatformSubscription(schoolCode, schoolName, status, endDate, daysLeft, licensesCount, statusMessage) Then
                SetPlatformSubscriptionReadOnly(True)

                Dim checkMessage As String

                If statusMessage.Trim() = "" Then
                    checkMessage = "تعذر التحقق من حالة الاشتراك. النظام متاح للعرض فقط."
                Else
                    checkMessage = statusMessage
                End If

                AppMsg.Warning(checkMessage)
                Return False
            End If

            ' The read-only switch runs before the early return, so a subscription that is active
            ' again also lifts an earlier lock through SetPlatformSubscriptionReadOnly(False).
            Dim canModify As Boolean = (status = "ACTIVE" OrElse status = "GRACE")

            SetPlatformSubscriptionReadOnly(Not canModify)

            If canModify Then Return True

            Dim denyMessage As String = "الاشتراك غير نشط. النظام متاح للعرض فقط."

            ' Known inactive states get specific wording. Any other status, for example an
            ' unrecognised value, keeps the generic message and still ends read-only.
            If status = "SUSPENDED" Then
                denyMessage = "الاشتراك موقوف. النظام للعرض فقط ولا يسمح بأي إضافة أو تعديل أو حذف أو إرسال أو مزامنة."
            ElseIf status = "EXPIRED" Then
                denyMessage = "انتهى الاشتراك. النظام للعرض فقط ولا يسمح بأي إضافة أو تعديل أو حذف أو إرسال أو مزامنة."
            ElseIf status = "NONE" Then
                denyMessage = "لا يوجد اشتراك نشط لهذه المدرسة. النظام متاح للعرض فقط."
            End If

            AppMsg.Warning(denyMessage)
            Return False

        Catch ex As Exception
            ' Any exception during the check fails closed: read-only is switched on and the
            ' exception text is shown.
            SetPlatformSubscriptionReadOnly(True)
            AppMsg.Error("تعذر التحقق من حالة الاشتراك:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hooks ControlAdded across FrmMain's control tree and starts the 500 ms polling timer. The
    ''' timer is created only once, so repeated calls just call Start again instead of stacking Tick
    ''' handlers.
    ''' </summary>
    Private Sub InitializePlatformReadOnlyProtection()
        AttachPlatformReadOnlyWatcher(Me)

        If platformReadOnlyTimer Is Nothing Then
            platformReadOnlyTimer = New Timer()
            platformReadOnlyTimer.Interval = 500
            AddHandler platformReadOnlyTimer.Tick, AddressOf PlatformReadOnlyTimer_Tick
        End If

        platformReadOnlyTimer.Start()
    End Sub

    ''' <summary>
    ''' Fires twice a second on the UI thread. While read-only is set, it re-applies the
    ''' restrictions to every open form, which covers forms opened after the lock that have no
    ''' ControlAdded watcher.
    ''' </summary>
    Private Sub PlatformReadOnlyTimer_Tick(sender As Object, e As EventArgs)
        If Not platformSubscriptionReadOnly Then Return

        ' OpenForms is copied into a list first, so a form opening or closing while restrictions
        ' are applied cannot invalidate the enumeration.
        Dim openForms As New List(Of System.Windows.Forms.Form)()

        For Each frm As System.Windows.Forms.Form In Application.OpenForms
            openForms.Add(frm)
        Next

        For Each frm As System.Windows.Forms.Form In openForms
            ApplyPlatformReadOnlyToControl(frm)
            ApplyPlatformReadOnlyToMenuStrip(frm)
        Next
    End Sub

    ''' <summary>
    ''' Central switch for the read-only flag. Setting True again re-applies to all open forms so
    ''' newly opened ones are covered; setting False again does nothing. An actual change either
    ''' applies the restrictions or calls RestorePlatformControls.
    ''' </summary>
    Private Sub SetPlatformSubscriptionReadOnly(ByVal readOnlyValue As Boolean)
        If platformSubscriptionReadOnly = readOnlyValue Then
            If readOnlyValue Then ApplyPlatformReadOnlyToAllOpenForms()
            Exit Sub
        End If

        ' The flag is stored before the apply or restore branch; the Tick and ControlAdded
        ' handlers read this same field.
        platformSubscriptionReadOnly = readOnlyValue

        If platformSubscriptionReadOnly Then
            ApplyPlatformReadOnlyToAllOpenForms()
        Else
            RestorePlatformControls()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the timer tick, this also attaches ControlAdded watchers to each form, so children
    ''' added to those forms later are restricted as soon as they arrive.
    ''' </summary>
    Private Sub ApplyPlatformReadOnlyToAllOpenForms()
        Dim openForms As New List(Of System.Windows.Forms.Form)()

        For Each frm As System.Windows.Forms.Form In Application.OpenForms
            openForms.Add(frm)
        Next

        For Each frm As System.Windows.Forms.Form In openForms
            AttachPlatformReadOnlyWatcher(frm)
            ApplyPlatformReadOnlyToControl(frm)
            ApplyPlatformReadOnlyToMenuStrip(frm)
        Next
    End Sub

    ''' <summary>
    ''' Runs for each control added under a watched parent. It first watches the newcomer's subtree,
    ''' so grandchildren added later are seen too, then restricts the newcomer if the flag is set.
    ''' Example: a panel holding two buttons, added to a watched form, gets watchers on all three,
    ''' and while read-only the panel is passed to ApplyPlatformReadOnlyToControl.
    ''' </summary>
    Private Sub PlatformReadOnly_ControlAdded(sender As Object, e As ControlEventArgs)
        If e.Control Is Nothing Then Return

        AttachPlatformReadOnlyWatcher(e.Control)

        If platformSubscriptionReadOnly Then ApplyPlatformReadOnlyToControl(e.Control)
    End Sub

    ''' <summary>
    ''' Walks the entire control tree under parentControl recursively, depth first.
    ''' </summary>
    Private Sub AttachPlatformReadOnlyWatcher(ByVal parentControl As Control)
        If parentControl Is Nothing Then Return

        ' Removing before adding keeps a single subscription per control, no matter how often the
        ' tree is walked. RemoveHandler does nothing when the handler is not attached.
        RemoveHandler parentControl.ControlAdded, AddressOf PlatformReadOnly_ControlAdded
        AddHandler parentControl.ControlAdded, AddressOf PlatformReadOnly_ControlAdded

        For Each child As Control In parentControl.Controls
            AttachPlatformReadOnlyWatcher(child)
        Next
    End Sub
End Class
