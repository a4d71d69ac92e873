Partial Public Class FrmMain
    Inherits Form

#Region "الطلاب وأولياء الأمور"

    ''' <summary>
    ''' Filters the students grid from the search box that ShowContacts builds. The grey hint text
    ''' counts as an empty search.
    ''' </summary>
    Private Sub ApplyPremiumStudentsSearch()
        Dim found() As Control = pnlMainContent.Controls.Find("txtPremiumStudentsSearch", True)
        If found.Length = 0 OrElse dgvContactsMain Is Nothing Then Return

        Dim searchText As String = found(0).Text
        If searchText = "البحث بالاسم أو الهوية أو رقم الجوال" Then searchText = ""

        FilterPremiumPeopleGrid(dgvContactsMain, searchText, "FullName", "NationalID", "PhoneNumber", "GradeName", "ClassName")
    End Sub

    ''' <summary>
    ''' Counts the rows the column filter left visible and shows the figure in the page's
    ''' lblStudentsCount label, when the current page has one.
    ''' </summary>
    Private Sub UpdateStudentsCount(dgv As DataGridView)
        If dgv Is Nothing Then Return

        Dim visibleCount As Integer = 0
        For Each row As DataGridViewRow In dgv.Rows
            If Not row.IsNewRow AndAlso row.Visible Then visibleCount += 1
        Next

        Dim found() As Control = pnlMainContent.Controls.Find("lblStudentsCount", True)
        If found.Length > 0 Then
            found(0).Text = "عدد الطلاب: " & visibleCount.ToString()
        End If
    End Sub

#End Region

#Region "مزامنة الطلاب"

    Private Const StudentsSyncSearchPlaceholder As String = "بحث برقم الهوية أو جوال ولي الأمر"

    Private Sub TxtStudentsSyncSearch_GotFocus(sender As Object, e As EventArgs)
        If txtStudentsSyncSearch.Text = StudentsSyncSearchPlaceholder Then
            txtStudentsSyncSearch.Text = ""
            txtStudentsSyncSearch.ForeColor = Color.FromArgb(35, 45, 65)
        End If
        ' The search box border is drawn in the focus colour while the box is active.
        txtStudentsSyncSearch.Parent.Invalidate()
    End Sub

    Private Sub TxtStudentsSyncSearch_LostFocus(sender As Object, e As EventArgs)
        If txtStudentsSyncSearch.Text.Trim() = "" Then
            txtStudentsSyncSearch.Text = StudentsSyncSearchPlaceholder
            txtStudentsSyncSearch.ForeColor = Color.Gray
        End If
        txtStudentsSyncSearch.Parent.Invalidate()
    End Sub

    ''' <summary>
    ''' LoadStudentsSyncGrid treats the hint text as no search, so putting the hint back reloads
    ''' every student.
    ''' </summary>
    Private Sub TxtStudentsSyncSearch_TextChanged(sender As Object, e As EventArgs)
        LoadStudentsSyncGrid(txtStudentsSyncSearch.Text)
    End Sub

    Private Sub BtnStudentsSyncSelectAll_Click(sender As Object, e As EventArgs)
        If dgvStudentsSync Is Nothing Then Return

        ' A tick still being edited is committed first, so it is not undone after the loop.
        dgvStudentsSync.EndEdit()

        For Each row As DataGridViewRow In dgvStudentsSync.Rows
            If row.IsNewRow Then Continue For
            row.Cells("colSelect").Value = True
        Next
    End Sub

    Private Sub BtnStudentsSyncRefresh_Click(sender As Object, e As EventArgs)
        LoadStudentsSyncGrid(txtStudentsSyncSearch.Text)
    End Sub

    Private Sub BtnStudentsSync_Click(sender As Object, e As EventArgs)
        If dgvStudentsSync IsNot Nothing Then dgvStudentsSync.EndEdit()
        SyncSelectedStudents()
    End Sub

    ''' <summary>
    ''' The sync page is opened from the import tiles (IMPORT_SYNC), so back returns there.
    ''' </summary>
    Private Sub BtnStudentsSyncBack_Click(sender As Object, e As EventArgs)
        ShowImportTiles()
    End Sub

    Private Sub DrawStudentsSearchBorder(sender As Object, e As PaintEventArgs)
        Dim box As Control = DirectCast(sender, Control)
        Dim isActive As Boolean = txtStudentsSyncSearch IsNot Nothing AndAlso txtStudentsSyncSearch.Focused
        Dim borderColor As Color = If(isActive, Color.FromArgb(52, 152, 219), Color.FromArgb(210, 218, 230))

        Using borderPen As New Pen(borderColor, If(isActive, 2.0F, 1.0F))
            e.Graphics.DrawRectangle(borderPen, 0, 0, box.Width - 1, box.Height - 1)
        End Using
    End Sub

#End Region

End Class
