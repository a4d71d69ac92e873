Imports System.IO
Imports System.Reflection
Imports ClosedXML.Excel
Imports WhatsAppSenderPro

''' <summary>
''' Jobs 10, 11, 12, 14 and 16: students, the deleted-students archive, teachers, the students
''' import and the students sync page. FrmMain is built but not shown (showing it runs the
''' activation check, which refuses a test database); its pages are opened through the private
''' methods its tiles and buttons call. Adding, editing and deleting students sit behind
''' CanModifyPlatformData, which asks the platform server: the tests start after it.
''' </summary>
Public Class StudentsTests

    Friend Shared Function Invoke(target As Object, name As String, ParamArray args() As Object) As Object
        Dim method = target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        Try
            Return method.Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Friend Shared Function Field(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target), T)
    End Function

    ''' <summary>
    ''' Opens a page the way its tile does. In a window that is never shown, a grid that got its
    ''' DataSource before it was placed on the page stays unbound; handing it the window's binding
    ''' context binds it as showing the window would.
    ''' </summary>
    Friend Shared Sub OpenPage(main As FrmMain, methodName As String)
        Invoke(main, methodName)
        BindGrids(main)
    End Sub

    Private Shared Sub BindGrids(parent As Control)
        For Each child As Control In parent.Controls
            If TypeOf child Is DataGridView AndAlso DirectCast(child, DataGridView).DataSource IsNot Nothing Then child.BindingContext = parent.FindForm().BindingContext
            BindGrids(child)
        Next
    End Sub

    ''' <summary>A fresh main database, which 003 is pointed at.</summary>
    Friend Shared Sub ResetDb()
        TestDb.Reset()
        TestDb.UseDatabase(TestDb.Database)
    End Sub

    ''' <summary>The main window with a handle, so its grids bind, but not shown.</summary>
    Friend Shared Function OpenMain() As FrmMain
        Dim main As New FrmMain()
        Dim handle = main.Handle
        Return main
    End Function

    Friend Shared Function Find(Of T As Control)(root As Control, name As String) As T
        Return DirectCast(root.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Raises a control's Click as a user's click does (PerformClick needs a shown form).</summary>
    Friend Shared Sub Click(control As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(control, {EventArgs.Empty})
    End Sub

    Private Shared Function AddStudentRow(nationalId As String, name As String, phone As String, Optional active As Integer = 1) As Integer
        TestDb.Exec("INSERT INTO dbo.WhatsAppContacts(NationalID,FullName,GradeName,ClassName,PhoneNumber,IsActive) VALUES(@p0,@p1,N'الأول',N'1',@p2,@p3)", nationalId, name, phone, active)
        Return CInt(TestDb.Scalar("SELECT ContactID FROM dbo.WhatsAppContacts WHERE FullName=@p0", name))
    End Function

    ''' <summary>Fills the editor's boxes (Nothing leaves a box as loaded) and presses Save.</summary>
    Private Shared Sub SaveStudent(editor As FrmStudentEditor, ParamArray values() As String)
        editor.Show()
        Dim boxes = {"txtNationalID", "txtFullName", "txtGradeName", "txtClassName", "txtPhoneNumber"}
        For i = 0 To boxes.Length - 1
            If values(i) IsNot Nothing Then Field(Of TextBox)(editor, boxes(i)).Text = values(i)
        Next
        Invoke(editor, "btnSave_Click", editor, EventArgs.Empty)
        Assert.Equal(DialogResult.OK, editor.DialogResult)
    End Sub

    <Fact>
    Public Sub Students_AddEditSearchAndDelete()
        ResetDb()
        SignIn.AsAdministrator()
        Using answers As New ModalAnswerer(), main As FrmMain = OpenMain()
            SaveStudent(New FrmStudentEditor(), "1012345678", "سالم أحمد", "الأول", "1", "0501112233")
            Dim id = CInt(TestDb.Scalar("SELECT ContactID FROM dbo.WhatsAppContacts WHERE NationalID=@p0", "1012345678"))
            Assert.Equal("966501112233", CStr(TestDb.Scalar("SELECT PhoneNumber FROM dbo.WhatsAppContacts WHERE ContactID=@p0", id)))

            Dim editor As New FrmStudentEditor()
            editor.LoadStudentForEdit(id, "1012345678", "سالم أحمد", "الأول", "1", "966501112233")
            SaveStudent(editor, Nothing, "سالم أحمد علي", Nothing, "2", Nothing)
            Assert.Equal("سالم أحمد علي", CStr(TestDb.Scalar("SELECT FullName FROM dbo.WhatsAppContacts WHERE ContactID=@p0", id)))

            AddStudentRow("1099999999", "خالد يوسف", "966509998877")
            OpenPage(main, "ShowContacts")
            Find(Of TextBox)(main, "txtPremiumStudentsSearch").Text = "علي"
            Dim view = DirectCast(Field(Of DataGridView)(main, "dgvContactsMain").DataSource, DataTable).DefaultView
            Assert.Equal(1, view.Count)
            Assert.Equal(id, CInt(view(0)("ContactID")))

            Assert.True(CBool(Invoke(main, "DeleteStudent", id)))
            Assert.False(CBool(TestDb.Scalar("SELECT IsActive FROM dbo.WhatsAppContacts WHERE ContactID=@p0", id)))
            ' Reloading the list (as clearing a column filter does) shows the other student only.
            Invoke(main, "RefreshContactsGridOnly")
            Dim rows = DirectCast(Field(Of DataGridView)(main, "dgvContactsMain").DataSource, DataTable).Rows.Cast(Of DataRow)()
            Assert.Equal("خالد يوسف", rows.Single()("StudentName"))
        End Using
    End Sub

    <Fact>
    Public Sub StudentEditor_RefusesANationalIdAlreadyRegistered()
        ResetDb()
        AddStudentRow("1012345678", "سالم أحمد", "966501112233")
        Using answers As New ModalAnswerer(), editor As New FrmStudentEditor()
            editor.Show()
            For Each pair In {"txtNationalID|1012345678", "txtFullName|طالب آخر", "txtGradeName|الثاني", "txtClassName|1", "txtPhoneNumber|0507654321"}
                Field(Of TextBox)(editor, pair.Split("|"c)(0)).Text = pair.Split("|"c)(1)
            Next
            Invoke(editor, "btnSave_Click", editor, EventArgs.Empty)
            Assert.Contains("مسجل مسبقاً", answers.AllText)
            Assert.NotEqual(DialogResult.OK, editor.DialogResult)
            Assert.Equal(1, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.WhatsAppContacts")))
        End Using
    End Sub

    <Fact>
    Public Sub DeletedStudent_RestoreButtonKeepsTheSubscriptionCheck_ThenRestores()
        ResetDb()
        SignIn.AsAdministrator()
        Dim id = AddStudentRow("1000000001", "طالب محذوف", "966500000001", 0)
        Using answers As New ModalAnswerer(), main As FrmMain = OpenMain()
            OpenPage(main, "ShowDeletedStudentsArchive")
            Find(Of DataGridView)(main, "dgvDeletedStudentsArchive").Rows(0).Cells("SelectStudent").Value = True
            Click(Find(Of Button)(main, "btnRestoreDeletedStudents"))
            ' No subscription is recorded, so SubscriptionGuard refuses and nothing is restored.
            Assert.Contains("تعذر قراءة بيانات الاشتراك", answers.AllText)
            Assert.False(CBool(TestDb.Scalar("SELECT IsActive FROM dbo.WhatsAppContacts WHERE ContactID=@p0", id)))

            Assert.True(CBool(Invoke(main, "RestoreStudent", id, True)))
            Assert.True(CBool(TestDb.Scalar("SELECT IsActive FROM dbo.WhatsAppContacts WHERE ContactID=@p0", id)))
        End Using
    End Sub

    <Fact>
    Public Sub Teacher_AddFromTheTeachersPage()
        ResetDb()
        SignIn.AsAdministrator()
        Using answers As New ModalAnswerer(), main As FrmMain = OpenMain()
            answers.Fill = Function(f As Form)
                               If Not TypeOf f Is FrmTeacherEditor Then Return False
                               For Each pair In {"txtNationalID|1122334455", "txtFullName|أحمد المعلم", "txtPhoneNumber|0551234567", "txtSpecialization|رياضيات"}
                                   Field(Of TextBox)(f, pair.Split("|"c)(0)).Text = pair.Split("|"c)(1)
                               Next
                               f.BeginInvoke(New Action(Sub() Invoke(f, "btnSave_Click", f, EventArgs.Empty)))
                               Return True
                           End Function
            Invoke(main, "btnAddTeacher_Click", main, EventArgs.Empty)
            BindGrids(main)
            Assert.Equal("رياضيات", CStr(TestDb.Scalar("SELECT Specialization FROM dbo.Teachers WHERE NationalID=@p0 AND IsActive=1", "1122334455")))
            ' Saving reopens the teachers page with the new teacher in its grid.
            Assert.Equal(1, Field(Of DataGridView)(main, "dgvTeachersMain").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Teacher_DeletedLeavesTheList_RestoredLeavesTheArchive()
        ResetDb()
        SignIn.AsAdministrator()
        TestDb.Exec("INSERT INTO dbo.Teachers(NationalID,FullName,IsActive) VALUES(N'1122334455',N'أحمد المعلم',1),(N'1122334466',N'سعد المعلم',1)")
        Using answers As New ModalAnswerer() With {.Answer = DialogResult.Yes}, main As FrmMain = OpenMain()
            OpenPage(main, "ShowTeachers")
            Field(Of DataGridView)(main, "dgvTeachersMain").Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("FullName").Value) = "أحمد المعلم").Cells("SelectTeacher").Value = True
            Invoke(main, "btnDeleteTeacher_Click", main, EventArgs.Empty)
            BindGrids(main)
            Assert.Equal({"سعد المعلم"}, Field(Of DataGridView)(main, "dgvTeachersMain").Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("FullName").Value)))

            OpenPage(main, "ShowDeletedTeachersArchive")
            Find(Of DataGridView)(main, "dgvDeletedTeachersArchive").Rows(0).Cells("SelectTeacher").Value = True
            Click(Find(Of Button)(main, "btnRestoreDeletedTeachers"))
            BindGrids(main)
            Assert.Contains("تم استرجاع عدد 1 معلم", answers.AllText)
            Assert.Equal(0, Find(Of DataGridView)(main, "dgvDeletedTeachersArchive").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ImportStudents_PreviewsTheSheet_AndImportNeedsTheSubscription()
        ResetDb()
        Dim file = Path.Combine(Path.GetTempPath(), "import_" & Guid.NewGuid().ToString("N") & ".xlsx")
        Using wb As New XLWorkbook()
            Dim ws = wb.Worksheets.Add("طلاب")
            Dim rows = {({"سالم أحمد", "0501112233", "1012345678"}), ({"خالد يوسف", "0509998877", "1022222222"}),
                        ({"فهد علي", "0503334455", ""}), ({"ماجد سعد", "0504445566", "1033333333"}), ({"نايف عمر", "0505556677", "1044444444"})}
            For r = 0 To rows.Length - 1
                For c = 0 To 2
                    ws.Cell(r + 1, c + 1).Value = rows(r)(c)
                Next
            Next
            wb.SaveAs(file)
        End Using

        Using answers As New ModalAnswerer With {.FilePath = file}, frm As New FrmImportContactsExcel()
            frm.Show()
            Click(Find(Of Button)(frm, "btnChooseExcelVisible"))
            Dim data = Field(Of DataTable)(frm, "excelData")
            Assert.Equal(5, data.Rows.Count)
            Assert.Equal("", data.Rows(2)(2))
            Assert.Equal("0501112233", data.Rows(0)(1))

            ' Sorting the preview by a data column's header keeps every row ticked for the import.
            Dim preview = Find(Of DataGridView)(frm, "dgvPreview")
            Dim nameColumn = preview.Columns.Cast(Of DataGridViewColumn)().First(Function(c) c.Name <> "ImportSelected")
            Invoke(preview, "OnColumnHeaderMouseClick", New DataGridViewCellMouseEventArgs(nameColumn.Index, -1, 0, 0, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
            Assert.Equal(5, preview.Rows.Cast(Of DataGridViewRow)().Count(Function(r) True.Equals(r.Cells("ImportSelected").Value)))

            ' With no open main window the subscription's student limit cannot be read: nothing is imported.
            Click(Find(Of Button)(frm, "btnImport"))
            Assert.Contains("للتحقق من الاشتراك", answers.AllText)
            Assert.Equal(0, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.WhatsAppContacts")))
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub ImportStudents_ARowWithoutNationalId_KeepsTheStoredOne()
        ResetDb()
        Dim id = AddStudentRow("1012345678", "سالم أحمد", "966501112233")
        ' The sheet's row has no national ID and matches the stored student by name and phone.
        Assert.False(DbHelper.AddStudentContactFromImport("", "سالم أحمد", "966501112233", "الثاني", "2"))
        Assert.Equal("1012345678", CStr(TestDb.Scalar("SELECT NationalID FROM dbo.WhatsAppContacts WHERE ContactID=@p0", id)))
        Assert.Equal("الثاني", CStr(TestDb.Scalar("SELECT GradeName FROM dbo.WhatsAppContacts WHERE ContactID=@p0", id)))
    End Sub

    <Fact>
    Public Sub StudentsSync_SkipsAStudentWithoutNationalId()
        ResetDb()
        AddStudentRow("", "فهد بلا هوية", "966503334455")
        AddStudentRow("1012345678", "سالم أحمد", "966501112233")
        Using answers As New ModalAnswerer(), main As FrmMain = OpenMain()
            OpenPage(main, "ShowStudentsSync")
            Dim grid = Field(Of DataGridView)(main, "dgvStudentsSync")
            Assert.Equal(2, grid.Rows.Count)

            Field(Of TextBox)(main, "txtStudentsSyncSearch").Text = "فهد"
            Assert.Equal(1, grid.Rows.Count)
            Click(Find(Of Button)(main, "btnStudentsSyncSelectAll"))
            Click(Find(Of Button)(main, "btnStudentsSync"))

            ' The student without a national ID is never sent to the parent-app server.
            Assert.Contains("لا يوجد طالب قابل للمزامنة", answers.AllText)
            Assert.False(CBool(TestDb.Scalar("SELECT IsSynced FROM dbo.WhatsAppContacts WHERE FullName=@p0", "فهد بلا هوية")))
        End Using
    End Sub

End Class

''' <summary>
''' Closes the modal windows a test's code opens, on this thread. A file dialog (Mono's own, which
''' ignores a DialogResult set from outside) gets FilePath typed into its file name box and its
''' Save or Open button pressed. Fill may take over any other window (return True); the rest are
''' recorded as DialogWatcher describes them and closed with Answer (No: "open the file now?" is
''' declined).
''' </summary>
Friend Class ModalAnswerer
    Implements IDisposable

    Public Property FilePath As String
    Public Property Answer As DialogResult = DialogResult.No
    Public Property Fill As Func(Of Form, Boolean)
    Public ReadOnly Property Seen As New List(Of String)

    Private ReadOnly handled As New HashSet(Of Form)
    Private ReadOnly poll As New Timer With {.Interval = 50}

    Public Sub New()
        AddHandler poll.Tick, AddressOf Poll_Tick
        poll.Start()
    End Sub

    Public ReadOnly Property AllText As String
        Get
            Return String.Join(Environment.NewLine, Seen)
        End Get
    End Property

    Private Sub Poll_Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse Not f.Visible OrElse handled.Contains(f) Then Continue For
            handled.Add(f)
            Dim nameBox = f.Controls.OfType(Of ComboBox)().FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            Dim okButton = f.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "Save" OrElse b.Text = "Open")
            If nameBox IsNot Nothing AndAlso okButton IsNot Nothing Then
                Seen.Add("file dialog: " & f.Text)
                nameBox.Text = FilePath
                okButton.PerformClick()
            ElseIf Fill Is Nothing OrElse Not Fill(f) Then
                Seen.Add(DialogWatcher.Describe(f))
                f.DialogResult = Answer
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        poll.Stop()
        poll.Dispose()
    End Sub

End Class
