Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Test support for the SQL Server stand-in (stubs/SqlServer, .\SQLEXPRESS on 127.0.0.1): resets a
''' database and runs 003's schema script on it, runs parameterized SQL for setup and checks
''' (@p0, @p1, ... in the order of the values), and points 003 at a database.
''' Connects as 003's ModuleConnection does on a main device (Integrated Security; under Mono this
''' needs gss-ntlmssp and NTLM_USER_FILE, which the test script sets).
''' Where 003 reads its catalog: install.ini [MainServer] Database in CommonApplicationData\DRAVOVO,
''' then school-context.ini [SchoolContext] Database in LocalApplicationData\DRAVOVO, else
''' WhatsAppSenderPro. UseDatabase writes the second.
''' </summary>
Public Module TestDb

    Public Const MainDatabase As String = "WhatsAppSenderPro"

    ''' <summary>The database Exec, Scalar and Table run on; Reset sets it.</summary>
    Public Property Database As String = MainDatabase

    Public Function ConnectionString(Optional databaseName As String = Nothing) As String
        Dim b As New SqlConnectionStringBuilder With {
            .DataSource = ".\SQLEXPRESS",
            .InitialCatalog = If(databaseName, Database),
            .IntegratedSecurity = True,
            .TrustServerCertificate = True,
            .ConnectTimeout = 10
        }
        Return b.ConnectionString
    End Function

    ''' <summary>Drops and creates the database, then runs 003's schema script on it.</summary>
    Public Sub Reset(Optional databaseName As String = MainDatabase)
        If Not Regex.IsMatch(databaseName, "^[A-Za-z0-9_]+$") Then Throw New ArgumentException("bad database name", NameOf(databaseName))
        SqlConnection.ClearAllPools()
        Using cn As New SqlConnection(ConnectionString("master"))
            cn.Open()
            Using cmd As New SqlCommand("IF DB_ID(@p0) IS NOT NULL DROP DATABASE [" & databaseName & "];", cn)
                cmd.Parameters.AddWithValue("@p0", databaseName)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New SqlCommand("CREATE DATABASE [" & databaseName & "];", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Database = databaseName
        ' 003 opens the database just made (CleanSlate signs the user out after each test).
        UseDatabase(databaseName)
        For Each batch In Regex.Split(File.ReadAllText(SchemaScriptPath(), Encoding.UTF8), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            If batch.Trim() <> "" Then Exec(batch)
        Next
    End Sub

    ''' <summary>Beside 003's exe once the tests reference it, else in the source tree.</summary>
    Public Function SchemaScriptPath() As String
        Dim relative = Path.Combine("Database", "WhatsAppSenderPro.schema.sql")
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        If File.Exists(Path.Combine(dir, relative)) Then Return Path.Combine(dir, relative)
        Do While dir IsNot Nothing
            Dim candidate = Path.Combine(dir, "003_WhatsAppSenderPro", "src", relative)
            If File.Exists(candidate) Then Return candidate
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Throw New FileNotFoundException("schema script not found", relative)
    End Function

    ''' <summary>Makes 003 open this database: writes school-context.ini as SetActiveSchool does.</summary>
    Public Sub UseDatabase(databaseName As String)
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOVO")
        Directory.CreateDirectory(folder)
        File.WriteAllLines(Path.Combine(folder, "school-context.ini"), {"[SchoolContext]", "Database=" & databaseName}, New UTF8Encoding(False))
    End Sub

    Public Function Exec(sql As String, ParamArray values() As Object) As Integer
        Using cn As New SqlConnection(ConnectionString()), cmd = Command(sql, cn, values)
            cn.Open()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(ConnectionString()), cmd = Command(sql, cn, values)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function Table(sql As String, ParamArray values() As Object) As DataTable
        Dim result As New DataTable()
        Using cn As New SqlConnection(ConnectionString()), cmd = Command(sql, cn, values), da As New SqlDataAdapter(cmd)
            da.Fill(result)
        End Using
        Return result
    End Function

    Private Function Command(sql As String, cn As SqlConnection, values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, cn)
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Return cmd
    End Function

End Module
