' Builds two modal dialogs in code for a complex of schools, one entry per stage. The list dialog
' loads entries from GetComplexSchoolEntries and shows one row per entry. Continue makes the
' chosen entry active through ModuleConnection.SetActiveSchool. The add button opens the entry
' dialog, passing the current list so duplicates can be rejected, then saves the list and redraws
' it. Both dialogs return results through local variables captured by click-handler lambdas and
' read after ShowDialog returns. The school database is ensured before a new entry is handed back
' and again before an entry is activated.
Imports System.Drawing.Drawing2D
Imports System.Web.Script.Serialization
Imports ClosedXML.Excel
Imports System.Net.Http
Imports System.Security.Cryptography

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Returns a filled entry only when Save passes every check and the school database is created;
    ''' Cancel or closing the window returns Nothing. existingSchools is only read here, so adding
    ''' the entry to the list is left to the caller.
    ''' </summary>
    Private Function ShowAddComplexSchoolDialog(existingSchools As List(Of ComplexSchoolEntry)) As ComplexSchoolEntry

        ' Using disposes the dialog after ShowDialog returns. The captured result is a plain
        ' object set by the Save handler, so it remains usable after disposal.
        Using dlg As New Form()

            dlg.Text = "إضافة مرحلة للنظام المجمع"
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.Size = New Size(500, 430)
            dlg.BackColor = Color.FromArgb(246, 247, 249)
            dlg.MinimumSize = New Size(500, 430)
            dlg.MaximizeBox = False
            dlg.MinimizeBox = False

            Dim dlgHeader As Panel = UiPanel(New Point(22, 20), New Size(450, 58), Color.FromArgb(26, 115, 232), 12)
            dlgHeader.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            dlgHeader.Controls.Add(UiLabel(New Point(16, 15), "تسجيل مرحلة جديدة", 13, FontStyle.Bold, Color.White))
            dlgHeader.Controls.Add(UiLabel(New Point(16, 38), "اختر الصف الدراسي ثم أدخل بيانات المدرسة", 8.8, FontStyle.Regular, Color.FromArgb(190, 220, 255)))
            dlg.Controls.Add(dlgHeader)

            Dim lblStage As Label = UiLabel(New Point(22, 95), "المرحلة الدراسية", 9.5, FontStyle.Bold, Color.FromArgb(35, 45, 60))
            dlg.Controls.Add(lblStage)

            Dim cmbStage As New ComboBox()
            cmbStage.Left = 22
            cmbStage.Top = 118
            cmbStage.Width = 450
            cmbStage.Height = 38
            cmbStage.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            cmbStage.DropDownStyle = ComboBoxStyle.DropDownList
            cmbStage.Font = New Font("Cairo", 11, FontStyle.Regular)
            dlg.Controls.Add(cmbStage)

            ' The combo holds stage names only, and Save turns the chosen name back into a code
            ' with GetComplexStageCode. The names listed here must therefore be ones that function
            ' maps. With no options nothing is selected, and Save stops at the empty-stage check.
            Dim stages = GetComplexStageOptions()
            For Each s In stages
                cmbStage.Items.Add(s.StageName)
            Next
            If cmbStage.Items.Count > 0 Then
                cmbStage.SelectedIndex = 0
            End If

            Dim lblSchoolName As Label = UiLabel(New Point(22, 170), "اسم المدرسة", 9.5, FontStyle.Bold, Color.FromArgb(35, 45, 60))
            dlg.Controls.Add(lblSchoolName)

            Dim txtSchoolName As New TextBox()
            txtSchoolName.Left = 22
            txtSchoolName.Top = 193
            txtSchoolName.Width = 450
            txtSchoolName.Height = 38
            txtSchoolName.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            txtSchoolName.BorderStyle = BorderStyle.FixedSingle
            txtSchoolName.Font = New Font("Cairo", 11, FontStyle.Regular)
            dlg.Controls.Add(txtSchoolName)

            Dim lblMinistry As Label = UiLabel(New Point(22, 245), "الرقم الوزاري", 9.5, FontStyle.Bold, Color.FromArgb(35, 45, 60))
            dlg.Controls.Add(lblMinistry)

            Dim txtMinistry As New TextBox()
            txtMinistry.Left = 22
            txtMinistry.Top = 268
            txtMinistry.Width = 450
            txtMinistry.Height = 38
            txtMinistry.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            txtMinistry.BorderStyle = BorderStyle.FixedSingle
            txtMinistry.Font = New Font("Cairo", 11, FontStyle.Regular)
            dlg.Controls.Add(txtMinistry)

            Dim btnSave As Button = UiButton(New Point(262, 338), New Size(210, 48), "حفظ", 10.5, FontStyle.Bold, Color.FromArgb(26, 115, 232), Color.White)
            btnSave.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
            dlg.Controls.Add(btnSave)

            Dim btnCancel As Button = UiButton(New Point(22, 338), New Size(210, 48), "إلغاء", 10.5, FontStyle.Regular, Color.FromArgb(230, 232, 236), Color.FromArgb(90, 100, 115))
            btnCancel.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            dlg.Controls.Add(btnCancel)

            ' Closing through the title bar also ends ShowDialog with Cancel, so both ways out
            ' leave result as Nothing.
            AddHandler btnCancel.Click,
            Sub(s, e)
                dlg.DialogResult = DialogResult.Cancel
                dlg.Close()
            End Sub

            ' Written only at the end of the Save handler; the return statement also checks
            ' DialogResult, so a value is handed back only on OK.
            Dim result As ComplexSchoolEntry = Nothing

            AddHandler btnSave.Click,
            Sub(s, e)

                ' SelectedItem is Nothing only when the stage list is empty, which becomes an
                ' empty name here.
                Dim stageName As String = If(cmbStage.SelectedItem IsNot Nothing, cmbStage.SelectedItem.ToString().Trim(), "")
                Dim schoolName As String = txtSchoolName.Text.Trim()
                Dim ministry As String = txtMinistry.Text.Trim()

                ' Checks run in order, and the first failing field gets focus. Return leaves the
                ' handler without setting DialogResult, so the dialog stays open for correction.
                If stageName = "" Then
                    AppMsg.Warning("اختر المرحلة.")
                    cmbStage.Focus()
                    Return
                End If

                If schoolName = "" Then
                    AppMsg.Warning("أدخل اسم المدرسة.")
                    txtSchoolName.Focus()
                    Return
                End If

                If ministry = "" Then
                    AppMsg.Warning("أدخل الرقم الوزاري.")
                    txtMinistry.Focus()
                    Return
                End If

                ' Ministry numbers must be unique within the complex, compared case-insensitively
                ' after trimming. For example, an existing "ab12" blocks a new "AB12 ".
                If existingSchools.Any(Function(x) String.Equals(x.MinistryNumber, ministry, StringComparison.OrdinalIgnoreCase)) Then
                    AppMsg.Warning("هذا الرقم الوزاري مضاف مسبقًا داخل المجمع.")
                    Return
                End If

                Dim stageCode As String = GetComplexStageCode(stageName)

                ' Only one entry per stage code is allowed, so two schools cannot share a stage
                ' even with different ministry numbers.
                If existingSchools.Any(Function(x) String.Equals(x.StageCode, stageCode, StringComparison.OrdinalIgnoreCase)) Then
                    AppMsg.Warning("هذه المرحلة مضافة مسبقًا.")
                    Return
                End If

                ' The database name depends only on the ministry number. It is created before the
                ' entry is returned, so an accepted entry has a database behind it. On failure the
                ' message shows and the dialog stays open with nothing returned.
                Dim schoolDatabaseName As String = BuildComplexSchoolDatabaseName(ministry)
                Try
                    EnsureComplexSchoolDatabase(schoolDatabaseName, schoolName, ministry)
                Catch ex As Exception
                    AppMsg.Error("تعذر إنشاء قاعدة بيانات المدرسة:" & Environment.NewLine & ex.Message)
                    Return
                End Try

                result = New ComplexSchoolEntry() With {
                .StageCode = stageCode,
                .StageName = stageName,
                .SchoolName = schoolName,
                .MinistryNumber = ministry,
                .DatabaseName = schoolDatabaseName
            }
                ' Setting DialogResult on a modal form already ends ShowDialog.
                dlg.DialogResult = DialogResult.OK
                dlg.Close()
            End Sub

            Dim res As DialogResult = dlg.ShowDialog(Me)
            Return If(res = DialogResult.OK, result, Nothing)

        End Using

    End Function

    ''' <summary>
    ''' Lets the user pick the active school from the saved entries or add new ones. The whole
    ''' effect of picking is the SetActiveSchool call; the dialog returns nothing.
    ''' </summary>
    Private Sub ShowComplexSchoolsModal()

        ' This one list is shared by reloadList, the add handler and the add dialog. It is changed
        ' in place and written back with SaveComplexSchools.
        Dim schools As List(Of ComplexSchoolEntry) = GetComplexSchoolEntries()

        Using dlg As New Form()
            dlg.Text = "اختيار المدرسة - مجمع"
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.Size = New Size(700, 520)
            dlg.BackColor = Color.FromArgb(246, 247, 249)
            dlg.MinimumSize = New Size(700, 520)
            ' Equal minimum and maximum sizes fix the window size, so the anchors below never
            ' stretch anything.
            dlg.MaximumSize = New Size(700, 520)

            ' --- شريط الترويسة ---
            Dim dlgHeader As Panel = UiPanel(New Point(26, 20), New Size(618, 58), Color.FromArgb(26, 115, 232), 12)
            dlgHeader.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            dlgHeader.Controls.Add(UiLabel(New Point(16, 15), "المدارس المسجلة ضمن هذا النظام", 13, FontStyle.Bold, Color.White))
            dlgHeader.Controls.Add(UiLabel(New Point(16, 38), "اختر المدرسة المراد العمل عليها، أو أضف مدرسة جديدة", 8.8, FontStyle.Regular, Color.FromArgb(190, 220, 255)))
            dlg.Controls.Add(dlgHeader)

            ' --- قائمة المدراس المسجلة ---
            Dim lblListTitle As Label = UiLabel(New Point(26, 88), "المراحل المسجلة", 10.5, FontStyle.Bold, Color.FromArgb(35, 45, 65))
            dlg.Controls.Add(lblListTitle)

            ' Selection state captured by the lambdas below. selectRow and reloadList write it,
            ' and Continue reads selectedSchool.
            Dim selectedButton As Button = Nothing
            Dim selectedSchool As ComplexSchoolEntry = Nothing

            Dim listHost As New FlowLayoutPanel()
            listHost.Left = 26
            listHost.Top = 112
            listHost.Width = 618
            listHost.Height = 260
            listHost.AutoScroll = True
            listHost.FlowDirection = FlowDirection.TopDown
            ' TopDown flow without wrapping keeps rows in one vertical column that scrolls when
            ' there are more rows than fit.
            listHost.WrapContents = False
            listHost.BorderStyle = BorderStyle.FixedSingle
            listHost.BackColor = Color.White
            listHost.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            dlg.Controls.Add(listHost)

            ' Declared before the lambdas that use it but assigned later. It must be set before
            ' reloadList first runs, or the empty branch and row clicks would touch a null button.
            Dim btnSelect As Button = Nothing

            ' Restores the previously highlighted row to the default row colours and border, then
            ' highlights the new one, so at most one row looks selected.
            Dim selectRow As Action(Of Button, ComplexSchoolEntry) =
            Sub(btn, item)
                If selectedButton IsNot Nothing Then
                    selectedButton.BackColor = Color.White
                    selectedButton.ForeColor = Color.FromArgb(35, 45, 60)
                    selectedButton.FlatAppearance.BorderColor = Color.FromArgb(220, 225, 232)
                    selectedButton.FlatAppearance.BorderSize = 1
                End If
                selectedButton = btn
                selectedSchool = item
                btn.BackColor = Color.FromArgb(232, 242, 255)
                btn.ForeColor = Color.FromArgb(7, 42, 91)
                btn.FlatAppearance.BorderColor = Color.FromArgb(26, 115, 232)
                btn.FlatAppearance.BorderSize = 2
            End Sub

            Dim schoolSelected As Boolean = False

            ' The last row released with the left button and when, so a second release on the same
            ' row within the system double-click time counts as a double-click.
            Dim lastClickButton As Button = Nothing
            Dim lastClickTime As DateTime = DateTime.MinValue

            ' Rebuilds every row from schools and clears the selection first. An empty list shows
            ' a hint label and disables Continue. Otherwise it clicks the first row so a selection
            ' always exists after a reload.
            Dim reloadList As Action =
            Sub()
                listHost.SuspendLayout()
                listHost.Controls.Clear()
                selectedSchool = Nothing
                selectedButton = Nothing

                If schools.Count = 0 Then
                    Dim emptyLbl As New Label()
                    emptyLbl.Text = "لا توجد مراحل مضافة بعد." & Environment.NewLine & "اضغط «إضافة مرحلة» لإضافة أول مدرسة للمجمع."
                    emptyLbl.Width = 610
                    emptyLbl.Height = 115
                    emptyLbl.Margin = New Padding(8, 45, 8, 8)
                    emptyLbl.TextAlign = ContentAlignment.MiddleCenter
                    emptyLbl.Font = New Font("Cairo", 10, FontStyle.Regular)
                    emptyLbl.ForeColor = Color.FromArgb(110, 120, 135)
                    listHost.Controls.Add(emptyLbl)

                    btnSelect.Enabled = False

                    listHost.ResumeLayout()

                    Return
                End If

                For Each item In schools

                    Dim btn As New Button()
                    btn.Width = 610
                    btn.Height = 64
                    btn.Margin = New Padding(8, 5, 8, 5)
                    btn.FlatStyle = FlatStyle.Flat
                    btn.FlatAppearance.BorderSize = 1
                    btn.FlatAppearance.BorderColor = Color.FromArgb(220, 225, 232)
                    btn.BackColor = Color.White
                    btn.ForeColor = Color.FromArgb(35, 45, 60)
                    btn.Font = New Font("Cairo", 9.5, FontStyle.Bold)
                    btn.TextAlign = ContentAlignment.MiddleRight
                    btn.Padding = New Padding(12, 0, 12, 0)
                    btn.Cursor = Cursors.Hand
                    ' The entry rides in Tag so the click handler and the post-add search can
                    ' recover it from the button itself, with no index bookkeeping.
                    btn.Tag = item
                    btn.Text = item.StageName & Environment.NewLine & item.SchoolName & "  •  " & item.MinistryNumber

                    AddHandler btn.Click,
                    Sub(sender, e)
                        ' Reads the row from sender and Tag rather than the loop variable, so each
                        ' handler acts on the button that raised it.
                        Dim clickedButton As Button = DirectCast(sender, Button)
                        Dim rowItem = TryCast(clickedButton.Tag, ComplexSchoolEntry)
                        If rowItem Is Nothing Then
                            Return
                        End If
                        selectRow(clickedButton, rowItem)
                        btnSelect.Enabled = True
                    End Sub

                    AddHandler btn.MouseUp,
                    Sub(sender, e As MouseEventArgs)
                        ' Double-clicks are detected by hand from MouseUp timing. Each release
                        ' still raises Click on its own, which selects the row.
                        If e.Button <> MouseButtons.Left Then Return
                        Dim clickedButton As Button = DirectCast(sender, Button)
                        Dim clickTime As DateTime = DateTime.Now
                        ' Example: with a DoubleClickTime of 500 ms, a release on row A at 0 ms is
                        ' recorded, and a second release on A at 300 ms selects A and presses
                        ' Continue. A release on row B in between replaces the record, so A-B-A
                        ' never counts.
                        If clickedButton Is lastClickButton AndAlso (clickTime - lastClickTime).TotalMilliseconds <= SystemInformation.DoubleClickTime Then
                            ' Clearing the record makes a third quick release start a new pair
                            ' instead of firing Continue again.
                            lastClickButton = Nothing
                            clickedButton.PerformClick()
                            btnSelect.PerformClick()
                        Else
                            lastClickButton = clickedButton
                            lastClickTime = clickTime
                        End If
                    End Sub

                    listHost.Controls.Add(btn)

                Next

                ' After the empty branch returned, every child is a row button, so this selects
                ' the first entry.
                If listHost.Controls.Count > 0 Then
                    Dim firstButton = TryCast(listHost.Controls(0), Button)
                    If firstButton IsNot Nothing Then
                        firstButton.PerformClick()
                    End If
                End If

                listHost.ResumeLayout()
            End Sub

            ' --- أزرار (إلغاء / متابعة) ---
            Dim btnCancel As Button = UiButton(New Point(26, 400), New Size(290, 44), "إلغاء", 10, FontStyle.Regular, Color.FromArgb(230, 232, 236), Color.FromArgb(90, 100, 115))
            btnCancel.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            dlg.Controls.Add(btnCancel)

            btnSelect = UiButton(New Point(354, 400), New Size(290, 44), "متابعة", 10.5, FontStyle.Bold, Color.FromArgb(26, 115, 232), Color.White)
            btnSelect.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
            ' Only the starting state; afterwards row clicks enable it and the empty branch of
            ' reloadList disables it.
            btnSelect.Enabled = schools.Count > 0
            dlg.Controls.Add(btnSelect)

            ' Runs only now that btnSelect exists, since reloadList enables or disables it.
            reloadList()

            Dim btnAdd As Button = UiButton(New Point(620, 88), New Size(68, 22), "إضافة", 9, FontStyle.Bold, Color.FromArgb(226, 239, 255), Color.FromArgb(8, 71, 168))
            btnAdd.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            dlg.Controls.Add(btnAdd)

            AddHandler btnAdd.Click,
            Sub(s, e)
                ' The complex is capped at five entries, checked before the add dialog opens.
                If schools.Count >= 5 Then
                    AppMsg.Warning("الحد الأعلى للمجمع هو " & 5.ToString() & " مدارس.")
                    Return
                End If

                ' The add dialog checks duplicates against this list and has already created the
                ' database when it returns an entry.
                Dim added = ShowAddComplexSchoolDialog(schools)
                If added Is Nothing Then Return
                schools.Add(added)
                ' Saved right away, so the new entry persists even if the user then cancels this
                ' dialog.
                SaveComplexSchools(schools)

                ' 2. هنا نأمر اللوحة بإعادة رسم نفسها بالقائمة المحدثة
                reloadList()

                ' 3. تحديد المدرسة الجديدة المضافة لتكون جاهزة
                For Each ctrl As Control In listHost.Controls
                    ' The match is on DatabaseName rather than position, because reloadList
                    ' rebuilds the rows and auto-selects the first one.
                    Dim btn = TryCast(ctrl, Button)
                    If btn IsNot Nothing Then
                        Dim item = TryCast(btn.Tag, ComplexSchoolEntry)
                        If item IsNot Nothing AndAlso String.Equals(item.DatabaseName, added.DatabaseName, StringComparison.OrdinalIgnoreCase) Then
                            btn.PerformClick()
                            Exit For
                        End If
                    End If
                Next
            End Sub

            AddHandler btnCancel.Click,
            Sub(s, e)
                dlg.DialogResult = DialogResult.Cancel
                dlg.Close()
            End Sub

            ' Requires a selected row, which reloadList provides whenever the list is not empty.
            AddHandler btnSelect.Click,
            Sub(s, e)
                If selectedSchool Is Nothing Then
                    AppMsg.Warning("اختر المرحلة أولاً.")
                    Return
                End If

                Try
                    ' Ensures the database again for entries added in earlier sessions. On failure
                    ' the dialog stays open and the active school is left unchanged.
                    EnsureComplexSchoolDatabase(selectedSchool.DatabaseName, selectedSchool.SchoolName, selectedSchool.MinistryNumber)
                Catch ex As Exception
                    AppMsg.Error("تعذر إنشاء قاعدة بيانات المدرسة:" & Environment.NewLine & ex.Message)
                    Return
                End Try
                ' Reached only after the database step succeeded, so the active school is never
                ' switched to an entry whose database could not be ensured.
                ModuleConnection.SetActiveSchool(selectedSchool.StageCode, selectedSchool.SchoolName, selectedSchool.MinistryNumber, selectedSchool.DatabaseName)
                schoolSelected = True
                dlg.DialogResult = DialogResult.OK
                dlg.Close()
            End Sub

            ' The dialog result is not read; choosing a school takes effect through
            ' SetActiveSchool inside the Continue handler.
            dlg.ShowDialog(Me)

        End Using

    End Sub

End Class
