/*
 * Builds the dashboard summary for one school database as an anonymous object with school details,
 * today's attendance and message counts, and Sunday-to-Thursday weekly series. GetSummaryAsync
 * opens one SqlConnection and passes it to each private reader in turn, so every query runs on the
 * same open connection and must finish before the next starts. Most readers check
 * INFORMATION_SCHEMA for tables or columns before querying and swallow errors, returning zero,
 * null or a default. A missing table or column therefore shows up as an empty value instead of
 * failing the whole summary.
 */
using System.Data;
using Microsoft.Data.SqlClient;

namespace DRAVOVO.Dashboard.Web.Services;

public sealed class DashboardRepository
{
    /// <summary>
    /// Chooses the database, builds its connection string, and reports whether the installation is
    /// complex in the response metadata.
    /// </summary>
    private readonly Zenletra7DatabaseResolver _resolver;
    private readonly IConfiguration _configuration;

    public DashboardRepository(Zenletra7DatabaseResolver resolver, IConfiguration configuration)
    {
        _resolver = resolver;
        _configuration = configuration;
    }

    public async Task<object> GetSummaryAsync(string? requestedDatabase, CancellationToken ct)
    {
        // The resolved name is used both for the connection and for meta.database, so the client
        // sees which database actually answered.
        var selectedDatabase = _resolver.ResolveAllowedDatabase(requestedDatabase);
        await using var con = new SqlConnection(_resolver.GetConnectionString(selectedDatabase));
        await con.OpenAsync(ct);

        // DateTime.Today is local midnight; [today, tomorrow) is the half-open window used by
        // every "today" count below.
        var today = DateTime.Today;
        var tomorrow = today.AddDays(1);

        var school = await ReadSchoolAsync(con, ct);
        // Precedence is the DefaultCity setting, then the SchoolInfo city, then empty.
        var city = await ReadSettingAsync(con, "DefaultCity", ct) ?? school.City ?? "";
        var principal = school.Principal;
        // Only when SchoolInfo yields no principal are the settings probed, in the listed order,
        // taking the first non-blank value.
        if (string.IsNullOrWhiteSpace(principal))
        {
            principal = await ReadFirstSettingAsync(con, new[]
            {
                "PrincipalName", "SchoolPrincipal", "ManagerName", "SchoolManager",
                "DirectorName", "SchoolDirector", "Principal", "Manager"
            }, ct) ?? "";
        }

        var schoolStructure = await ReadSchoolStructureCountsAsync(con, ct);
        var gradeCount = schoolStructure.GradeCount;
        var classCount = schoolStructure.ClassCount;
        var teacherCount = await ReadTeacherCountAsync(con, ct);
        var permitsToday = await ReadPermitsTodayAsync(con, today, tomorrow, ct);

        int total = 0, present = 0, absent = 0, late = 0, messages = 0;
        // ISNULL on AttendanceStatus turns NULL into empty, so rows without a status match none of
        // the three counts. ISNULL(IsActive,1) counts contacts with a NULL flag as active.
        const string statsQuery = @"
SELECT
 (SELECT COUNT(*) FROM WhatsAppContacts WHERE ISNULL(IsActive,1)=1) AS TotalStudents,
 (SELECT COUNT(*) FROM StudentAttendance WHERE AttendanceDate>=@Today AND AttendanceDate<@Tomorrow AND ISNULL(AttendanceStatus,N'')=N'حاضر') AS PresentToday,
 (SELECT COUNT(*) FROM StudentAttendance WHERE AttendanceDate>=@Today AND AttendanceDate<@Tomorrow AND ISNULL(AttendanceStatus,N'')=N'غائب') AS AbsentToday,
 (SELECT COUNT(*) FROM StudentAttendance WHERE AttendanceDate>=@Today AND AttendanceDate<@Tomorrow AND ISNULL(AttendanceStatus,N'')=N'متأخر') AS LateToday,
 (SELECT COUNT(*) FROM WhatsAppMessageLogs WHERE SentAt>=@Today AND SentAt<@Tomorrow) AS MessagesToday;";

        await using (var cmd = new SqlCommand(statsQuery, con))
        {
            cmd.Parameters.Add("@Today", SqlDbType.DateTime).Value = today;
            cmd.Parameters.Add("@Tomorrow", SqlDbType.DateTime).Value = tomorrow;
            await using var rd = await cmd.ExecuteReaderAsync(ct);
            // The query always yields one row; if it somehow does not, all five counts stay zero.
            if (await rd.ReadAsync(ct))
            {
                total = SafeInt(rd["TotalStudents"]);
                present = SafeInt(rd["PresentToday"]);
                absent = SafeInt(rd["AbsentToday"]);
                late = SafeInt(rd["LateToday"]);
                messages = SafeInt(rd["MessagesToday"]);
            }
        }

        var attendanceWeek = await ReadAttendanceWeekAsync(con, today, ct);
        var messageWeek = await ReadMessageWeekAsync(con, today, ct);

        // The configured value is clamped to 10–300 seconds: 5 becomes 10, 600 becomes 300, and a
        // missing or non-numeric value gives 30.
        int refresh = int.TryParse(_configuration["Dashboard:RefreshSeconds"], out var r) ? Math.Clamp(r, 10, 300) : 30;
        // The divisor is at least 1, so zero records give 0% instead of dividing by zero. Example:
        // 18 present, 1 absent and 1 late give a base of 20 and presentPercent 90.0. The students
        // total is not part of this base.
        var responseBase = Math.Max(1, present + absent + late);

        return new
        {
            school = new
            {
                name = school.Name,
                code = school.Code,
                principal = principal,
                stage = school.Stage,
                city,
                grades = gradeCount,
                classes = classCount,
                teachers = teacherCount,
                permitsToday
            },
            stats = new
            {
                students = total,
                present,
                absent,
                late,
                messages,
                presentPercent = Math.Round(present * 100d / responseBase, 1),
                absentPercent = Math.Round(absent * 100d / responseBase, 1),
                latePercent = Math.Round(late * 100d / responseBase, 1)
            },
            attendanceWeek,
            messageWeek,
            meta = new
            {
                database = selectedDatabase,
                complexInstallation = _resolver.IsComplexInstallation(),
                refreshSeconds = refresh,
                generatedAt = DateTime.Now
            }
        };
    }

    private static async Task<List<object>> ReadAttendanceWeekAsync(SqlConnection con, DateTime today, CancellationToken ct)
    {
        // DayOfWeek.Sunday is 0, so start is the Sunday of the current week. For a Wednesday,
        // start is today minus 3. The window ends Friday midnight, exclusive, so on Friday or
        // Saturday today falls outside it.
        var start = today.AddDays(-(int)today.DayOfWeek);
        var end = start.AddDays(5);
        const string query = @"
SELECT CAST(AttendanceDate AS DATE) AS D, ISNULL(AttendanceStatus,N'') AS S, COUNT(*) AS C
FROM StudentAttendance WHERE AttendanceDate>=@From AND AttendanceDate<@To
GROUP BY CAST(AttendanceDate AS DATE), ISNULL(AttendanceStatus,N'') ORDER BY D;";
        // Keys are midnight dates, matching start.AddDays(i) in the projection below.
        var map = new Dictionary<DateTime, (int present, int absent, int late)>();
        await using (var cmd = new SqlCommand(query, con))
        {
            cmd.Parameters.Add("@From", SqlDbType.DateTime).Value = start;
            cmd.Parameters.Add("@To", SqlDbType.DateTime).Value = end;
            await using var rd = await cmd.ExecuteReaderAsync(ct);
            while (await rd.ReadAsync(ct))
            {
                var d = Convert.ToDateTime(rd["D"]).Date;
                var status = rd["S"].ToString()?.Trim() ?? "";
                var count = SafeInt(rd["C"]);
                // A missing day leaves cur as (0,0,0). The tuple is a value type, so it must be
                // written back with map[d] = cur. Grouping by date and status gives at most one
                // row per pair, so each count is assigned rather than added.
                map.TryGetValue(d, out var cur);
                // Rows whose status is not one of the three literals still add a zeroed entry for
                // that day but change no count.
                if (status == "حاضر") cur.present = count;
                else if (status == "غائب") cur.absent = count;
                else if (status == "متأخر") cur.late = count;
                map[d] = cur;
            }
        }
        var dayNames = new[] { "الأحد", "الاثنين", "الثلاثاء", "الأربعاء", "الخميس" };
        // Always exactly five entries, one per day from Sunday. Days with no rows report zeros,
        // and date is formatted day/month, for example 05/03.
        return Enumerable.Range(0, 5).Select(i =>
        {
            var d = start.AddDays(i);
            map.TryGetValue(d, out var v);
            return (object)new { day = dayNames[i], date = d.ToString("dd/MM"), present = v.present, absent = v.absent, late = v.late };
        }).ToList();
    }

    private static async Task<List<object>> ReadMessageWeekAsync(SqlConnection con, DateTime today, CancellationToken ct)
    {
        // Uses the same Sunday-based five-day window as ReadAttendanceWeekAsync, so both series
        // line up day by day.
        var start = today.AddDays(-(int)today.DayOfWeek);
        var end = start.AddDays(5);
        const string query = @"SELECT CAST(SentAt AS DATE) AS D, COUNT(*) AS C FROM WhatsAppMessageLogs WHERE SentAt>=@From AND SentAt<@To GROUP BY CAST(SentAt AS DATE);";
        var map = new Dictionary<DateTime, int>();
        await using (var cmd = new SqlCommand(query, con))
        {
            cmd.Parameters.Add("@From", SqlDbType.DateTime).Value = start;
            cmd.Parameters.Add("@To", SqlDbType.DateTime).Value = end;
            await using var rd = await cmd.ExecuteReaderAsync(ct);
            while (await rd.ReadAsync(ct)) map[Convert.ToDateTime(rd["D"]).Date] = SafeInt(rd["C"]);
        }
        var dayNames = new[] { "الأحد", "الاثنين", "الثلاثاء", "الأربعاء", "الخميس" };
        return Enumerable.Range(0, 5).Select(i =>
        {
            var d = start.AddDays(i);
            // GetValueOrDefault gives 0 for days with no sent messages.
            return (object)new { day = dayNames[i], count = map.GetValueOrDefault(d) };
        }).ToList();
    }

    /// <summary>
    /// Returns a default school name with empty fields when the table has no row or any error
    /// occurs, so the summary never fails on SchoolInfo.
    /// </summary>
    private static async Task<(string Name, string Code, string Principal, string Stage, string City)> ReadSchoolAsync(SqlConnection con, CancellationToken ct)
    {
        try
        {
            // SELECT * lets the local function S look for whichever of several alternative column
            // names this schema actually has.
            const string q = "SELECT TOP 1 * FROM dbo.SchoolInfo";
            await using var cmd = new SqlCommand(q, con);
            await using var rd = await cmd.ExecuteReaderAsync(ct);
            if (!await rd.ReadAsync(ct)) return ("مدرسة DRAVOVO", "", "", "", "");
            return (
                S(new[] { "SchoolName" }),
                S(new[] { "SchoolCode", "MinistryNumber" }),
                S(new[] { "PrincipalName", "SchoolPrincipal", "ManagerName", "SchoolManager", "DirectorName", "SchoolDirector", "Principal", "Manager", "Headmaster", "SchoolHead" }),
                S(new[] { "StageName", "SchoolStage", "Stage" }),
                S(new[] { "City", "SchoolCity" })
            );

            // Tries candidate names in order, comparing column names case-insensitively, and
            // returns the first non-NULL match trimmed. It reads the current row of rd, so it must
            // run before the reader is disposed, which happens because the tuple is built inside
            // the using scope.
            string S(string[] names)
            {
                foreach (var name in names)
                {
                    for (int i = 0; i < rd.FieldCount; i++)
                    {
                        if (rd.GetName(i).Equals(name, StringComparison.OrdinalIgnoreCase) && !rd.IsDBNull(i))
                            return rd.GetValue(i).ToString()?.Trim() ?? "";
                    }
                }
                return "";
            }
        }
        catch
        {
            return ("مدرسة DRAVOVO", "", "", "", "");
        }
    }

    /// <summary>
    /// Returns null for a missing row, a NULL value or any query error, so callers can chain
    /// fallbacks with ??. An existing empty value comes back as an empty string.
    /// </summary>
    private static async Task<string?> ReadSettingAsync(SqlConnection con, string name, CancellationToken ct)
    {
        try
        {
            const string q = "SELECT SettingValue FROM SystemSettings WHERE SettingName=@N";
            await using var cmd = new SqlCommand(q, con);
            cmd.Parameters.AddWithValue("@N", name);
            var v = await cmd.ExecuteScalarAsync(ct);
            return v is null or DBNull ? null : v.ToString();
        }
        catch { return null; }
    }

    /// <summary>
    /// Runs one query per name until a value that is not whitespace is found. Null means none of
    /// the names had a value.
    /// </summary>
    private static async Task<string?> ReadFirstSettingAsync(SqlConnection con, IEnumerable<string> names, CancellationToken ct)
    {
        foreach (var name in names)
        {
            var value = await ReadSettingAsync(con, name, ct);
            if (!string.IsNullOrWhiteSpace(value)) return value.Trim();
        }
        return null;
    }

    /// <summary>
    /// Keeps the table with more classes and breaks ties on grade count. Example: Contacts (3,12)
    /// and WhatsAppContacts (3,14) give (3,14). If both tables are missing, the result is (0,0).
    /// </summary>
    private static async Task<(int GradeCount, int ClassCount)> ReadSchoolStructureCountsAsync(SqlConnection con, CancellationToken ct)
    {
        var best = (GradeCount: 0, ClassCount: 0);
        foreach (var table in new[] { "Contacts", "WhatsAppContacts" })
        {
            var current = await ReadStructureFromTableAsync(con, table, ct);
            if (current.ClassCount > best.ClassCount || (current.ClassCount == best.ClassCount && current.GradeCount > best.GradeCount))
                best = current;
        }
        return best;
    }

    private static async Task<(int GradeCount, int ClassCount)> ReadStructureFromTableAsync(SqlConnection con, string table, CancellationToken ct)
    {
        var columns = await ReadTableColumnsAsync(con, table, ct);
        // Without both columns the query below would fail, so (0,0) is returned before building
        // it.
        if (!columns.Contains("GradeName") || !columns.Contains("ClassName"))
            return (0, 0);

        try
        {
            // The table name is interpolated into SQL, so it is bracket-quoted with any ] doubled.
            var baseTable = "[" + table.Replace("]", "]]") + "]";
            // The IsActive filter is added only when that column exists, because referencing a
            // missing column would make the whole query error.
            var activePredicate = columns.Contains("IsActive") ? " AND ISNULL(IsActive,1)=1" : "";

            // Values are trimmed and blanks dropped before DISTINCT. ClassCount counts distinct
            // grade and class pairs, so class A in grade 1 and class A in grade 2 count as two.
            var query = $@"
SELECT
    (SELECT COUNT(*) FROM (
        SELECT DISTINCT LTRIM(RTRIM(CONVERT(nvarchar(200), GradeName))) AS G
        FROM {baseTable}
        WHERE NULLIF(LTRIM(RTRIM(CONVERT(nvarchar(200), GradeName))), N'') IS NOT NULL{activePredicate}
    ) X) AS GradeCount,
    (SELECT COUNT(*) FROM (
        SELECT DISTINCT
            LTRIM(RTRIM(CONVERT(nvarchar(200), GradeName))) AS G,
            LTRIM(RTRIM(CONVERT(nvarchar(200), ClassName))) AS C
        FROM {baseTable}
        WHERE NULLIF(LTRIM(RTRIM(CONVERT(nvarchar(200), GradeName))), N'') IS NOT NULL
          AND NULLIF(LTRIM(RTRIM(CONVERT(nvarchar(200), ClassName))), N'') IS NOT NULL{activePredicate}
    ) Y) AS ClassCount;";

            await using var cmd = new SqlCommand(query, con);
            await using var rd = await cmd.ExecuteReaderAsync(ct);
            if (await rd.ReadAsync(ct))
            {
                return (
                    Math.Max(0, SafeInt(rd["GradeCount"])),
                    Math.Max(0, SafeInt(rd["ClassCount"]))
                );
            }
        }
        catch { }

        return (0, 0);
    }

    private static async Task<int> ReadTeacherCountAsync(SqlConnection con, CancellationToken ct)
    {
        try
        {
            // An empty column set, from a missing table or failed lookup, just omits the IsActive
            // filter. The count query then fails on a missing table and the catch returns 0.
            var columns = await ReadTableColumnsAsync(con, "Teachers", ct);
            var query = "SELECT COUNT(*) FROM Teachers";
            if (columns.Contains("IsActive"))
                query += " WHERE ISNULL(IsActive,1)=1";

            await using var cmd = new SqlCommand(query, con);
            var scalar = await cmd.ExecuteScalarAsync(ct);
            return Math.Max(0, SafeInt(scalar));
        }
        catch { return 0; }
    }

    private static async Task<int> ReadPermitsTodayAsync(SqlConnection con, DateTime today, DateTime tomorrow, CancellationToken ct)
    {
        try
        {
            var columns = await ReadTableColumnsAsync(con, "StudentPermits", ct);
            // The first candidate that exists as a column is used as the permit date, checked in
            // this order.
            var dateColumn = new[]
            {
                "PermitDate", "CreatedAt", "CreatedOn", "RequestDate",
                "ExitDate", "DateCreated", "CreatedDate", "PermitTime"
            }.FirstOrDefault(columns.Contains);

            // With no recognised date column, every permit row is counted, not only today's.
            if (dateColumn is null)
            {
                await using var fallbackCmd = new SqlCommand("SELECT COUNT(*) FROM StudentPermits", con);
                return Math.Max(0, SafeInt(await fallbackCmd.ExecuteScalarAsync(ct)));
            }

            // The column name is interpolated, so it is bracket-quoted; the dates themselves stay
            // parameters.
            var columnRef = "[" + dateColumn.Replace("]", "]]") + "]";
            var query = $"SELECT COUNT(*) FROM StudentPermits WHERE {columnRef}>=@Today AND {columnRef}<@Tomorrow";

            await using var cmd = new SqlCommand(query, con);
            cmd.Parameters.Add("@Today", SqlDbType.DateTime).Value = today;
            cmd.Parameters.Add("@Tomorrow", SqlDbType.DateTime).Value = tomorrow;
            return Math.Max(0, SafeInt(await cmd.ExecuteScalarAsync(ct)));
        }
        catch { return 0; }
    }

    /// <summary>
    /// Matches on TABLE_NAME only, in any schema, into a case-insensitive set. Any error yields an
    /// empty set, which callers treat as "column absent".
    /// </summary>
    private static async Task<HashSet<string>> ReadTableColumnsAsync(SqlConnection con, string table, CancellationToken ct)
    {
        var result = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        try
        {
            const string q = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME=@T";
            await using var cmd = new SqlCommand(q, con);
            cmd.Parameters.AddWithValue("@T", table);
            await using var rd = await cmd.ExecuteReaderAsync(ct);
            while (await rd.ReadAsync(ct))
            {
                if (!rd.IsDBNull(0)) result.Add(rd.GetString(0));
            }
        }
        catch { }
        return result;
    }

    /// <summary>
    /// Counts distinct trimmed non-blank values of the first candidate column present. NULLIF turns
    /// blanks into NULL, and COUNT(DISTINCT) ignores NULLs. It returns 0 when no candidate exists
    /// or the query fails.
    /// </summary>
    private static async Task<int> TryCountDistinctColumnAsync(SqlConnection con, string table, HashSet<string> existingColumns, IEnumerable<string> candidates, CancellationToken ct)
    {
        var col = candidates.FirstOrDefault(existingColumns.Contains);
        if (string.IsNullOrWhiteSpace(col)) return 0;
        try
        {
            var tableRef = "[" + table.Replace("]", "]]") + "]";
            var colRef = "[" + col.Replace("]", "]]") + "]";
            var q = $"SELECT COUNT(DISTINCT NULLIF(LTRIM(RTRIM(CONVERT(nvarchar(200),{colRef}))),N'')) FROM {tableRef}";
            if (existingColumns.Contains("IsActive")) q += " WHERE ISNULL(IsActive,1)=1";
            await using var cmd = new SqlCommand(q, con);
            var value = await cmd.ExecuteScalarAsync(ct);
            return SafeInt(value);
        }
        catch { return 0; }
    }

    /// <summary>
    /// Counts the rows of the first listed table that exists. A failure on one table skips to the
    /// next, and 0 means none could be counted.
    /// </summary>
    private static async Task<int> TryCountFirstExistingTableAsync(SqlConnection con, IEnumerable<string> tables, CancellationToken ct)
    {
        foreach (var table in tables)
        {
            try
            {
                const string exists = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME=@T";
                await using var cmdExists = new SqlCommand(exists, con);
                cmdExists.Parameters.AddWithValue("@T", table);
                if (SafeInt(await cmdExists.ExecuteScalarAsync(ct)) <= 0) continue;

                var tableRef = "[" + table.Replace("]", "]]") + "]";
                await using var cmdCount = new SqlCommand($"SELECT COUNT(*) FROM {tableRef}", con);
                return SafeInt(await cmdCount.ExecuteScalarAsync(ct));
            }
            catch { }
        }
        return 0;
    }

    /// <summary>
    /// Parses the value's string form, so NULL, DBNull, text that is not numeric or a number
    /// outside the int range all become 0.
    /// </summary>
    private static int SafeInt(object? value) => value is null or DBNull ? 0 : (int.TryParse(value.ToString(), out var n) ? n : 0);
}
