// Stand-in for the SMS gateways 003 (WhatsAppSenderPro) sends text messages through: MADAR (mobile.net.sa), OurSMS and
// 4jawaly. 003 posts to the send URL of its SmsProviders row (ApiSendUrl), so a row pointing at
// http://127.0.0.1:7079/<anything> sends here. The provider is told by the request's shape, as 003 builds it
// (UC_SendUnifiedMessage.7.vb SendSmsViaMadar / SendSmsViaOurSms, FrmSmsProviders.vb SendTestVia*):
//   MADAR    Bearer token, {"number","senderName","sendAtOption","messageBody",...}  -> {"status":"Success",...}
//   OurSMS   Bearer token, {"src","dests":[..],"body"}                              -> 2xx with the accepted count
//   4jawaly  Basic key:secret, {"messages":[{"text","numbers":[..],"sender"}]}      -> 2xx with a job id
// A request without its credentials, sender, number or text is refused (401/422), as a gateway would.
// Each accepted SMS is appended to <data>/sms.jsonl; GET /messages lists them.
// Start: dotnet run --project stubs/SmsGateway -- --data <folder> [--port 7079]
using System.Net;
using System.Text;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace SmsGatewayStandIn;

public static class Program
{
    static readonly object Gate = new();
    static readonly JsonSerializerOptions Json = new() { Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping };
    static string dataDir;

    public static int Main(string[] args)
    {
        dataDir = Path.Combine(Directory.GetCurrentDirectory(), "sms-gateway-data");
        int port = 7079;
        for (int i = 0; i < args.Length; i++)
        {
            switch (args[i])
            {
                case "--data": dataDir = args[++i]; break;
                case "--port": port = int.Parse(args[++i]); break;
                default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
            }
        }
        Directory.CreateDirectory(dataDir);
        var listener = new HttpListener();
        listener.Prefixes.Add($"http://127.0.0.1:{port}/");
        listener.Prefixes.Add($"http://localhost:{port}/");
        listener.Start();
        Console.WriteLine($"SMS gateway stand-in on http://127.0.0.1:{port}, data in {dataDir}");
        while (true)
        {
            var ctx = listener.GetContext();
            Task.Run(() => Handle(ctx));
        }
    }

    static string MessagesFile => Path.Combine(dataDir, "sms.jsonl");

    static void Handle(HttpListenerContext ctx)
    {
        var req = ctx.Request;
        string body = "";
        if (req.HasEntityBody)
            using (var r = new StreamReader(req.InputStream, Encoding.UTF8)) body = r.ReadToEnd();
        int status;
        string reply;
        try
        {
            if (req.HttpMethod == "GET" && req.Url.AbsolutePath.TrimEnd('/') == "/messages")
                (status, reply) = (200, "[" + string.Join(",", File.Exists(MessagesFile) ? File.ReadAllLines(MessagesFile) : Array.Empty<string>()) + "]");
            else if (req.HttpMethod != "POST")
                (status, reply) = (404, Obj(new JsonObject { ["message"] = "not found" }));
            else
                (status, reply) = Send(req.Headers["Authorization"] ?? "", JsonNode.Parse(body) as JsonObject ?? new JsonObject());
        }
        catch (JsonException ex) { (status, reply) = (400, Obj(new JsonObject { ["message"] = "invalid json: " + ex.Message })); }
        catch (Exception ex) { (status, reply) = (500, Obj(new JsonObject { ["message"] = ex.Message })); }

        Console.WriteLine($"{DateTime.Now:HH:mm:ss} {req.HttpMethod} {req.Url.PathAndQuery} -> {status}");
        var bytes = Encoding.UTF8.GetBytes(reply);
        ctx.Response.StatusCode = status;
        ctx.Response.ContentType = "application/json; charset=utf-8";
        ctx.Response.ContentLength64 = bytes.Length;
        ctx.Response.OutputStream.Write(bytes);
        ctx.Response.Close();
    }

    static (int, string) Send(string auth, JsonObject o)
    {
        if (o.ContainsKey("messageBody") || o.ContainsKey("number"))
        {
            if (!HasBearer(auth)) return (401, Obj(new JsonObject { ["status"] = "Failed", ["message"] = "Unauthenticated." }));
            string sender = Str(o, "senderName"), number = Digits(Str(o, "number")), text = Str(o, "messageBody");
            if (sender == "" || number == "" || text == "")
                return (422, Obj(new JsonObject { ["status"] = "Failed", ["message"] = "number, senderName and messageBody are required" }));
            string id = Record("MADAR", sender, number, text);
            return (200, Obj(new JsonObject { ["status"] = "Success", ["message"] = "message queued", ["data"] = new JsonObject { ["id"] = id } }));
        }
        if (o.ContainsKey("dests") || o.ContainsKey("src"))
        {
            if (!HasBearer(auth)) return (401, Obj(new JsonObject { ["message"] = "invalid token" }));
            string sender = Str(o, "src"), text = Str(o, "body");
            var numbers = Numbers(o["dests"]);
            if (sender == "" || numbers.Count == 0 || text == "") return (422, Obj(new JsonObject { ["message"] = "src, dests and body are required" }));
            var ids = new JsonArray(numbers.Select(n => (JsonNode)Record("OURSMS", sender, n, text)).ToArray());
            return (200, Obj(new JsonObject { ["accepted"] = numbers.Count, ["rejected"] = 0, ["messageIds"] = ids }));
        }
        if (o["messages"] is JsonArray list)
        {
            if (!HasBasicKeyAndSecret(auth)) return (401, Obj(new JsonObject { ["code"] = 401, ["message"] = "unauthorized" }));
            var ids = new JsonArray();
            foreach (var m in list.OfType<JsonObject>())
            {
                string sender = Str(m, "sender"), text = Str(m, "text");
                var numbers = Numbers(m["numbers"]);
                if (sender == "" || numbers.Count == 0 || text == "") return (422, Obj(new JsonObject { ["code"] = 422, ["message"] = "text, numbers and sender are required" }));
                foreach (var n in numbers) ids.Add(Record("4JAWALY", sender, n, text));
            }
            return (200, Obj(new JsonObject { ["code"] = 200, ["message"] = "sent", ["job_id"] = Guid.NewGuid().ToString("N")[..12], ["messageIds"] = ids }));
        }
        return (422, Obj(new JsonObject { ["message"] = "unknown request shape" }));
    }

    /// <summary>
    /// An accepted message is only appended to the file and echoed to the console; nothing is
    /// delivered to any phone.
    /// </summary>
    static string Record(string provider, string sender, string number, string text)
    {
        string id = "sms-" + Guid.NewGuid().ToString("N")[..16];
        var record = new JsonObject
        {
            ["id"] = id,
            ["time"] = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"),
            ["provider"] = provider,
            ["sender"] = sender,
            ["to"] = number,
            ["text"] = text
        };
        lock (Gate) File.AppendAllText(MessagesFile, record.ToJsonString(Json) + "\n", new UTF8Encoding(false));
        Console.WriteLine($"{provider} SMS {id} from {sender} to {number}: {text.Replace('\n', ' ')}");
        return id;
    }

    /// <summary>
    /// Only the scheme and a non-empty token are checked, unlike a real gateway, which refuses a
    /// token it did not issue to an account.
    /// </summary>
    static bool HasBearer(string auth) => auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) && auth[7..].Trim() != "";

    /// <summary>
    /// The key and secret are only decoded and checked for being non-empty, never matched to an
    /// account as a real gateway would.
    /// </summary>
    static bool HasBasicKeyAndSecret(string auth)
    {
        if (!auth.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase)) return false;
        try
        {
            var pair = Encoding.UTF8.GetString(Convert.FromBase64String(auth[6..].Trim())).Split(':', 2);
            return pair.Length == 2 && pair[0] != "" && pair[1] != "";
        }
        catch (FormatException) { return false; }
    }

    static List<string> Numbers(JsonNode node) =>
        node is JsonArray a ? a.Select(x => x is JsonValue v && v.TryGetValue(out string s) ? Digits(s) : "").Where(s => s != "").ToList() : new();
    static string Digits(string s) => new string((s ?? "").Where(char.IsDigit).ToArray());
    static string Obj(JsonObject o) => o.ToJsonString(Json);
    static string Str(JsonObject o, string key) => o[key] is JsonValue v && v.TryGetValue(out string s) ? s.Trim() : "";
}
