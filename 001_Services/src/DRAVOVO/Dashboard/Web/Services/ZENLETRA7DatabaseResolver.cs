/*
 * Chooses which SQL Server database the dashboard connects to and builds the connection string for
 * it. A machine-wide school-context.ini names the selected database, and an optional
 * complex-schools.ini lists several schools. When that list has entries, only listed databases can
 * be chosen; otherwise a single database comes from configuration or the context file. Every
 * public call rereads both files from disk, and nothing beyond the injected configuration is kept
 * between calls.
 */
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace DRAVOVO.Dashboard.Web.Services;

/// <summary>
/// One school choice; IsActive is only set true by GetAvailableSchools, and outside a complex
/// installation every field except DatabaseName is empty.
/// </summary>
public sealed record DashboardSchoolOption(
    string StageCode,
    string StageName,
    string SchoolName,
    string MinistryNumber,
    string DatabaseName,
    bool IsActive);

public sealed class Zenletra7DatabaseResolver
{
    /// <summary>
    /// Last-resort database name; FinalizeSchool also refuses it as a complex-school entry.
    /// </summary>
    private const string DefaultDatabase = "WhatsAppSenderPro";
    private readonly IConfiguration _configuration;

    public Zenletra7DatabaseResolver(IConfiguration configuration)
    {
        _configuration = configuration;
    }

    /// <summary>
    /// Precedence: Dashboard:DefaultDatabase (trimmed) or the constant, then overridden by
    /// SchoolContext/Database from the context file. Example: blank configuration and no context
    /// file give "WhatsAppSenderPro".
    /// </summary>
    public string GetActiveDatabaseName()
    {
        var configured = _configuration["Dashboard:DefaultDatabase"]?.Trim();
        var fallback = string.IsNullOrWhiteSpace(configured) ? DefaultDatabase : configured!;
        var selected = ReadIniValue(GetContextPath(), "SchoolContext", "Database", fallback);

        var schools = ReadComplexSchools();
        var complexExists = System.IO.File.Exists(GetComplexSchoolsPath());
        // A complex file that exists but yields no entries throws instead of falling back; this
        // also covers a read error, because ReadComplexSchools then returns an empty list.
        if (complexExists && schools.Count == 0)
        {
            throw new InvalidOperationException("ملف مدارس المجمع موجود ولكنه لا يحتوي مدارس صالحة.");
        }
        if (schools.Count > 0)
        {
            // Example: selected "SchoolB" with entries SchoolA and SchoolB returns SchoolB; a
            // selected name not in the list returns the first entry.
            var active = schools.FirstOrDefault(x => x.DatabaseName.Equals(selected, StringComparison.OrdinalIgnoreCase));
            return (active ?? schools[0]).DatabaseName;
        }

        // Only the context value is checked here; the fallback is returned as it stands.
        if (!IsSafeDatabaseName(selected))
        {
            return fallback;
        }

        return selected;
    }


    public bool IsComplexInstallation() => ReadComplexSchools().Count > 0;

    public IReadOnlyList<DashboardSchoolOption> GetAvailableSchools()
    {
        var schools = ReadComplexSchools();
        var active = GetActiveDatabaseName();
        if (schools.Count > 0)
        {
            // The with-expression makes a copy of each entry with IsActive marked by a
            // case-insensitive match.
            return schools.Select(x => x with { IsActive = x.DatabaseName.Equals(active, StringComparison.OrdinalIgnoreCase) }).ToList();
        }

        return new[] { new DashboardSchoolOption(string.Empty, string.Empty, string.Empty, string.Empty, active, true) };
    }

    private static IReadOnlyList<DashboardSchoolOption> ReadComplexSchools()
    {
        var result = new List<DashboardSchoolOption>();
        var path = GetComplexSchoolsPath();
        if (!System.IO.File.Exists(path))
        {
            return result;
        }

        // Values collect per section and are reset at each [School header.
        string stageCode = "", stageName = "", schoolName = "", ministry = "", database = "";
        bool insideSchool = false;

        void FinalizeSchool()
        {
            // Skipped: keys before any [School header, unsafe names, the default database, and
            // later duplicates, so the first occurrence wins.
            if (!insideSchool || !IsSafeDatabaseName(database) || database.Equals(DefaultDatabase, StringComparison.OrdinalIgnoreCase))
            {
                return;
            }
            if (result.Any(x => x.DatabaseName.Equals(database, StringComparison.OrdinalIgnoreCase)))
            {
                return;
            }
            result.Add(new DashboardSchoolOption(
                stageCode.Trim(),
                stageName.Trim(),
                string.IsNullOrWhiteSpace(schoolName) ? stageName.Trim() : schoolName.Trim(),
                ministry.Trim(),
                database.Trim(),
                false));
        }

        try
        {
            foreach (var raw in System.IO.File.ReadAllLines(path))
            {
                var line = raw.Trim();
                if (line.Length == 0 || line.StartsWith(';') || line.StartsWith('#')) continue;

                // Any header beginning with "[School", such as "[School1]", starts a new entry.
                // Other headers are not recognised, so keys after them still belong to the current
                // school.
                if (line.StartsWith("[School", StringComparison.OrdinalIgnoreCase) && line.EndsWith(']'))
                {
                    FinalizeSchool();
                    stageCode = stageName = schoolName = ministry = database = "";
                    insideSchool = true;
                    continue;
                }

                if (!insideSchool) continue;
                var eq = line.IndexOf('=');
                // Skips lines with no '=' or an empty key.
                if (eq <= 0) continue;
                var key = line[..eq].Trim();
                var value = line[(eq + 1)..].Trim();
                // Keys match case-insensitively, unknown keys are ignored and a repeated key keeps
                // its last value.
                switch (key.ToUpperInvariant())
                {
                    case "STAGECODE": stageCode = value; break;
                    case "STAGENAME": stageName = value; break;
                    case "SCHOOLNAME": schoolName = value; break;
                    case "MINISTRYNUMBER": ministry = value; break;
                    case "DATABASE": database = value; break;
                }
            }
            // Saves the last section, which no following header closes.
            FinalizeSchool();
        }
        catch
        {
            // Any read error discards every entry, not just the one being parsed.
            result.Clear();
        }
        return result;
    }

    public string ResolveAllowedDatabase(string? requested)
    {
        var active = GetActiveDatabaseName();
        // A requested name is used only if it passes the character check and matches an available
        // school; outside a complex installation that list holds only the active database.
        if (string.IsNullOrWhiteSpace(requested) || !IsSafeDatabaseName(requested)) return active;
        var allowed = GetAvailableSchools().Any(x => x.DatabaseName.Equals(requested, StringComparison.OrdinalIgnoreCase));
        return allowed ? requested : active;
    }

    public string GetConnectionString(string? requestedDatabase = null)
    {
        var database = ResolveAllowedDatabase(requestedDatabase);
        // Connects to the local SQLEXPRESS instance with Windows authentication and a 10-second
        // connect timeout.
        var builder = new SqlConnectionStringBuilder
        {
            DataSource = ".\\SQLEXPRESS",
            InitialCatalog = database,
            IntegratedSecurity = true,
            TrustServerCertificate = true,
            ConnectTimeout = 10
        };
        return builder.ConnectionString;
    }

    private static string GetContextPath()
    {
        // CommonApplicationData is the machine-wide folder, for example C:\ProgramData on Windows.
        var root = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        return System.IO.Path.Combine(root, "DRAVOVO", "school-context.ini");
    }

    private static string GetComplexSchoolsPath()
    {
        var root = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        return System.IO.Path.Combine(root, "DRAVOVO", "complex-schools.ini");
    }

    /// <summary>
    /// Letters, digits, '_' and '-' only; char.IsLetterOrDigit accepts Unicode letters, while
    /// spaces, dots and brackets fail.
    /// </summary>
    private static bool IsSafeDatabaseName(string value) =>
        !string.IsNullOrWhiteSpace(value) && value.All(ch => char.IsLetterOrDigit(ch) || ch == '_' || ch == '-');

    /// <summary>
    /// Returns the value of the first matching key inside a matching section, or the fallback if
    /// the file is missing, the key is absent or reading fails.
    /// </summary>
    private static string ReadIniValue(string path, string section, string key, string fallback)
    {
        try
        {
            if (!System.IO.File.Exists(path)) return fallback;
            var currentSection = string.Empty;
            foreach (var raw in System.IO.File.ReadAllLines(path))
            {
                var line = raw.Trim();
                if (line.Length == 0 || line.StartsWith(";") || line.StartsWith("#")) continue;
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    // The range strips the brackets, so "[]" gives an empty section name.
                    currentSection = line[1..^1].Trim();
                    continue;
                }
                if (!currentSection.Equals(section, StringComparison.OrdinalIgnoreCase)) continue;
                var eq = line.IndexOf('=');
                if (eq <= 0) continue;
                var itemKey = line[..eq].Trim();
                if (itemKey.Equals(key, StringComparison.OrdinalIgnoreCase))
                {
                    return line[(eq + 1)..].Trim();
                }
            }
        }
        catch
        {
            // يعود إلى القيمة الاحتياطية.
        }
        return fallback;
    }
}
