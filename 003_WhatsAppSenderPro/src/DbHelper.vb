' Reads and writes the contacts, message templates, WhatsApp settings and teachers tables in SQL
' Server, and sends WhatsApp template messages. Each database call opens its own connection from
' ModuleConnection's connection string and disposes it before returning. Most interactive calls
' show a MessageBox on failure and return False, 0 or an empty table, while the import helpers
' rethrow so their caller can count failed rows. ImportContactsFromExcel reads a workbook sheet,
' finds columns through GetExcelValue and CleanColumnName, normalizes phones with
' NormalizeSaudiPhone and upserts each row through AddStudentContactSilent. Deletes only clear
' IsActive, and each list query filters on that flag.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text

Module DbHelper

    ''' <summary>
    ''' Read from ModuleConnection on every access, so a changed connection string applies from the
    ''' next call on; each method builds a fresh SqlConnection from it and disposes it in a Using
    ''' block.
    ''' </summary>
    Private ReadOnly Property ConnectionString As String
        Get
            Return ModuleConnection.ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Opens a connection only to prove that the server and login work; the Return inside the Using
    ''' still closes it. Any failure, such as a wrong server name or bad credentials, shows the
    ''' error text and yields False.
    ''' </summary>
    Public Function TestConnection() As Boolean
        Try
            Using con As New SqlConnection(ConnectionString)
                con.Open()
                Return True
            End Using
        Catch ex As Exception
            MessageBox.Show("فشل الاتصال بقاعدة البيانات:" & vbCrLf & ex.Message,
                            "خطأ الاتصال",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts only rows with IsActive = 1, so contacts soft-deleted by DeleteContact are excluded;
    ''' rows whose IsActive is NULL are left out here too, although GetContactsTable lists them. On
    ''' any error the message is shown and the count falls back to 0.
    ''' </summary>
    Public Function GetContactsCount() As Integer
        Try
            Using con As New SqlConnection(ConnectionString)
                Dim sql As String = "SELECT COUNT(*) FROM WhatsAppContacts WHERE IsActive = 1"

                Using cmd As New SqlCommand(sql, con)
                    con.Open()
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء جلب عدد العملاء:" & vbCrLf & ex.Message,
                            "خطأ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Each text column goes through ISNULL, so NULL cells arrive in the grid as empty strings
    ''' rather than DBNull, and ISNULL(IsActive, 1) treats a missing flag as active. On failure the
    ''' message is shown and the empty, column-less table is still returned, so callers never
    ''' receive Nothing.
    ''' </summary>
    Public Function GetContactsTable() As DataTable
        Dim dt As New DataTable

        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()

                Dim sql As String = "SELECT ContactID, ISNULL(NationalID, '') AS NationalID, ISNULL(FullName, '') AS FullName, ISNULL(GradeName, '') AS GradeName, ISNULL(ClassName, '') AS ClassName, ISNULL(PhoneNumber, '') AS PhoneNumber FROM WhatsAppContacts WHERE ISNULL(IsActive, 1) = 1 ORDER BY FullName"

                Using cmd As New SqlCommand(sql, con)
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            End Using

        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء تحميل بيانات الطلاب:" & vbCrLf & ex.Message,
                            "خطأ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Inserts a contact that is active at once; NationalID, GradeName and ClassName are not part
    ''' of this insert. True means the statement ran without error.
    ''' </summary>
    Public Function AddContact(fullName As String,
                              phoneNumber As String,
                              groupName As String,
                              city As String,
                              hasOptIn As Boolean) As Boolean

        Try
            Using con As New SqlConnection(ConnectionString)
                Dim sql As String = "INSERT INTO WhatsAppContacts (FullName, PhoneNumber, GroupName, City, HasOptIn, IsActive) VALUES (@FullName, @PhoneNumber, @GroupName, @City, @HasOptIn, 1)"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@FullName", fullName)
                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                    cmd.Parameters.AddWithValue("@GroupName", groupName)
                    cmd.Parameters.AddWithValue("@City", city)
                    cmd.Parameters.AddWithValue("@HasOptIn", hasOptIn)

                    con.Open()
                    cmd.ExecuteNonQuery()
                    Return True
                End Using
            End Using
        Catch ex As SqlException
            ' SQL Server error 2627 is a unique constraint violation and 2601 a duplicate key in a
            ' unique index; both get the duplicate-phone warning, whichever unique key actually
            ' raised them.
            If ex.Number = 2627 OrElse ex.Number = 2601 Then
                MessageBox.Show("رقم الجوال مسجل مسبقًا ولا يمكن إضافته مرة أخرى.",
                                "رقم مكرر",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
            Else
                MessageBox.Show("حدث خطأ أثناء حفظ العميل:" & vbCrLf & ex.Message,
                                "خطأ",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
            End If

            Return False
        Catch ex As Exception
            ' Non-SQL failures, for example an invalid connection string, are shown with the
            ' general save-error text.
            MessageBox.Show("حدث خطأ أثناء حفظ العميل:" & vbCrLf & ex.Message,
                            "خطأ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same matching and return rules as AddStudentContactSilent. True only when a new row is
    ''' inserted; False when an existing row was updated. A failure throws.
    ''' </summary>
    Public Function AddStudentContactFromImport(nationalID As String,
                                                fullName As String,
                                                phoneNumber As String,
                                                gradeName As String,
                                                className As String) As Boolean
        ' Finds an existing row in up to two lookups on one open connection: by national ID when
        ' one is given, then, only if that found nothing, by the exact FullName and PhoneNumber
        ' pair. When several rows match, TOP 1 without ORDER BY may return any of them.
        Try
            Using con As New SqlConnection(ConnectionString)
                con.Open()

                Dim existingContactID As Integer = 0

                ' A blank national ID skips this lookup entirely, so an empty ID never matches
                ' other rows that were stored with an empty ID.
                If nationalID.Trim() <> "" Then
                    Dim sqlCheckByNationalID As String = "SELECT TOP 1 ContactID FROM WhatsAppContacts WHERE NationalID = @NationalID"

                    Using cmd As New SqlCommand(sqlCheckByNationalID, con)
                        cmd.Parameters.AddWithValue("@NationalID", nationalID)

                        Dim obj As Object = cmd.ExecuteScalar()
                        If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then
                            existingContactID = Convert.ToInt32(obj)
                        End If
                    End Using
                End If

                ' Name and phone are compared exactly as passed; no normalization happens in this
                ' method, so '0501234567' and '966501234567' count as different phones here.
                If existingContactID = 0 Then
                    Dim sqlCheckByNameAndPhone As String = "SELECT TOP 1 ContactID FROM WhatsAppContacts WHERE FullName = @FullName AND PhoneNumber = @PhoneNumber"

                    Using cmd As New SqlCommand(sqlCheckByNameAndPhone, con)
                        cmd.Parameters.AddWithValue("@FullName", fullName)
                        cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)

                        Dim obj As Object = cmd.ExecuteScalar()
                        If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then
                            existingContactID = Convert.ToInt32(obj)
                        End If
                    End Using
                End If

                If existingContactID > 0 Then
                    ' Worked case: an empty @NationalID becomes NULL through NULLIF, so COALESCE
                    ' keeps the stored NationalID; a value such as '1234' replaces it. Setting
                    ' IsActive = 1 brings back a contact that DeleteContact had hidden.
                    Dim sqlUpdate As String = "UPDATE WhatsAppContacts SET NationalID = COALESCE(NULLIF(@NationalID, ''), NationalID), FullName = @FullName, PhoneNumber = @PhoneNumber, GradeName = @GradeName, ClassName = @ClassName, IsActive = 1 WHERE ContactID = @ContactID"

                    Using cmd As New SqlCommand(sqlUpdate, con)
                        cmd.Parameters.AddWithValue("@NationalID", nationalID)
                        cmd.Parameters.AddWithValue("@FullName", fullName)
                        cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                        cmd.Parameters.AddWithValue("@GradeName", gradeName)
                        cmd.Parameters.AddWithValue("@ClassName", className)
                        cmd.Parameters.AddWithValue("@ContactID", existingContactID)
                        cmd.ExecuteNonQuery()
                    End Using

                    Return False
                End If

                ' Reached only when neither lookup matched. GroupName and City are stored as empty
                ' strings and HasOptIn as 1; NationalID is stored even when it is empty.
                Dim sql As String = "INSERT INTO WhatsAppContacts (NationalID, FullName, PhoneNumber, GradeName, ClassName, GroupName, City, HasOptIn, IsActive) VALUES (@NationalID, @FullName, @PhoneNumber, @GradeName, @ClassName, '', '', 1, 1)"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@NationalID", nationalID)
                    cmd.Parameters.AddWithValue("@FullName", fullName)
                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                    cmd.Parameters.AddWithValue("@GradeName", gradeName)
                    cmd.Parameters.AddWithValue("@ClassName", className)

                    cmd.ExecuteNonQuery()
                    Return True
                End Using
            End Using
        Catch
            ' Rethrows unchanged; the Using blocks have already disposed the command and
            ' connection by the time the caller sees the exception.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Strips spaces, dashes, plus signs and parentheses, then rewrites the two local mobile forms
    ''' to the 966 prefix. Example: '+966 (50) 123-4567' strips to '966501234567' and neither check
    ''' fires; '0501234567' (10 characters, starts 05) drops its 0 and gains 966; '501234567' (9
    ''' characters, starts 5) just gains 966. Other input returns only stripped, so callers check
    ''' for 12 characters starting 9665 themselves. Letters and other symbols are kept, and a
    ''' Nothing input throws at Trim.
    ''' </summary>
    Public Function NormalizeSaudiPhone(phoneNumber As String) As String
        Dim cleanNumber As String = phoneNumber.Trim()

        cleanNumber = cleanNumber.Replace(" ", "")
        cleanNumber = cleanNumber.Replace("-", "")
        cleanNumber = cleanNumber.Replace("+", "")
        cleanNumber = cleanNumber.Replace("(", "")
        cleanNumber = cleanNumber.Replace(")", "")

        If cleanNumber.StartsWith("05") AndAlso cleanNumber.Length = 10 Then
            cleanNumber = "966" & cleanNumber.Substring(1)
        End If

        ' Runs after the 05 rewrite, but a rewritten number is 12 characters and starts with 9, so
        ' it can never gain a second prefix.
        If cleanNumber.StartsWith("5") AndAlso cleanNumber.Length = 9 Then
            cleanNumber = "966" & cleanNumber
        End If

        Return cleanNumber
    End Function

    ''' <summary>
    ''' Overwrites the editable fields of one contact by ID; IsActive, NationalID, GradeName and
    ''' ClassName are not touched. The affected-row count is not read, so True means the statement
    ''' ran, including when no row has that ID. Duplicate keys get the same warning path as
    ''' AddContact.
    ''' </summary>
    Public Function UpdateContact(contactID As Integer,
                                  fullName As String,
                                  phoneNumber As String,
                                  groupName As String,
                                  city As String,
                                  hasOptIn As Boolean) As Boolean

        Try
            Using con As New SqlConnection(ConnectionString)
                Dim sql As String = "UPDATE WhatsAppContacts SET FullName = @FullName, PhoneNumber = @PhoneNumber, GroupName = @GroupName, City = @City, HasOptIn = @HasOptIn WHERE ContactID = @ContactID"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@FullName", fullName)
                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                    cmd.Parameters.AddWithValue("@GroupName", groupName)
                    cmd.Parameters.AddWithValue("@City", city)
                    cmd.Parameters.AddWithValue("@HasOptIn", hasOptIn)
                    cmd.Parameters.AddWithValue("@ContactID", contactID)

                    con.Open()
                    cmd.ExecuteNonQuery()
                    Return True
                End Using
            End Using
        Catch ex As SqlException
            If ex.Number = 2627 OrElse ex.Number = 2601 Then
                MessageBox.Show("رقم الجوال مسجل مسبقًا لعميل آخر.",
                                "رقم مكرر",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
            Else
                MessageBox.Show("حدث خطأ أثناء تعديل العميل:" & vbCrLf & ex.Message,
                                "خطأ",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
            End If

            Return False
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء تعديل العميل:" & vbCrLf & ex.Message,
                            "خطأ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Soft delete: the row stays with IsActive = 0, which hides it from GetContactsCount and
    ''' GetContactsTable. A later student import that matches it by national ID or by name and phone
    ''' sets IsActive back to 1.
    ''' </summary>
    Public Function DeleteContact(contactID As Integer) As Boolean
        Try
            Using con As New SqlConnection(ConnectionString)
                Dim sql As String = "UPDATE WhatsAppContacts SET IsActive = 0 WHERE ContactID = @ContactID"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@ContactID", contactID)
                    con.Open()
                    cmd.ExecuteNonQuery()
                    Return True
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء حذف العميل:" & vbCrLf & ex.Message,
                            "خطأ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a summary text rather than raising: inserted rows count as imported, matched and
    ''' refreshed rows as duplicates, and rows with a missing name or phone, an invalid phone or a
    ''' failed save as skipped.
    ''' </summary>
    Public Function ImportContactsFromExcel(filePath As String) As String
        Dim importedCount As Integer = 0
        Dim duplicateCount As Integer = 0
        Dim skippedCount As Integer = 0

        Try
            ' HDR=YES makes the first sheet row the header names that GetExcelValue matches
            ' against; IMEX=1 has the driver read mixed-type columns as text, so phone numbers and
            ' IDs arrive as strings rather than numbers.
            Dim conStr As String =
                "Provider=Microsoft.ACE.OLEDB.12.0;" &
                "Data Source=" & filePath & ";" &
                "Extended Properties='Excel 12.0 Xml;HDR=YES;IMEX=1';"

            Using oleCon As New OleDb.OleDbConnection(conStr)
                oleCon.Open()

                ' The Tables schema lists the workbook's sheets; only the row listed first is
                ' read, so data on any other sheet is ignored.
                Dim dt As DataTable = oleCon.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)

                If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                    Return "لم يتم العثور على أوراق داخل ملف Excel."
                End If

                Dim firstSheetName As String = dt.Rows(0)("TABLE_NAME").ToString()

                ' Brackets keep a sheet name that contains spaces or a trailing $ together as one
                ' identifier.
                Dim sql As String = "SELECT * FROM [" & firstSheetName & "]"

                Using adapter As New OleDb.OleDbDataAdapter(sql, oleCon)
                    Dim excelTable As New DataTable
                    adapter.Fill(excelTable)

                    ' Each row gets its own Try, so one bad row is counted as skipped without
                    ' stopping the rest of the sheet.
                    For Each row As DataRow In excelTable.Rows

                        Try
                            ' Each field tries its header spellings in order and takes the first
                            ' matching column with a non-null cell; a header 'Student Name' cleans
                            ' to 'studentname' and so matches 'StudentName'.
                            Dim nationalID As String = GetExcelValue(excelTable,
                                                                     row,
                                                                     "IdentificationID",
                                                                     "NationalID",
                                                                     "رقم الهوية",
                                                                     "رقم السجل",
                                                                     "السجل المدني",
                                                                     "الهوية")

                            Dim fullName As String = GetExcelValue(excelTable,
                                                                   row,
                                                                   "FullName",
                                                                   "StudentName",
                                                                   "اسم الطالب",
                                                                   "الطالب",
                                                                   "الاسم")

                            ' The first header in this list that exists with a non-null cell wins,
                            ' so the order decides which number is used when a sheet has several
                            ' phone columns.
                            Dim phoneNumber As String = GetExcelValue(excelTable,
                                                                      row,
                                                                      "MobileNumber",
                                                                      "PhoneNumber",
                                                                      "GuardianMobile",
                                                                      "ParentMobile",
                                                                      "جوال ولي الأمر",
                                                                      "جوال ولي الامر",
                                                                      "جوال الأب",
                                                                      "جوال الام",
                                                                      "رقم الجوال",
                                                                      "الجوال")

                            ' The grade is taken first from a ClassName header and the class first
                            ' from a SectionName header, so a sheet's ClassName column fills the
                            ' contact's GradeName field.
                            Dim gradeName As String = GetExcelValue(excelTable,
                                                                    row,
                                                                    "ClassName",
                                                                    "GradeName",
                                                                    "Grade",
                                                                    "الصف",
                                                                    "المرحلة")

                            Dim className As String = GetExcelValue(excelTable,
                                                                    row,
                                                                    "SectionName",
                                                                    "Section",
                                                                    "Class",
                                                                    "الفصل",
                                                                    "الشعبة")

                            ' Empty here covers a missing column, a null cell and a cell of only
                            ' whitespace, because GetExcelValue trims. National ID, grade and
                            ' class may all be empty.
                            If fullName = "" OrElse phoneNumber = "" Then
                                skippedCount += 1
                                Continue For
                            End If

                            ' Normalizing before validating lets '0501234567' and '501234567'
                            ' through as '966501234567'; that normalized form is also what gets
                            ' matched and stored. Anything that doesn't end up as 12 characters
                            ' beginning 9665 is skipped.
                            phoneNumber = NormalizeSaudiPhone(phoneNumber)

                            If phoneNumber.Length <> 12 OrElse Not phoneNumber.StartsWith("9665") Then
                                skippedCount += 1
                                Continue For
                            End If

                            ' AddStudentContactSilent returns False when it refreshed an
                            ' existing row. A failed save throws and is counted as skipped
                            ' below.
                            If AddStudentContactSilent(nationalID, fullName, phoneNumber, gradeName, className) Then
                                importedCount += 1
                            Else
                                duplicateCount += 1
                            End If

                        Catch
                            skippedCount += 1
                        End Try

                    Next
                End Using
            End Using

            ' Every row read from the sheet ends in exactly one of the three counts, so their sum
            ' equals the number of data rows.
            Return "تم الاستيراد بنجاح" & vbCrLf &
                   "عدد الطلاب المضافين: " & importedCount & vbCrLf &
                   "الطلاب المكررين أو الموجودين سابقًا: " & duplicateCount & vbCrLf &
                   "الصفوف التي لم يتم استيرادها: " & skippedCount

        Catch ex As Exception
            ' Reached when the file can't be opened or the sheet can't be listed or filled; any
            ' per-row counts gathered so far are discarded.
            Return "حدث خطأ أثناء استيراد Excel:" & vbCrLf & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Names are tried in the order given and, for each, the columns in sheet order, with both
    ''' sides passed through CleanColumnName so case, spaces, underscores, dashes and dots don't
    ''' matter. A matching column whose cell is DBNull doesn't end the search: later names are still
    ''' tried. A matching non-null cell returns its trimmed text even when that is empty. With no
    ''' match the result is an empty string, never Nothing.
    ''' </summary>
    Private Function GetExcelValue(dt As DataTable, row As DataRow, ParamArray possibleColumnNames() As String) As String
        For Each possibleName As String In possibleColumnNames

            Dim cleanName As String = CleanColumnName(possibleName)

            For Each col As DataColumn In dt.Columns
                If CleanColumnName(col.ColumnName) = cleanName Then

                    If row(col.ColumnName) IsNot Nothing AndAlso Not IsDBNull(row(col.ColumnName)) Then
                        Return row(col.ColumnName).ToString().Trim()
                    End If

                End If
            Next

        Next

        Return ""
    End Function

    ''' <summary>
    ''' Example: ' Phone_Number ' becomes 'phonenumber', equal to the cleaned 'PhoneNumber'. ToLower
    ''' uses the current culture, and a Nothing name becomes an empty string instead of throwing.
    ''' </summary>
    Private Function CleanColumnName(columnName As String) As String
        If columnName Is Nothing Then Return ""

        Return columnName.
            Trim().
            ToLower().
            Replace(" ", "").
            Replace("_", "").
            Replace("-", "").
            Replace(".", "")

    End Function

    ''' <summary>
    ''' Called once per sheet row by ImportContactsFromExcel, opening a new connection each time;
    ''' the lookups and the write run as separate statements with no transaction around them.
    ''' </summary>
    Private Function AddStudentContactSilent(nationalID As String,
                                             fullName As String,
                                             phoneNumber As String,
                                             gradeName As String,
                                             className As String) As Boolean
        Try
            Using con As New SqlConnection(ConnectionString)
                con.Open()

                Dim existingContactID As Integer = 0

                If nationalID.Trim() <> "" Then
                    Dim sqlCheckByNationalID As String = "SELECT TOP 1 ContactID FROM WhatsAppContacts WHERE NationalID = @NationalID"

                    Using cmd As New SqlCommand(sqlCheckByNationalID, con)
                        cmd.Parameters.AddWithValue("@NationalID", nationalID)

                        Dim obj As Object = cmd.ExecuteScalar()
                        If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then
                            existingContactID = Convert.ToInt32(obj)
                        End If
                    End Using
                End If

                ' The name-and-phone lookup runs only when the ID lookup found nothing or was
                ' skipped, so a row matched by national ID keeps that match even if its name or
                ' phone in the sheet has changed.
                If existingContactID = 0 Then
                    Dim sqlCheckByNameAndPhone As String = "SELECT TOP 1 ContactID FROM WhatsAppContacts WHERE FullName = @FullName AND PhoneNumber = @PhoneNumber"

                    Using cmd As New SqlCommand(sqlCheckByNameAndPhone, con)
                        cmd.Parameters.AddWithValue("@FullName", fullName)
                        cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)

                        Dim obj As Object = cmd.ExecuteScalar()
                        If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then
                            existingContactID = Convert.ToInt32(obj)
                        End If
                    End Using
                End If

                ' A match by national ID, or by name plus phone, is updated in place. That
                ' includes NationalID, unless the value from the sheet is empty. The False
                ' return means "not newly inserted".
                If existingContactID > 0 Then
                    Dim sqlUpdate As String = "UPDATE WhatsAppContacts SET NationalID = COALESCE(NULLIF(@NationalID, ''), NationalID), FullName = @FullName, PhoneNumber = @PhoneNumber, GradeName = @GradeName, ClassName = @ClassName, IsActive = 1 WHERE ContactID = @ContactID"

                    Using cmd As New SqlCommand(sqlUpdate, con)
                        cmd.Parameters.AddWithValue("@NationalID", nationalID)
                        cmd.Parameters.AddWithValue("@FullName", fullName)
                        cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                        cmd.Parameters.AddWithValue("@GradeName", gradeName)
                        cmd.Parameters.AddWithValue("@ClassName", className)
                        cmd.Parameters.AddWithValue("@ContactID", existingContactID)
                        cmd.ExecuteNonQuery()
                    End Using

                    Return False
                End If

                ' Insert path, reached only when neither lookup matched; every imported student
                ' gets empty GroupName and City and HasOptIn = 1.
                Dim sql As String = "INSERT INTO WhatsAppContacts (NationalID, FullName, PhoneNumber, GradeName, ClassName, GroupName, City, HasOptIn, IsActive) VALUES (@NationalID, @FullName, @PhoneNumber, @GradeName, @ClassName, '', '', 1, 1)"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@NationalID", nationalID)
                    cmd.Parameters.AddWithValue("@FullName", fullName)
                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                    cmd.Parameters.AddWithValue("@GradeName", gradeName)
                    cmd.Parameters.AddWithValue("@ClassName", className)

                    cmd.ExecuteNonQuery()
                    Return True
                End Using
            End Using
        Catch
            ' Any failure is passed on to the caller, including a null nationalID reaching
            ' Trim.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same insert as AddContact, but every exception, duplicate keys included, is swallowed and
    ''' reported only as False with no message, so the caller can't tell a duplicate from a
    ''' connection failure.
    ''' </summary>
    Public Function AddContactSilent(fullName As String,
                                      phoneNumber As String,
                                      groupName As String,
                                      city As String,
                                      hasOptIn As Boolean) As Boolean

        Try
            Using con As New SqlConnection(ConnectionString)
                Dim sql As String = "INSERT INTO WhatsAppContacts (FullName, PhoneNumber, GroupName, City, HasOptIn, IsActive) VALUES (@FullName, @PhoneNumber, @GroupName, @City, @HasOptIn, 1)"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@FullName", fullName)
                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                    cmd.Parameters.AddWithValue("@GroupName", groupName)
                    cmd.Parameters.AddWithValue("@City", city)
                    cmd.Parameters.AddWithValue("@HasOptIn", hasOptIn)

                    con.Open()
                    cmd.ExecuteNonQuery()
                    Return True
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Active templates only, newest first by TemplateID. The connection is never opened here
    ''' because SqlDataAdapter.Fill opens a closed connection itself and closes it again; on error
    ''' the message is shown and the empty table is returned.
    ''' </summary>
    Public Function GetTemplatesTable() As DataTable
        Dim dt As New DataTable

        Try
            Using con As New SqlConnection(ConnectionString)
                Dim sql As String = "SELECT TemplateID, TemplateName, DisplayName, MessageBody, LanguageCode, IsApproved, IsActive FROM WhatsAppTemplates WHERE IsActive = 1 ORDER BY TemplateID DESC"

                Using da As New SqlDataAdapter(sql, con)
                    da.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء جلب قوالب الرسائل:" & vbCrLf & ex.Message,
                            "خطأ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Stores a new active template. MessageBody is saved, but SendWhatsAppTemplateMessage posts
    ''' only the template name and language code, so the body text is not part of what gets sent.
    ''' </summary>
    Public Function AddTemplate(templateName As String,
                                displayName As String,
                                messageBody As String,
                                languageCode As String,
                                isApproved As Boolean) As Boolean

        Try
            Using con As New SqlConnection(ConnectionString)
                Dim sql As String = "INSERT INTO WhatsAppTemplates (TemplateName, DisplayName, MessageBody, LanguageCode, IsApproved, IsActive) VALUES (@TemplateName, @DisplayName, @MessageBody, @LanguageCode, @IsApproved, 1)"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@TemplateName", templateName)
                    cmd.Parameters.AddWithValue("@DisplayName", displayName)
                    cmd.Parameters.AddWithValue("@MessageBody", messageBody)
                    cmd.Parameters.AddWithValue("@LanguageCode", languageCode)
                    cmd.Parameters.AddWithValue("@IsApproved", isApproved)

                    con.Open()
                    cmd.ExecuteNonQuery()
                    Return True
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء حفظ القالب:" & vbCrLf & ex.Message,
                            "خطأ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Leaves IsActive alone, so a template hidden by DeleteTemplate stays hidden after an update.
    ''' As with UpdateContact, True does not confirm that the ID exists.
    ''' </summary>
    Public Function UpdateTemplate(templateID As Integer,
                                   templateName As String,
                                   displayName As String,
                                   messageBody As String,
                                   languageCode As String,
                                   isApproved As Boolean) As Boolean

        Try
            Using con As New SqlConnection(ConnectionString)
                Dim sql As String = "UPDATE WhatsAppTemplates SET TemplateName = @TemplateName, DisplayName = @DisplayName, MessageBody = @MessageBody, LanguageCode = @LanguageCode, IsApproved = @IsApproved WHERE TemplateID = @TemplateID"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@TemplateName", templateName)
                    cmd.Parameters.AddWithValue("@DisplayName", displayName)
                    cmd.Parameters.AddWithValue("@MessageBody", messageBody)
                    cmd.Parameters.AddWithValue("@LanguageCode", languageCode)
                    cmd.Parameters.AddWithValue("@IsApproved", isApproved)
                    cmd.Parameters.AddWithValue("@TemplateID", templateID)

                    con.Open()
                    cmd.ExecuteNonQuery()
                    Return True
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء تعديل القالب:" & vbCrLf & ex.Message,
                            "خطأ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Soft delete: the template row stays with IsActive = 0 and drops out of GetTemplatesTable.
    ''' </summary>
    Public Function DeleteTemplate(templateID As Integer) As Boolean
        Try
            Using con As New SqlConnection(ConnectionString)
                Dim sql As String = "UPDATE WhatsAppTemplates SET IsActive = 0 WHERE TemplateID = @TemplateID"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@TemplateID", templateID)

                    con.Open()
                    cmd.ExecuteNonQuery()
                    Return True
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء حذف القالب:" & vbCrLf & ex.Message,
                            "خطأ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns at most one row: the active setting with the highest SettingID. SaveWhatsAppSettings
    ''' leaves one row active, and the ORDER BY still picks the newest if more are active.
    ''' </summary>
    Public Function GetWhatsAppSettings() As DataTable
        Dim dt As New DataTable

        Try
            Using con As New SqlConnection(ConnectionString)
                Dim sql As String = "SELECT TOP 1 SettingID, PhoneNumberID, BusinessAccountID, AccessToken, ApiUrl, IsActive FROM WhatsAppSettings WHERE IsActive = 1 ORDER BY SettingID DESC"

                Using da As New SqlDataAdapter(sql, con)
                    da.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء جلب إعدادات واتساب:" & vbCrLf & ex.Message,
                            "خطأ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Each save appends a new row instead of editing the current one, so earlier settings remain
    ''' in the table as inactive history.
    ''' </summary>
    Public Function SaveWhatsAppSettings(phoneNumberID As String,
                                         businessAccountID As String,
                                         accessToken As String,
                                         apiUrl As String) As Boolean

        Try
            Using con As New SqlConnection(ConnectionString)
                con.Open()

                ' Every row is switched off before the new one is inserted, and the two statements
                ' run in one transaction. If the insert fails, the old rows stay active.
                Dim tx As SqlTransaction = con.BeginTransaction()
                Dim disableOldSql As String = "UPDATE WhatsAppSettings SET IsActive = 0"
                Using disableCmd As New SqlCommand(disableOldSql, con, tx)
                    disableCmd.ExecuteNonQuery()
                End Using

                Dim insertSql As String = "INSERT INTO WhatsAppSettings (PhoneNumberID, BusinessAccountID, AccessToken, ApiUrl, IsActive) VALUES (@PhoneNumberID, @BusinessAccountID, @AccessToken, @ApiUrl, 1)"

                Using cmd As New SqlCommand(insertSql, con, tx)
                    cmd.Parameters.AddWithValue("@PhoneNumberID", phoneNumberID)
                    cmd.Parameters.AddWithValue("@BusinessAccountID", businessAccountID)
                    cmd.Parameters.AddWithValue("@AccessToken", accessToken)
                    cmd.Parameters.AddWithValue("@ApiUrl", apiUrl)
                    cmd.ExecuteNonQuery()
                End Using

                tx.Commit()
            End Using

            ' Placed after the Using, so it is reached only once Commit has run.
            Return True
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء حفظ إعدادات واتساب:" & vbCrLf & ex.Message,
                            "خطأ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reduces GetWhatsAppSettings to its single row or Nothing; a load error has already shown its
    ''' message and ends up here as Nothing.
    ''' </summary>
    Public Function GetActiveWhatsAppSettingsRow() As DataRow
        Dim dt As DataTable = GetWhatsAppSettings()

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return Nothing
        End If

        Return dt.Rows(0)
    End Function

    ''' <summary>
    ''' Returns a display text instead of throwing: a setup or validation message, a success text
    ''' with the raw API reply, or a failure text. Checks run in the order settings, phone, template
    ''' name, so the first problem found is the one reported. Settings are reloaded from the
    ''' database on every call.
    ''' </summary>
    Public Function SendWhatsAppTemplateMessage(toPhoneNumber As String,
                                                templateName As String,
                                                languageCode As String) As String
        Dim phoneNumberID As String = ""
        Dim accessToken As String = ""
        Dim apiUrl As String = ""
        Dim finalUrl As String = ""

        Try
            ' ServicePointManager is process-wide in .NET Framework, so this assignment also
            ' applies to every later HttpWebRequest in the program and replaces any other
            ' protocols that were enabled.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim settingsRow As DataRow = GetActiveWhatsAppSettingsRow()

            If settingsRow Is Nothing Then
                Return "لا توجد إعدادات واتساب محفوظة. فضلاً أدخل الإعدادات أولاً."
            End If

            ' ToString turns a DBNull cell into an empty string, which the completeness check
            ' below then rejects.
            phoneNumberID = settingsRow("PhoneNumberID").ToString().Trim()
            accessToken = settingsRow("AccessToken").ToString().Trim()
            apiUrl = settingsRow("ApiUrl").ToString().Trim()

            If phoneNumberID = "" OrElse accessToken = "" OrElse apiUrl = "" Then
                Return "إعدادات واتساب غير مكتملة."
            End If

            ' Same rule as the Excel import: after NormalizeSaudiPhone the number must be 12
            ' characters starting 9665; '0512345678' becomes '966512345678' and passes.
            toPhoneNumber = NormalizeSaudiPhone(toPhoneNumber)

            If toPhoneNumber.Length <> 12 OrElse Not toPhoneNumber.StartsWith("9665") Then
                Return "رقم الجوال غير صحيح. مثال صحيح: 966512345678"
            End If

            If templateName.Trim() = "" Then
                Return "اسم القالب فارغ."
            End If

            ' A blank language code falls back to en_US; any other value is sent as given, after
            ' trimming.
            If languageCode.Trim() = "" Then
                languageCode = "en_US"
            End If

            templateName = templateName.Trim()
            languageCode = languageCode.Trim()

            ' TrimEnd removes every trailing slash so exactly one separates the base from the
            ' phone number ID: apiUrl 'A//' with ID 'P' gives 'A/P/messages'.
            finalUrl = apiUrl.TrimEnd("/"c) & "/" & phoneNumberID & "/messages"

            ' Builds the template message body by string concatenation: messaging_product, the
            ' recipient number, type template, and the template name with its language code. No
            ' components or parameters are included.
            Dim postData As String =
                "{" &
                """messaging_product"":""whatsapp""," &
                """to"":""" & toPhoneNumber & """," &
                """type"":""template""," &
                """template"":" & "{" &
                """name"":""" & templateName & """," &
                """language"":" & "{" &
                """code"":""" & languageCode & """}" &
                "}" &
                "}"

            ' The stored token goes in a Bearer Authorization header; ContentLength is set from
            ' the UTF-8 byte count, not the character count, so multi-byte text is sized
            ' correctly.
            Dim request As HttpWebRequest = CType(WebRequest.Create(finalUrl), HttpWebRequest)

            request.Method = "POST"
            request.ContentType = "application/json"
            request.Accept = "application/json"
            request.Headers.Add("Authorization", "Bearer " & accessToken)

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            request.ContentLength = byteArray.Length

            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            ' GetResponse throws WebException for non-success HTTP statuses, so reaching this
            ' block means the API accepted the request; its reply is appended as unparsed text.
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream())
                    Dim responseText As String = reader.ReadToEnd()

                    Return "تم إرسال الطلب بنجاح." & vbCrLf &
                           "PhoneNumberID: " & phoneNumberID & vbCrLf &
                           "URL: " & finalUrl & vbCrLf &
                           responseText
                End Using
            End Using

        Catch ex As WebException
            ' The API's error body is read from ex.Response when there is one, and the report
            ' shows the token's length rather than its value. The inner Try keeps a failure while
            ' reading that body inside this function, falling back to ex.Message alone.
            Try
                If ex.Response IsNot Nothing Then
                    Using reader As New StreamReader(ex.Response.GetResponseStream())
                        Dim errorText As String = reader.ReadToEnd()

                        Return "فشل إرسال رسالة واتساب:" & vbCrLf &
                               "PhoneNumberID المستخدم: " & phoneNumberID & vbCrLf &
                               "URL المستخدم: " & finalUrl & vbCrLf &
                               "طول التوكن المحفوظ: " & accessToken.Length.ToString() & vbCrLf &
                               errorText
                    End Using
                End If

                Return "فشل إرسال رسالة واتساب:" & vbCrLf &
                       "PhoneNumberID المستخدم: " & phoneNumberID & vbCrLf &
                       "URL المستخدم: " & finalUrl & vbCrLf &
                       "طول التوكن المحفوظ: " & accessToken.Length.ToString() & vbCrLf &
                       ex.Message
            Catch
                Return "فشل إرسال رسالة واتساب:" & vbCrLf & ex.Message
            End Try
        Catch ex As Exception
            ' Any other failure ends here, including a Nothing phone number, template name or
            ' language code reaching Trim.
            Return "حدث خطأ أثناء إرسال رسالة واتساب:" & vbCrLf & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Upsert for the Teachers table built like the student import: look up by national ID when
    ''' given, otherwise by exact name and phone, then update the match or insert a new row. True
    ''' means a teacher was inserted and False that an existing one was updated; failures are
    ''' rethrown to the caller.
    ''' </summary>
    Public Function AddTeacherFromImport(nationalID As String,
                                         fullName As String,
                                         phoneNumber As String,
                                         specialization As String,
                                         teachingSubject As String) As Boolean
        Try
            Using con As New SqlConnection(ConnectionString)
                con.Open()

                Dim existingTeacherID As Integer = 0

                If nationalID.Trim() <> "" Then
                    Dim sqlCheckByNationalID As String = "SELECT TOP 1 TeacherID FROM Teachers WHERE NationalID = @NationalID"

                    Using cmd As New SqlCommand(sqlCheckByNationalID, con)
                        cmd.Parameters.AddWithValue("@NationalID", nationalID)

                        Dim obj As Object = cmd.ExecuteScalar()
                        If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then
                            existingTeacherID = Convert.ToInt32(obj)
                        End If
                    End Using
                End If

                If existingTeacherID = 0 Then
                    Dim sqlCheckByNameAndPhone As String = "SELECT TOP 1 TeacherID FROM Teachers WHERE FullName = @FullName AND PhoneNumber = @PhoneNumber"

                    Using cmd As New SqlCommand(sqlCheckByNameAndPhone, con)
                        cmd.Parameters.AddWithValue("@FullName", fullName)
                        cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)

                        Dim obj As Object = cmd.ExecuteScalar()
                        If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then
                            existingTeacherID = Convert.ToInt32(obj)
                        End If
                    End Using
                End If

                If existingTeacherID > 0 Then
                    ' Unlike the student updates, this also stamps UpdatedAt with the server clock
                    ' through GETDATE(); the insert below leaves UpdatedAt out.
                    Dim sqlUpdate As String = "UPDATE Teachers SET NationalID = COALESCE(NULLIF(@NationalID, ''), NationalID), FullName = @FullName, PhoneNumber = @PhoneNumber, Specialization = @Specialization, TeachingSubject = @TeachingSubject, IsActive = 1, UpdatedAt = GETDATE() WHERE TeacherID = @TeacherID"

                    Using cmd As New SqlCommand(sqlUpdate, con)
                        cmd.Parameters.AddWithValue("@NationalID", nationalID)
                        cmd.Parameters.AddWithValue("@FullName", fullName)
                        cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                        cmd.Parameters.AddWithValue("@Specialization", specialization)
                        cmd.Parameters.AddWithValue("@TeachingSubject", teachingSubject)
                        cmd.Parameters.AddWithValue("@TeacherID", existingTeacherID)
                        cmd.ExecuteNonQuery()
                    End Using

                    Return False
                End If

                ' No normalization or format check happens in this method, so the phone is stored
                ' exactly as the caller passed it.
                Dim sql As String = "INSERT INTO Teachers (NationalID, FullName, PhoneNumber, Specialization, TeachingSubject, IsActive) VALUES (@NationalID, @FullName, @PhoneNumber, @Specialization, @TeachingSubject, 1)"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@NationalID", nationalID)
                    cmd.Parameters.AddWithValue("@FullName", fullName)
                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                    cmd.Parameters.AddWithValue("@Specialization", specialization)
                    cmd.Parameters.AddWithValue("@TeachingSubject", teachingSubject)
                    cmd.ExecuteNonQuery()
                    Return True
                End Using
            End Using

        Catch
            Throw
        End Try
    End Function

End Module
