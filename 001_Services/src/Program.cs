/*
 * Hosts a web dashboard that serves static files, falls back to index.html, and exposes three JSON
 * GET endpoints backed by the resolver and repository.
 */
using DRAVOVO.Dashboard.Web.Services;

var builder = WebApplication.CreateBuilder(args);

// Without a Dashboard:Url setting, listens on port 7070 on every network interface.
var url = builder.Configuration["Dashboard:Url"] ?? "http://0.0.0.0:7070";
builder.WebHost.UseUrls(url);

builder.Services.AddSingleton<Zenletra7DatabaseResolver>();
builder.Services.AddScoped<DashboardRepository>();

var app = builder.Build();
// Must come before UseStaticFiles: it only rewrites directory requests to a default file, which
// static files then serves.
app.UseDefaultFiles();
app.UseStaticFiles();

app.MapGet("/api/dashboard/summary", async (string? database, DashboardRepository repo, CancellationToken ct) =>
{
    try
    {
        var summary = await repo.GetSummaryAsync(database, ct);
        return Results.Ok(summary);
    }
    catch (Exception ex)
    {
        // Any failure becomes a 500 problem response with the exception message as its detail.
        return Results.Problem(detail: ex.Message, statusCode: 500, title: "تعذر قراءة بيانات لوحة DRAVOVO");
    }
});

app.MapGet("/api/dashboard/schools", (Zenletra7DatabaseResolver resolver) =>
{
    var schools = resolver.GetAvailableSchools();
    return Results.Ok(new
    {
        complexInstallation = resolver.IsComplexInstallation(),
        activeDatabase = resolver.GetActiveDatabaseName(),
        schools
    });
});

app.MapGet("/api/dashboard/health", (Zenletra7DatabaseResolver resolver) =>
{
    return Results.Ok(new
    {
        ok = true,
        product = "DRAVOVO Dashboard",
        activeDatabase = resolver.GetActiveDatabaseName(),
        generatedAt = DateTime.Now
    });
});

app.MapFallbackToFile("index.html");
app.Run();
