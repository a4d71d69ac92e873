Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class ColumnFilterMenuClosure
        Public columnName As String
        Public mainForm As FrmMain

        ''' <summary>
        ''' Only columnName is copied; mainForm must be assigned before ClearColumnFilter runs.
        ''' </summary>
        Sub New(ByVal arg0 As ColumnFilterMenuClosure)
            If arg0 IsNot Nothing Then
                Me.columnName = arg0.columnName
            End If
        End Sub

        Friend Sub OnAllItemClick(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.ClearColumnFilter()
        End Sub

        ''' <summary>
        ''' Only the filter named by columnName is cleared. Any other value clears nothing but still
        ''' refreshes the grid.
        ''' </summary>
        Friend Sub ClearColumnFilter()
            If Me.columnName = "GradeName" Then
                Me.mainForm.currentGradeFilter = ""
            ElseIf Me.columnName = "ClassName" Then
                Me.mainForm.currentClassFilter = ""
            ElseIf Me.columnName = "HasOptIn" Then
                Me.mainForm.currentOptInFilter = ""
            End If
            Me.mainForm.RefreshContactsGridOnly()
        End Sub
    End Class

    Friend NotInheritable Class ColumnFilterItemClosure
        Public filterValue As String
        Public menuClosure As ColumnFilterMenuClosure

        Sub New(ByVal arg0 As ColumnFilterItemClosure)
            If arg0 IsNot Nothing Then
                Me.filterValue = arg0.filterValue
            End If
        End Sub

        Friend Sub OnValueItemClick(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.ApplyColumnFilter()
        End Sub

        Friend Sub ApplyColumnFilter()
            If Me.menuClosure.columnName = "GradeName" Then
                Me.menuClosure.mainForm.currentGradeFilter = Me.filterValue
            ElseIf Me.menuClosure.columnName = "ClassName" Then
                Me.menuClosure.mainForm.currentClassFilter = Me.filterValue
            ElseIf Me.menuClosure.columnName = "HasOptIn" Then
                ' Only this exact text maps to "1"; any other value, empty included, maps to "0".
                If Me.filterValue = "مفعل" Then
                    Me.menuClosure.mainForm.currentOptInFilter = "1"
                Else
                    Me.menuClosure.mainForm.currentOptInFilter = "0"
                End If
            End If
            Me.menuClosure.mainForm.RefreshContactsGridOnly()
        End Sub
    End Class

    Friend NotInheritable Class StudentsPageClosure
        Sub New(ByVal arg0 As StudentsPageClosure)
            If arg0 IsNot Nothing Then
                Me.searchBox = arg0.searchBox
                Me.studentsGrid = arg0.studentsGrid
                Me.actionsPanel = arg0.actionsPanel
                Me.bottomBar = arg0.bottomBar
                Me.searchPanel = arg0.searchPanel
                Me.backButton = arg0.backButton
                Me.studentsBody = arg0.studentsBody
                Me.page = arg0.page
            End If
        End Sub

        Friend Sub OnSearchBoxEnter(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.ClearSearchPlaceholder()
        End Sub

        Friend Sub ClearSearchPlaceholder()
            ' This literal must match the placeholder set in ShowSearchPlaceholder exactly, or focusing the box
            ' would leave the hint text in place.
            If Me.searchBox.Text = "البحث بالاسم أو الهوية أو رقم الجوال" Then
                Me.searchBox.Text = ""
                Me.searchBox.ForeColor = Color.FromArgb(35, 45, 65)
            End If
        End Sub

        Friend Sub OnSearchBoxLeave(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.ShowSearchPlaceholder()
        End Sub

        Friend Sub ShowSearchPlaceholder()
            If Me.searchBox.Text.Trim() = "" Then
                Me.searchBox.Text = "البحث بالاسم أو الهوية أو رقم الجوال"
                Me.searchBox.ForeColor = Color.FromArgb(135, 145, 160)
            End If
        End Sub

        Friend Sub OnSearchTextChanged(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.ApplySearch()
        End Sub

        Friend Sub ApplySearch()
            Dim text As String = Me.searchBox.Text
            ' The placeholder counts as an empty search, so the hint text never filters the grid.
            If text = "البحث بالاسم أو الهوية أو رقم الجوال" Then
                text = ""
            End If
            Me.mainForm.FilterPremiumPeopleGrid(Me.studentsGrid, text, {
                "FullName",
                "NationalID",
                "PhoneNumber",
                "GradeName",
                "ClassName"
            })
        End Sub

        Friend Sub OnBottomBarResize(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.LayoutBottomBar()
        End Sub

        Friend Sub LayoutBottomBar()
            ' actionsPanel sits 18 px from the right edge and is centred vertically; integer division
            ' rounds down.
            Me.actionsPanel.Left = Me.bottomBar.ClientSize.Width - Me.actionsPanel.Width - 18
            Me.actionsPanel.Top = (Me.bottomBar.Height - Me.actionsPanel.Height) \ 2
            ' searchPanel goes 2 px left of actionsPanel but never closer than 16 px to the right of backButton. Where the
            ' two conflict, searchPanel may overlap actionsPanel.
            Me.searchPanel.Left = Math.Max(Me.backButton.Right + 16, Me.actionsPanel.Left - Me.searchPanel.Width - 2)
            Me.searchPanel.Top = Me.actionsPanel.Top
            Me.backButton.Top = (Me.bottomBar.Height - Me.backButton.Height) \ 2
        End Sub

        Friend Sub OnPageResize(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.ResizeStudentsBody()
        End Sub

        Friend Sub ResizeStudentsBody()
            Me.studentsBody.Width = Me.page.ClientSize.Width
            ' Height never drops below 100. The rest is the client height minus a fixed 125 px and
            ' bottomBar's height.
            Me.studentsBody.Height = Math.Max(100, Me.page.ClientSize.Height - 125 - Me.bottomBar.Height)
        End Sub

        Public searchBox As TextBox
        Public studentsGrid As DataGridView
        Public actionsPanel As FlowLayoutPanel
        Public bottomBar As Panel
        Public searchPanel As Panel
        Public backButton As Button
        Public studentsBody As Panel
        Public page As Panel
        Public mainForm As FrmMain
    End Class

    Friend NotInheritable Class HeaderAccentClosure
        Public headerAccent As Panel
        Public pageHeader As Panel

        Friend Sub OnPageHeaderResize(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.PlaceHeaderAccent()
        End Sub

        Friend Sub PlaceHeaderAccent()
            ' A 6 x 72 strip 56 px in from the right edge. BringToFront keeps it drawn above
            ' sibling controls.
            Me.headerAccent.SetBounds(Me.pageHeader.ClientSize.Width - 56, 28, 6, 72)
            Me.headerAccent.BringToFront()
        End Sub
    End Class

    Friend NotInheritable Class SectionTileClosure
        Public tile As Panel
        Public iconBox As PictureBox
        Public titleLabel As Label
        Public subLabel As Label
        Public tileTitle As String
        Public layoutTile As System.Action

        Friend Sub ArrangeTile()
            ' Clamped to at least 1 so the layout maths stays positive before the panel is sized.
            Dim num As Integer = Math.Max(1, Me.tile.ClientSize.Width)
            Dim num2 As Integer = Math.Max(1, Me.tile.ClientSize.Height)
            ' Below 235 px wide the compact layout uses a 48 px icon and narrower margins.
            Dim flag As Boolean = num < 235
            Dim num3 As Integer = If(flag, 48, 58)
            Dim num4 As Integer = If(flag, 12, 18)
            ' The icon is centred vertically but never placed above y = 14. A 100 px high panel
            ' with a 58 px icon gives (100 - 58) \ 2 = 21.
            Dim num5 As Integer = Math.Max(14, (num2 - num3) \ 2)
            Me.iconBox.SetBounds(num4, num5, num3, num3)
            Dim num6 As Integer = num4 + num3 + If(flag, 8, 12)
            Dim num7 As Integer = If(flag, 18, 24)
            ' For a 300 px wide panel (not compact): num6 = 18 + 58 + 12 = 88, num8 = 80, num9 =
            ' 300 - 80 - 24 = 196 and num10 = 188. Both widths are held at 90 or more.
            Dim num8 As Integer = Math.Max(num4 + num3 + 4, num6 - 8)
            Dim num9 As Integer = Math.Max(90, num - num8 - num7)
            Dim num10 As Integer = Math.Max(90, num - num6 - num7)
            Me.titleLabel.SetBounds(num8, 24, num9, 54)
            Me.titleLabel.TextAlign = ContentAlignment.MiddleRight
            Me.titleLabel.RightToLeft = RightToLeft.Yes
            Me.subLabel.SetBounds(num6, 76, num10, Math.Max(38, num2 - 86))
            Me.subLabel.TextAlign = ContentAlignment.MiddleCenter
            Me.subLabel.RightToLeft = RightToLeft.No
            If flag Then
                ' The titleLabel font depends only on the length of tileTitle. At 12 or more characters it
                ' drops one step.
                If Me.tileTitle.Length >= 12 Then
                    Me.titleLabel.Font = New Font("Cairo", 10.0!, FontStyle.Bold)
                    Return
                End If
                Me.titleLabel.Font = New Font("Cairo", 11.0!, FontStyle.Bold)
                Return
            Else
                If Me.tileTitle.Length >= 12 Then
                    Me.titleLabel.Font = New Font("Cairo", 12.0!, FontStyle.Bold)
                    Return
                End If
                Me.titleLabel.Font = New Font("Cairo", 13.5!, FontStyle.Bold)
            End If
        End Sub

        Friend Sub OnTileResize(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.RunLayoutTile()
        End Sub

        Friend Sub RunLayoutTile()
            Me.layoutTile.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class dg
        Sub New(ByVal arg0 As dg)
            If arg0 IsNot Nothing Then
                Me.azy = arg0.azy
                Me.azz = arg0.azz
                Me.baa = arg0.baa
                Me.bab = arg0.bab
                Me.bac = arg0.bac
                Me.bad = arg0.bad
                Me.bae = arg0.bae
                Me.baf = arg0.baf
                Me.bag = arg0.bag
                Me.bah = arg0.bah
                Me.bai = arg0.bai
                Me.baj = arg0.baj
                Me.bak = arg0.bak
                Me.bal = arg0.bal
                Me.bam = arg0.bam
                Me.ban = arg0.ban
                Me.bao = arg0.bao
                Me.bap = arg0.bap
                Me.baq = arg0.baq
                Me.bar = arg0.bar
                Me.bas = arg0.bas
            End If
        End Sub

        Friend Sub bav(ByVal sender As Object, ByVal e As LayoutEventArgs)
            Me.azy.SetBounds(20, Me.azz.Top, 110, Me.azz.Height)
        End Sub

        Friend Sub baw(ByVal sender As Object, ByVal e As DataGridViewBindingCompleteEventArgs)
            Me.bat.FormatTeachersReportGrid(Me.baa)
        End Sub

        Friend Sub bax()
            Me.bab = Me.bac.Rows.Count
            ' Blank or whitespace-only numbers count as missing, so bae is everything else.
            Me.bad = (From r As DataRow In Me.bac.AsEnumerable()
                      Where r("MobileNumber").ToString().Trim() <> ""
                      Select r).Count()
            Me.bae = Me.bab - Me.bad
            ' Distinct uses the default string comparer, so values differing only in case count
            ' separately. Blanks are excluded.
            Me.baf = (From value As String In (From r As DataRow In Me.bac.AsEnumerable()
                                               Select r("Specialization").ToString().Trim())
                      Where value <> "").Distinct().Count()
            ' CR LF splits each card into a caption line and a number line.
            Me.bag.Text = "إجمالي المعلمين" & ChrW(13) & ChrW(10) & Me.bab.ToString()
            Me.bah.Text = "لديهم رقم جوال" & ChrW(13) & ChrW(10) & Me.bad.ToString()
            Me.bai.Text = "بدون رقم جوال" & ChrW(13) & ChrW(10) & Me.bae.ToString()
            Me.baj.Text = "عدد التخصصات" & ChrW(13) & ChrW(10) & Me.baf.ToString()
        End Sub

        Friend Sub bay(ByVal preferredSpecialization As String)
            ' bak stays set while the items are rebuilt. The selection changes raised by Clear and
            ' SelectedItem must not reapply the filter against a half-filled list, and bbe, bbg
            ' and bba all check it.
            Me.bak = True
            Me.bal.Items.Clear()
            Me.bal.Items.Add("الكل")
            Dim enumerable As IEnumerable(Of String) = (From value As String In (From r As DataRow In Me.bac.AsEnumerable()
                                                                                 Select r("Specialization").ToString().Trim())
                                                        Where value <> "").Distinct().OrderBy(Function(value As String) value)
            For Each text As String In enumerable
                Me.bal.Items.Add(text)
            Next
            ' A previous choice is restored only if it still exists after the reload. Otherwise
            ' index 0, the catch-all entry, is selected.
            If preferredSpecialization <> "" AndAlso Me.bal.Items.Contains(preferredSpecialization) Then
                Me.bal.SelectedItem = preferredSpecialization
            Else
                Me.bal.SelectedIndex = 0
            End If
            Me.bak = False
        End Sub

        Friend Sub baz(ByVal preferredStatus As String)
            Me.bak = True
            Me.azz.Items.Clear()
            Me.azz.Items.Add("الكل")
            Me.azz.Items.Add("لديهم رقم جوال")
            Me.azz.Items.Add("بدون رقم جوال")
            If preferredStatus <> "" AndAlso Me.azz.Items.Contains(preferredStatus) Then
                Me.azz.SelectedItem = preferredStatus
            Else
                Me.azz.SelectedIndex = 0
            End If
            Me.bak = False
        End Sub

        Friend Sub bba()
            If Not Me.bak Then
                Dim list As List(Of String) = New List(Of String)()
                ' Quotes are doubled to keep the value inside the RowFilter string literal. '['
                ' becomes '[[]' because in a LIKE pattern a bracket opens a character set.
                Dim text As String = Me.bam.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
                Dim text2 As String = Me.bal.Text.Trim().Replace("'", "''")
                Dim text3 As String = Me.azz.Text.Trim()
                If text <> "" Then
                    list.Add("(TeacherName LIKE '%" & text & "%' OR NationalID LIKE '%" & text & "%' OR MobileNumber LIKE '%" & text & "%')")
                End If
                ' The catch-all entry means no specialization condition.
                If text2 <> "" AndAlso text2 <> "الكل" Then
                    list.Add("Specialization = '" & text2 & "'")
                End If
                If text3 = "لديهم رقم جوال" Then
                    list.Add("MobileNumber <> ''")
                ElseIf text3 = "بدون رقم جوال" Then
                    list.Add("MobileNumber = ''")
                End If
                ' With no conditions the join yields an empty string, which clears the filter and
                ' shows every row.
                Me.bac.DefaultView.RowFilter = String.Join(" AND ", list.ToArray())
                ' The count is read after filtering, so it reflects the visible rows.
                Me.ban.Text = "النتائج الظاهرة" & ChrW(13) & ChrW(10) & Me.bac.DefaultView.Count.ToString()
            End If
        End Sub

        Friend Sub bbb(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.bbc()
        End Sub

        ''' <summary>
        ''' This runs bao unconditionally, unlike bbe and bbg, which skip it while bak is set.
        ''' </summary>
        Friend Sub bbc()
            Me.bao.Invoke()
        End Sub

        Friend Sub bbd(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.bbe()
        End Sub

        Friend Sub bbe()
            If Not Me.bak Then
                Me.bao.Invoke()
            End If
        End Sub

        Friend Sub bbf(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.bbg()
        End Sub

        Friend Sub bbg()
            If Not Me.bak Then
                Me.bao.Invoke()
            End If
        End Sub

        Friend Sub bbh(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.bbi()
        End Sub

        Friend Sub bbi()
            Try
                ' The button stays disabled during the reload to block a second refresh starting;
                ' the Finally block re-enables it.
                Me.azy.Enabled = False
                Me.bap.SuspendLayout()
                Me.baa.SuspendLayout()
                ' The selections are read before the reload because rebuilding the combo items
                ' clears them.
                Dim selectedSpecialization As String = Me.bal.Text
                Dim selectedStatus As String = Me.azz.Text
                Dim teachersReportTable As DataTable = Me.bat.GetTeachersReportTable()
                ' Clear plus Merge refills the same DataTable object, so its DefaultView stays the
                ' one bound elsewhere.
                Me.bac.Clear()
                Me.bac.Merge(teachersReportTable)
                Me.baq.Invoke()
                ' bar and bas receive the selections captured above. bao then runs after them, so
                ' it sees the restored choices.
                Me.bar.Invoke(selectedSpecialization)
                Me.bas.Invoke(selectedStatus)
                Me.bao.Invoke()
                ' Clearing DataSource first makes the next assignment an actual change, so the
                ' grid rebinds and regenerates its columns.
                Me.baa.DataSource = Nothing
                Me.baa.AutoGenerateColumns = True
                Me.baa.DataSource = Me.bac.DefaultView
                Me.bat.StyleModernGrid(Me.baa)
                Me.bat.FormatTeachersReportGrid(Me.baa)
                ' One delegate instance is created and reused across refreshes.
                If Me.bau Is Nothing Then
                    Me.bau = New MethodInvoker(AddressOf Me.bbj)
                End If
                ' BeginInvoke queues a second formatting pass that runs after pending binding and
                ' layout messages have been processed.
                Me.baa.BeginInvoke(Me.bau)
                Me.baa.ClearSelection()
                Me.baa.Refresh()
            Catch ex As Exception
                AppMsg.Error("تعذر تحديث تقرير المعلمين:" & ChrW(13) & ChrW(10) & ex.Message)
            Finally
                Me.baa.ResumeLayout()
                Me.bap.ResumeLayout()
                Me.azy.Enabled = True
            End Try
        End Sub

        Friend Sub bbj()
            Me.bat.FormatTeachersReportGrid(Me.baa)
        End Sub

        Friend Sub bbk(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.bbl()
        End Sub

        Friend Sub bbl()
            Me.bat.ExportTeachersReportToExcel(Me.baa, Me.bal.Text, Me.azz.Text)
        End Sub

        Friend Sub bbm(ByVal a0 As Object, ByVal a1 As EventArgs)
            Me.bbn()
        End Sub

        Friend Sub bbn()
            Me.bat.ExportTeachersReportToPdf(Me.baa, Me.bal.Text, Me.azz.Text)
        End Sub

        Public azy As Button
        Public azz As ComboBox
        Public baa As DataGridView
        Public bab As Integer
        Public bac As DataTable
        Public bad As Integer
        Public bae As Integer
        Public baf As Integer
        Public bag As Label
        Public bah As Label
        Public bai As Label
        Public baj As Label
        Public bak As Boolean
        Public bal As ComboBox
        Public bam As TextBox
        Public ban As Label
        Public bao As System.Action
        Public bap As Panel
        Public baq As System.Action
        Public bar As System.Action(Of String)
        Public bas As System.Action(Of String)
        Public bat As FrmMain
        Public bau As MethodInvoker
    End Class

    Partial Friend NotInheritable Class dh
        Sub New(ByVal arg0 As dh)
            If arg0 IsNot Nothing Then
                Me.bbo = arg0.bbo
                Me.bbp = arg0.bbp
                Me.bbq = arg0.bbq
                Me.bbr = arg0.bbr
                Me.bbs = arg0.bbs
                Me.bbt = arg0.bbt
                Me.bbu = arg0.bbu
                Me.bbv = arg0.bbv
                Me.bbw = arg0.bbw
                Me.bbx = arg0.bbx
                Me.bby = arg0.bby
                Me.bbz = arg0.bbz
                Me.bca = arg0.bca
                Me.bcb = arg0.bcb
                Me.bcc = arg0.bcc
                Me.bcd = arg0.bcd
                Me.bce = arg0.bce
                Me.bcf = arg0.bcf
                Me.bcg = arg0.bcg
                Me.bch = arg0.bch
                Me.bci = arg0.bci
            End If
        End Sub

        Friend Sub bcl(ByVal sender As Object, ByVal e As LayoutEventArgs)
            Me.bbo.SetBounds(20, Me.bbp.Top, 110, Me.bbp.Height)
        End Sub

        Friend Sub bcm(ByVal sender As Object, ByVal e As DataGridViewBindingCompleteEventArgs)
            Me.bcj.FormatStudentsReportGrid(Me.bbq)
        End Sub

        Friend Sub bcn()
            Me.bbr = Me.bbs.Rows.Count
            Me.bbt = (From r As DataRow In Me.bbs.AsEnumerable()
                      Where r("MobileNumber").ToString().Trim() <> ""
                      Select r).Count()
            Me.bbu = (From value As String In (From r As DataRow In Me.bbs.AsEnumerable()
                                               Select r("GradeName").ToString().Trim())
                      Where value <> "").Distinct().Count()
            ' Grade and class are joined with "|" so the same class name under two grades counts
            ' twice. Grade A/1 and grade B/1 give 2. Rows with an empty ClassName are skipped.
            Me.bbv = (From r As DataRow In Me.bbs.AsEnumerable()
                      Where r("ClassName").ToString().Trim() <> ""
                      Select r("GradeName").ToString().Trim() & "|" & r("ClassName").ToString().Trim()).Distinct().Count()
            Me.bbw.Text = "إجمالي الطلاب" & ChrW(13) & ChrW(10) & Me.bbr.ToString()
            Me.bbx.Text = "لديهم رقم جوال" & ChrW(13) & ChrW(10) & Me.bbt.ToString()
            Me.bby.Text = "عدد الصفوف" & ChrW(13) & ChrW(10) & Me.bbu.ToString()
            Me.bbz.Text = "عدد الفصول" & ChrW(13) & ChrW(10) & Me.bbv.ToString()
        End Sub

        Friend Sub bco(ByVal preferredGrade As String)
            Me.bca = True
            Me.bcb.Items.Clear()
            Me.bcb.Items.Add("الكل")
            Dim enumerable As IEnumerable(Of String) = (From value As String In (From r As DataRow In Me.bbs.AsEnumerable()
                                                                                 Select r("GradeName").ToString().Trim())
                                                        Where value <> "").Distinct().OrderBy(Function(value As String) value)
            For Each text As String In enumerable
                Me.bcb.Items.Add(text)
            Next
            ' As in bay, the grade is kept only if it survives the reload; otherwise the catch-all
            ' entry at index 0 is selected.
            If preferredGrade <> "" AndAlso Me.bcb.Items.Contains(preferredGrade) Then
                Me.bcb.SelectedItem = preferredGrade
            Else
                Me.bcb.SelectedIndex = 0
            End If
            Me.bca = False
        End Sub

        Public bbo As Button
        Public bbp As ComboBox
        Public bbq As DataGridView
        Public bbr As Integer
        Public bbs As DataTable
        Public bbt As Integer
        Public bbu As Integer
        Public bbv As Integer
        Public bbw As Label
        Public bbx As Label
        Public bby As Label
        Public bbz As Label
        Public bca As Boolean
        Public bcb As ComboBox
        Public bcc As TextBox
        Public bcd As Label
        Public bce As System.Action
        Public bcf As System.Action(Of String)
        Public bcg As Panel
        Public bch As System.Action
        Public bci As System.Action(Of String)
        Public bcj As FrmMain
        Public bck As MethodInvoker
    End Class
End Class
