// Stand-in for the lighting controller that UpdateTool updates, which can't be had here: only the REST routes that
// RestDeviceAdapter and the update steps of UpdateTool call, with the device's state kept in memory.
// Options: --urls https://127.0.0.1:443  --users admin:admin:admin,viewer:viewer:  (name:password:role)
//          --clockOffset <minutes>  --snaps <snap list file>  --installSeconds <seconds>
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

// Serves a small REST API over state kept in memory: a login checks the configured users and hands
// out a bearer token, which the middleware then demands on every other route; an uploaded package
// is held as bytes until the update PUT reads its name and version lines and starts a timed
// install; polling the progress or the snap list finishes that install once the configured seconds
// have passed, and a reboot clears all tokens so that clients must log in again.
var builder = WebApplication.CreateBuilder(args);
builder.Logging.SetMinimumLevel(LogLevel.Warning);
var config = builder.Configuration;
var app = builder.Build();

var users = (config["users"] ?? "admin:admin:admin").Split(',', StringSplitOptions.RemoveEmptyEntries)
    .Select(u => u.Split(':')).ToDictionary(u => u[0], u => (password: u[1], role: u.Length > 2 ? u[2] : ""));
var clockOffset = TimeSpan.FromMinutes(double.Parse(config["clockOffset"] ?? "0"));
var installTime = TimeSpan.FromSeconds(double.Parse(config["installSeconds"] ?? "6"));
var snapLines = File.ReadAllLines(config["snaps"] ?? Path.Combine(AppContext.BaseDirectory, "snaps.txt"))
    .Where(l => l.Trim().Length > 0).ToList();
var header = snapLines[0];
var snaps = snapLines.Skip(1).Select(l => l.Split(' ', StringSplitOptions.RemoveEmptyEntries)).ToList();
var tokens = new HashSet<string>();
var updateSchedule = "default";
byte[] uploaded = null;
(string name, string version, DateTime start, string error, bool applied) install = default;
var sync = new object();

app.Use(async (context, next) =>
{
    bool known;
    lock (sync) known = tokens.Contains(context.Request.Headers.Authorization.ToString());
    if (context.Request.Path != "/auth/login" && !known) { context.Response.StatusCode = 401; return; }
    await next();
});

app.MapPost("/auth/login", (JsonObject body) =>
{
    var name = (string)body["username"];
    if (name == null || !users.TryGetValue(name, out var user) || user.password != (string)body["password"])
        return Results.Unauthorized();
    var token = "Bearer " + Guid.NewGuid().ToString("N");
    lock (sync) tokens.Add(token);
    var roles = new JsonObject();
    if (user.role != "") roles[user.role] = new JsonObject();
    return Results.Json(new JsonObject { ["authHeader"] = token, ["user"] = new JsonObject { ["username"] = name, ["roles"] = roles } });
});

JsonObject Settings() => new JsonObject
{
    ["generalSettings"] = new JsonObject { ["dateTime"] = (DateTime.UtcNow + clockOffset).ToString("yyyy-MM-dd HH:mm:ss") + " UTC" },
    ["softwareSettings"] = new JsonObject { ["updateSchedule"] = updateSchedule }
};

app.MapGet("/api/v1/management/system-settings", () => Results.Json(Settings()));

app.MapMethods("/api/v1/management/system-settings", new[] { "PATCH" }, (JsonObject body) =>
{
    var dateTime = (string)body["generalSettings"]?["dateTime"];
    if (dateTime != null)
        clockOffset = DateTime.Parse(dateTime.Replace("UTC", "Z"), null, System.Globalization.DateTimeStyles.AdjustToUniversal) - DateTime.UtcNow;
    updateSchedule = (string)body["softwareSettings"]?["updateSchedule"] ?? updateSchedule;
    return Results.Json(Settings());
});

// Finishes an install whose time has run: the package's snap stands in the list at its version with a new revision.
void ApplyInstall()
{
    if (install.name == null || install.applied || install.error != null || DateTime.UtcNow - install.start < installTime) return;
    install.applied = true;
    var row = snaps.FirstOrDefault(s => s[0] == install.name);
    var rev = (snaps.Max(s => int.TryParse(s[2], out var r) ? r : 0) + 1).ToString();
    if (row == null) snaps.Add(new[] { install.name, install.version, rev, "latest/stable", "syrovio", "-" });
    else { row[1] = install.version; row[2] = rev; }
}

app.MapGet("/api/v1/about-system/snaps-list", () =>
{
    var text = new StringBuilder(header + "\n");
    lock (sync)
    {
        ApplyInstall();
        foreach (var s in snaps)
            text.Append(string.Join(" ", s.Select((c, i) => c.PadRight(new[] { 25, 26, 7, 16, 13, 0 }[Math.Min(i, 5)])))).Append('\n');
    }
    return Results.File(Encoding.UTF8.GetBytes(text.ToString()), "application/octet-stream", "snaps-list.txt");
});

app.MapPost("/updater/v1/upload", async (HttpRequest request) =>
{
    var file = (await request.ReadFormAsync()).Files["update"];
    if (file == null) return Results.BadRequest();
    using var data = new MemoryStream();
    await file.CopyToAsync(data);
    lock (sync) uploaded = data.ToArray();
    return Results.Json(new JsonObject { ["fileName"] = file.FileName, ["size"] = data.Length });
});

app.MapPut("/updater/v1/upload/update", () =>
{
    lock (sync)
    {
        var text = uploaded == null ? "" : Encoding.UTF8.GetString(uploaded);
        string Field(string key) => Regex.Match(text, "^" + key + @":\s*(\S+)", RegexOptions.Multiline).Groups[1].Value;
        install = (Field("name"), Field("version"), DateTime.UtcNow, null, false);
        if (install.name == "" || install.version == "")
            install.error = uploaded == null ? "No update package uploaded" : "Package names no snap name and version";
        uploaded = null;
        return Results.Json(new JsonObject { ["started"] = install.error == null });
    }
});

app.MapGet("/updater/v1/upload/progress", () =>
{
    lock (sync)
    {
        ApplyInstall();
        var progress = install.error != null ? 0 : (int)Math.Min(100, 100 * (DateTime.UtcNow - install.start) / installTime);
        return Results.Json(new JsonObject
        {
            ["progress"] = progress,
            ["action"] = install.error != null ? "error" : progress < 100 ? "installing " + install.name : "done",
            ["isError"] = install.error != null,
            ["message"] = install.error ?? ""
        });
    }
});

app.MapPost("/api/v1/management/system-reboot", () =>
{
    lock (sync) tokens.Clear();
    return Results.Ok();
});

app.Run();
