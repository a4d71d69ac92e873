// Stand-in for the local WhatsApp Web service, a separate program beside 003 (WhatsAppSenderPro) on
// http://127.0.0.1:7078. It keeps the school's WhatsApp Web devices (sessions) and, in place of sending
// through WhatsApp, records every message it is asked to send.
// The calls and replies are the ones 003 makes and reads (frmWhatsApp.Device.vb, UC_SendUnifiedMessage.5.vb,
// FrmMain.11.vb, FrmMain.31.vb); replies are compact JSON, as 003 looks for texts like "success":true.
//   GET    /api/devices                          {"success":true,"devices":[{id,name,description,status,connected,qrRequired,phone,accountName}]}
//   POST   /api/devices/new {name,description}   {"success":true,"deviceId":n}  - the new device waits for its QR to be scanned
//   POST   /api/devices/{id}/info {name,description} | /logout | /reconnect (new QR);  DELETE /api/devices/{id}
//   GET    /api/status[?deviceId=n]              {"success":true,"status":..,"connected":..,"qrRequired":..,"device":{..}}
//   GET    /qr?deviceId=n                        HTML page with the device's pairing code
//   POST   /api/send {deviceId,phone,message}    {"success":true,"messageId":".."}; appended to <data>/messages.jsonl
// Linking, what scanning the QR with the school's phone does: POST /api/devices/{id}/link {"phone":"9665..","accountName":".."}
// (only while the device waits for a scan). GET /api/messages lists the recorded messages.
// Start: dotnet run --project stubs/WhatsAppWeb -- --data <folder> [--port 7078] [--device "<name>=<phone>"]...
//   --device adds a device already linked to that phone unless one of that name exists.
using System.Net;
using System.Text;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace WhatsAppWebStandIn;

public sealed class Device
{
    public int Id { get; set; }
    public string Name { get; set; } = "";
    public string Description { get; set; } = "";
    public string Status { get; set; } = "qr_required";
    public string Phone { get; set; } = "";
    public string AccountName { get; set; } = "";
    public string PairingCode { get; set; } = "";
}

public static class Program
{
    static readonly object Gate = new();
    static readonly JsonSerializerOptions Json = new() { Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping };
    static List<Device> devices = new();
    static string dataDir;

    public static int Main(string[] args)
    {
        dataDir = Path.Combine(Directory.GetCurrentDirectory(), "whatsapp-web-data");
        int port = 7078;
        var preset = new List<string>();
        for (int i = 0; i < args.Length; i++)
        {
            switch (args[i])
            {
                case "--data": dataDir = args[++i]; break;
                case "--port": port = int.Parse(args[++i]); break;
                case "--device": preset.Add(args[++i]); break;
                default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
            }
        }
        Directory.CreateDirectory(dataDir);
        if (File.Exists(DevicesFile)) devices = JsonSerializer.Deserialize<List<Device>>(File.ReadAllText(DevicesFile)) ?? new();
        foreach (var p in preset)
        {
            var parts = p.Split('=', 2);
            if (parts.Length != 2 || devices.Any(d => d.Name == parts[0])) continue;
            devices.Add(new Device { Id = NextId(), Name = parts[0], Status = "connected", Phone = Digits(parts[1]), AccountName = parts[0] });
        }
        SaveDevices();

        var listener = new HttpListener();
        listener.Prefixes.Add($"http://127.0.0.1:{port}/");
        listener.Prefixes.Add($"http://localhost:{port}/");
        listener.Start();
        Console.WriteLine($"WhatsApp Web stand-in on http://127.0.0.1:{port}, data in {dataDir}");
        while (true)
        {
            var ctx = listener.GetContext();
            Task.Run(() => Handle(ctx));
        }
    }

    static string DevicesFile => Path.Combine(dataDir, "devices.json");
    static string MessagesFile => Path.Combine(dataDir, "messages.jsonl");

    static void Handle(HttpListenerContext ctx)
    {
        var req = ctx.Request;
        string path = req.Url.AbsolutePath.TrimEnd('/');
        string body = "";
        if (req.HasEntityBody)
            using (var r = new StreamReader(req.InputStream, Encoding.UTF8)) body = r.ReadToEnd();
        int status = 200;
        string contentType = "application/json; charset=utf-8";
        string reply;
        try
        {
            lock (Gate)
            {
                var segs = path.Split('/', StringSplitOptions.RemoveEmptyEntries);
                if (req.HttpMethod == "GET" && path == "/api/devices")
                    reply = Obj(new JsonObject { ["success"] = true, ["devices"] = new JsonArray(devices.Select(DeviceJson).ToArray()) });
                else if (req.HttpMethod == "POST" && path == "/api/devices/new")
                {
                    var o = ParseBody(body);
                    var d = new Device { Id = NextId(), Name = Str(o, "name"), Description = Str(o, "description"), PairingCode = NewPairingCode() };
                    if (d.Name == "") d.Name = "Device " + d.Id;
                    devices.Add(d);
                    SaveDevices();
                    reply = Obj(new JsonObject { ["success"] = true, ["deviceId"] = d.Id, ["status"] = d.Status });
                }
                else if (segs.Length >= 3 && segs[0] == "api" && segs[1] == "devices" && int.TryParse(segs[2], out int id))
                    (status, reply) = DeviceCall(req.HttpMethod, id, segs.Length > 3 ? segs[3] : "", body);
                else if (req.HttpMethod == "GET" && path == "/api/status")
                    reply = StatusJson(req.QueryString["deviceId"]);
                else if (req.HttpMethod == "GET" && path == "/qr")
                {
                    var d = Find(req.QueryString["deviceId"]);
                    contentType = "text/html; charset=utf-8";
                    reply = QrPage(d);
                    if (d == null) status = 404;
                }
                else if (req.HttpMethod == "POST" && path == "/api/send")
                    (status, reply) = Send(ParseBody(body));
                else if (req.HttpMethod == "GET" && path == "/api/messages")
                    reply = "[" + string.Join(",", File.Exists(MessagesFile) ? File.ReadAllLines(MessagesFile) : Array.Empty<string>()) + "]";
                else
                    (status, reply) = (404, Fail("not found"));
            }
        }
        catch (JsonException ex) { (status, reply) = (400, Fail("invalid json: " + ex.Message)); }
        catch (Exception ex) { (status, reply) = (500, Fail(ex.Message)); }

        Console.WriteLine($"{DateTime.Now:HH:mm:ss} {req.HttpMethod} {req.Url.PathAndQuery} -> {status}");
        var bytes = Encoding.UTF8.GetBytes(reply);
        ctx.Response.StatusCode = status;
        ctx.Response.ContentType = contentType;
        ctx.Response.ContentLength64 = bytes.Length;
        ctx.Response.OutputStream.Write(bytes);
        ctx.Response.Close();
    }

    static (int, string) DeviceCall(string method, int id, string action, string body)
    {
        var d = devices.FirstOrDefault(x => x.Id == id);
        if (d == null) return (404, Fail("device not found"));
        switch (method, action)
        {
            case ("DELETE", ""):
                devices.Remove(d);
                break;
            case ("POST", "info"):
                var info = ParseBody(body);
                d.Name = Str(info, "name");
                d.Description = Str(info, "description");
                break;
            case ("POST", "logout"):
                d.Status = "logged_out";
                d.Phone = "";
                d.AccountName = "";
                d.PairingCode = "";
                break;
            case ("POST", "reconnect"):
                d.Status = "qr_required";
                d.PairingCode = NewPairingCode();
                break;
            case ("POST", "link"):
                if (d.Status != "qr_required") return (409, Fail("device is not waiting for a QR scan"));
                var scan = ParseBody(body);
                string phone = Digits(Str(scan, "phone"));
                if (phone == "") return (400, Fail("phone number is required"));
                d.Status = "connected";
                d.Phone = phone;
                d.AccountName = Str(scan, "accountName");
                d.PairingCode = "";
                break;
            case ("GET", "info"):
                return (200, Obj(new JsonObject { ["success"] = true, ["device"] = DeviceJson(d) }));
            default:
                return (404, Fail("not found"));
        }
        SaveDevices();
        return (200, Obj(new JsonObject { ["success"] = true, ["deviceId"] = d.Id, ["status"] = d.Status }));
    }

    // The status comes before the device object: the device screen reads the first "status" key of the reply.
    static string StatusJson(string deviceIdText)
    {
        Device d = string.IsNullOrEmpty(deviceIdText)
            ? devices.FirstOrDefault(x => x.Status == "connected") ?? devices.FirstOrDefault()
            : Find(deviceIdText);
        if (d == null)
            return Obj(new JsonObject { ["success"] = true, ["status"] = "no_device", ["connected"] = false, ["qrRequired"] = false });
        return Obj(new JsonObject
        {
            ["success"] = true,
            ["status"] = d.Status,
            ["connected"] = d.Status == "connected",
            ["qrRequired"] = d.Status == "qr_required",
            ["phone"] = d.Phone,
            ["accountName"] = d.AccountName,
            ["device"] = new JsonObject { ["id"] = d.Id, ["name"] = d.Name, ["description"] = d.Description, ["phone"] = d.Phone, ["accountName"] = d.AccountName }
        });
    }

    static (int, string) Send(JsonObject o)
    {
        int deviceId = o["deviceId"] is JsonValue v && v.TryGetValue(out int n) ? n : 0;
        string phone = Digits(Str(o, "phone"));
        string message = Str(o, "message");
        var d = devices.FirstOrDefault(x => x.Id == deviceId);
        if (d == null) return (404, Fail("device not found"));
        if (d.Status != "connected") return (409, Fail("device is not connected"));
        if (phone == "") return (400, Fail("phone number is required"));
        if (message.Trim() == "") return (400, Fail("message is required"));

        string messageId = "wa-" + Guid.NewGuid().ToString("N")[..16];
        var record = new JsonObject
        {
            ["messageId"] = messageId,
            ["time"] = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"),
            ["deviceId"] = d.Id,
            ["from"] = d.Phone,
            ["to"] = phone,
            ["message"] = message
        };
        File.AppendAllText(MessagesFile, record.ToJsonString(Json) + "\n", new UTF8Encoding(false));
        Console.WriteLine($"message {messageId} from {d.Phone} to {phone}: {message.Replace('\n', ' ')}");
        return (200, Obj(new JsonObject { ["success"] = true, ["messageId"] = messageId, ["status"] = "sent" }));
    }

    /// <summary>
    /// The page shows the pairing code as plain text in a bordered box, where WhatsApp Web shows a
    /// QR image to scan with the phone's camera; the code comes from NewPairingCode as the first
    /// eight hex characters of a new GUID.
    /// </summary>
    static string QrPage(Device d)
    {
        string Html(string s) => WebUtility.HtmlEncode(s);
        string inner = d == null ? "<p>Device not found</p>"
            : d.Status != "qr_required" ? $"<p>{Html(d.Name)}: {Html(d.Status)}</p>"
            : $"<div style='font:bold 26px monospace;border:8px solid #000;padding:40px 10px;margin:10px'>{Html(d.PairingCode)}</div>" +
              $"<p style='font:11px sans-serif'>Scan: POST /api/devices/{d.Id}/link</p>";
        return "<html><head><meta charset='utf-8'></head><body style='margin:0;text-align:center;background:#fff'>" + inner + "</body></html>";
    }

    static JsonObject DeviceJson(Device d) => new()
    {
        ["id"] = d.Id,
        ["name"] = d.Name,
        ["description"] = d.Description,
        ["status"] = d.Status,
        ["connected"] = d.Status == "connected",
        ["qrRequired"] = d.Status == "qr_required",
        ["phone"] = d.Phone,
        ["accountName"] = d.AccountName
    };

    static Device Find(string idText) => int.TryParse(idText, out int id) ? devices.FirstOrDefault(x => x.Id == id) : null;
    static int NextId() => devices.Count == 0 ? 1 : devices.Max(x => x.Id) + 1;
    static string NewPairingCode() => Convert.ToHexString(Guid.NewGuid().ToByteArray())[..8];
    static string Digits(string s) => new string((s ?? "").Where(char.IsDigit).ToArray());
    static void SaveDevices() => File.WriteAllText(DevicesFile, JsonSerializer.Serialize(devices, Json));
    static string Obj(JsonObject o) => o.ToJsonString(Json);
    static string Fail(string error) => Obj(new JsonObject { ["success"] = false, ["error"] = error });
    static JsonObject ParseBody(string body) => string.IsNullOrWhiteSpace(body) ? new JsonObject() : JsonNode.Parse(body) as JsonObject ?? new JsonObject();
    static string Str(JsonObject o, string key) => o[key] is JsonValue v && v.TryGetValue(out string s) ? s.Trim() : "";
}
