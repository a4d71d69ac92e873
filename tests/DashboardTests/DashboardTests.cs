/*
 * Integration tests for the dashboard web app, which WebApplicationFactory<Program> hosts in
 * process. Each test instance writes two ini files that list two schools and name School2's
 * database as the active one, and Dispose puts the earlier files back. The schools and health
 * tests need only those files. The summary tests first rebuild the active school's database on
 * .\SQLEXPRESS from a schema script and fixed seed rows, so the counts the endpoint returns can be
 * asserted exactly.
 */
using System.Text.Json;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Mvc.Testing;
using Microsoft.Data.SqlClient;

// 001 reads its ini files from CommonApplicationData/DRAVOVO (/usr/share/DRAVOVO on Linux) and the
// summary tests share one database on the SQL Server stand-in: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DashboardTests;

public sealed class DashboardTests : IDisposable
{
    /// <summary>
    /// School2's Database entry and school-context.ini both use this name, so School2 is the active
    /// school and the summary should name it.
    /// </summary>
    const string ActiveDb = "DRAVOVO_SCHOOL_90002";
    static readonly string IniFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "DRAVOVO");
    /// <summary>
    /// Maps each ini path this instance wrote to the text it held before, or to null when the file
    /// did not exist; Dispose restores or deletes the file from this.
    /// </summary>
    readonly Dictionary<string, string?> _saved = new();
    readonly WebApplicationFactory<Program> _factory = new();

    /// <summary>
    /// xUnit creates a new instance for every test, so each test starts with freshly written ini
    /// files.
    /// </summary>
    public DashboardTests()
    {
        Directory.CreateDirectory(IniFolder);
        WriteIni("complex-schools.ini",
            "[School1]\nStageCode=PRI\nStageName=ابتدائي\nSchoolName=مدرسة الأولى\nMinistryNumber=90001\nDatabase=DRAVOVO_SCHOOL_90001\n" +
            "[School2]\nStageCode=MID\nStageName=متوسط\nSchoolName=مدرسة الثانية\nMinistryNumber=90002\nDatabase=" + ActiveDb + "\n");
        WriteIni("school-context.ini", "[SchoolContext]\nDatabase=" + ActiveDb + "\n");
    }

    void WriteIni(string name, string text)
    {
        var path = Path.Combine(IniFolder, name);
        // Each path is written only once per instance, so the saved text is always the file as it
        // was before the test.
        _saved[path] = File.Exists(path) ? File.ReadAllText(path) : null;
        File.WriteAllText(path, text);
    }

    public void Dispose()
    {
        _factory.Dispose();
        foreach (var (path, text) in _saved)
        {
            // A null entry means the test created the file, so it is deleted rather than left
            // behind.
            if (text is null) File.Delete(path); else File.WriteAllText(path, text);
        }
    }

    async Task<JsonElement> GetJson(string url)
    {
        var response = await _factory.CreateClient().GetAsync(url);
        var body = await response.Content.ReadAsStringAsync();
        // The response body goes into the failure message, so a server error shows its reply.
        Assert.True(response.IsSuccessStatusCode, url + ": " + body);
        return JsonDocument.Parse(body).RootElement;
    }

    [Fact]
    public async Task SchoolsAndHealthAnswerFromTheIniFiles()
    {
        var schools = await GetJson("/api/dashboard/schools");
        Assert.True(schools.GetProperty("complexInstallation").GetBoolean());
        Assert.Equal(ActiveDb, schools.GetProperty("activeDatabase").GetString());
        var list = schools.GetProperty("schools").EnumerateArray().ToList();
        // The expected order is the order of the [School1] and [School2] sections in the ini.
        Assert.Equal(new[] { "مدرسة الأولى", "مدرسة الثانية" }, list.Select(s => s.GetProperty("schoolName").GetString()));
        // Only the second school matches the Database in school-context.ini.
        Assert.Equal(new[] { false, true }, list.Select(s => s.GetProperty("isActive").GetBoolean()));

        var health = await GetJson("/api/dashboard/health");
        Assert.Equal(ActiveDb, health.GetProperty("activeDatabase").GetString());
    }

    [Fact]
    public async Task PageIsServed()
    {
        var page = await _factory.CreateClient().GetStringAsync("/");
        Assert.Contains("/api/dashboard/summary", page);
    }

    [Fact]
    public async Task SummaryCountsStudentsAndTodaysAttendance()
    {
        ResetSchoolDatabase();
        var summary = await GetJson("/api/dashboard/summary?database=" + ActiveDb);
        var stats = summary.GetProperty("stats");
        // Traced from ResetSchoolDatabase: three of the four contacts are active, giving 3
        // students. Today has two present rows and one late row. The absent row is dated
        // yesterday, so absent is 0. The single message log is stamped now, giving 1 message.
        Assert.Equal(3, stats.GetProperty("students").GetInt32());
        Assert.Equal(2, stats.GetProperty("present").GetInt32());
        Assert.Equal(0, stats.GetProperty("absent").GetInt32());
        Assert.Equal(1, stats.GetProperty("late").GetInt32());
        Assert.Equal(1, stats.GetProperty("messages").GetInt32());
        Assert.Equal("مدرسة الثانية", summary.GetProperty("school").GetProperty("name").GetString());
    }

    [Fact]
    public async Task UnlistedDatabaseFallsBackToTheActiveSchool()
    {
        ResetSchoolDatabase();
        // WhatsAppSenderPro is not one of the databases in the ini, so meta.database should come
        // back as the active school's database.
        var summary = await GetJson("/api/dashboard/summary?database=WhatsAppSenderPro");
        Assert.Equal(ActiveDb, summary.GetProperty("meta").GetProperty("database").GetString());
        Assert.Equal(3, summary.GetProperty("stats").GetProperty("students").GetInt32());
    }

    // Needs the SQL Server stand-in on .\SQLEXPRESS (UDP 1434 and TCP 1433 on 127.0.0.1) and,
    // for Integrated Security, gss-ntlmssp with NTLM_USER_FILE set: started by the test script.
    static void ResetSchoolDatabase()
    {
        // Pooled connections from an earlier test would keep the database in use, and DROP
        // DATABASE would then fail.
        SqlConnection.ClearAllPools();
        // The database name can be a parameter only inside DB_ID; DROP and CREATE need it spliced
        // into the text as a bracketed identifier.
        Exec("master", "IF DB_ID(@p0) IS NOT NULL DROP DATABASE [" + ActiveDb + "];", ActiveDb);
        Exec("master", "CREATE DATABASE [" + ActiveDb + "];");
        // GO is a client-side batch separator, not T-SQL, so the schema script is split on lines
        // holding only GO and each batch is sent on its own.
        foreach (var batch in Regex.Split(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "WhatsAppSenderPro.schema.sql")), @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
        {
            if (batch.Trim() != "") Exec(ActiveDb, batch);
        }
        Exec(ActiveDb, "INSERT INTO dbo.SchoolInfo (SchoolName, SchoolCode) VALUES (@p0, @p1);", "مدرسة الثانية", "90002");
        foreach (var (name, phone, active) in new[] { ("طالب 1", "0500000001", true), ("طالب 2", "0500000002", true), ("طالب 3", "0500000003", true), ("طالب 4", "0500000004", false) })
        {
            Exec(ActiveDb, "INSERT INTO dbo.WhatsAppContacts (FullName, PhoneNumber, GradeName, ClassName, IsActive) VALUES (@p0, @p1, N'الأول', N'1', @p2);", name, phone, active);
        }
        var today = DateTime.Today;
        foreach (var (contact, day, status) in new[] { (1, today, "حاضر"), (2, today, "حاضر"), (3, today, "متأخر"), (1, today.AddDays(-1), "غائب") })
        {
            // Rows refer to contacts by ContactID 1 to 3, which assumes the IDs start at 1 in
            // insert order in the freshly created table.
            Exec(ActiveDb, "INSERT INTO dbo.StudentAttendance (ContactID, AttendanceDate, AttendanceStatus) VALUES (@p0, @p1, @p2);", contact, day, status);
        }
        // The time is taken at insert, so the log counts as today's message unless the test runs
        // across midnight.
        Exec(ActiveDb, "INSERT INTO dbo.WhatsAppMessageLogs (PhoneNumber, MessageStatus, SentAt) VALUES (N'0500000001', N'accepted', @p0);", DateTime.Now);
    }

    static void Exec(string database, string sql, params object[] values)
    {
        var cs = new SqlConnectionStringBuilder
        {
            DataSource = ".\\SQLEXPRESS", InitialCatalog = database, IntegratedSecurity = true, TrustServerCertificate = true, ConnectTimeout = 10
        };
        using var con = new SqlConnection(cs.ConnectionString);
        con.Open();
        using var cmd = new SqlCommand(sql, con);
        // Values bind in order as @p0, @p1 and so on, and AddWithValue takes the SQL type from the
        // CLR value (bool to bit, DateTime to datetime).
        for (var i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
        cmd.ExecuteNonQuery();
    }
}
