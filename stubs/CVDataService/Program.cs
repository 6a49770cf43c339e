// Stand-in for the CVData data service: a small HTTP server on 127.0.0.1 that keeps transfer
// jobs, binary files and push messages in memory, serves the settings of a settings file and
// writes each e-mail into an outbox folder.
// Usage: CVDataService PORT OUTBOX_DIR [SETTINGS_FILE]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

public class CVDataService
{
    readonly HttpListener listener = new HttpListener();
    readonly string outbox;
    readonly JArray settings;
    readonly Dictionary<string, JObject> jobs = new Dictionary<string, JObject>();
    readonly Dictionary<string, JObject> files = new Dictionary<string, JObject>();
    readonly Dictionary<string, List<string>> pushes = new Dictionary<string, List<string>>();
    readonly Random random = new Random();
    long nextJobId = 1;

    public CVDataService(int port, string outboxDir, string settingsFile)
    {
        outbox = outboxDir;
        settings = settingsFile == null ? new JArray() : JArray.Parse(File.ReadAllText(settingsFile));
        listener.Prefixes.Add($"http://127.0.0.1:{port}/");
    }

    public static void Main(string[] args)
    {
        var service = new CVDataService(int.Parse(args[0]), args[1], args.Length > 2 ? args[2] : null);
        service.Start();
        Console.WriteLine($"CVData service listening on http://127.0.0.1:{args[0]}");
        Thread.Sleep(Timeout.Infinite);
    }

    public void Start()
    {
        Directory.CreateDirectory(outbox);
        listener.Start();
        new Thread(() =>
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = listener.GetContext(); } catch { return; }
                try
                {
                    lock (jobs) Handle(context);
                }
                catch (Exception ex)
                {
                    Console.Error.WriteLine(ex);
                    context.Response.StatusCode = 500;
                }
                context.Response.Close();
            }
        }) { IsBackground = true }.Start();
    }

    public void Stop() => listener.Close();

    /// <summary>A short numeric code not yet given to a job or a file.</summary>
    string NewCode()
    {
        string code;
        do code = random.Next(100000, 1000000).ToString(); while (jobs.ContainsKey(code) || files.ContainsKey(code));
        return code;
    }

    void Handle(HttpListenerContext context)
    {
        var request = context.Request;
        var parts = request.Url.AbsolutePath.Trim('/').Split('/').Select(Uri.UnescapeDataString).ToArray();
        string body = new StreamReader(request.InputStream).ReadToEnd();
        object answer = null;
        switch (request.HttpMethod + " " + parts[0])
        {
            case "GET settings":
                var prefix = request.QueryString["prefix"] ?? "";
                answer = settings.Where(s => ((string)s["SettingID"]).StartsWith(prefix)).ToList();
                break;
            case "POST jobs":
                var job = JObject.Parse(body);
                job["JobID"] = nextJobId++;
                job["JobRefID"] = NewCode();
                jobs[(string)job["JobRefID"]] = job;
                answer = job;
                break;
            case "GET jobs":
                if (!jobs.TryGetValue(parts[1], out var found)) break;
                found["ReceiverPushToken"] = request.QueryString["pushToken"];
                found["ReceiverDeviceType"] = request.QueryString["deviceType"];
                Queue((string)found["SenderPushToken"], "StartUpload");
                answer = found;
                break;
            case "POST files":
                var file = JObject.Parse(body);
                file["Code"] = NewCode();
                files[(string)file["Code"]] = file;
                answer = (string)file["Code"];
                break;
            case "GET files":
                files.TryGetValue(parts[1], out var stored);
                answer = stored;
                break;
            case "POST emails":
                File.WriteAllText(Path.Combine(outbox, DateTime.Now.ToString("yyyyMMddHHmmssfff") + "-" + Guid.NewGuid().ToString("N") + ".json"), body);
                answer = "sent";
                break;
            case "GET push":
                answer = pushes.TryGetValue(parts[1], out var waiting) ? waiting.ToList() : new List<string>();
                pushes.Remove(parts[1]);
                break;
        }
        if (answer == null)
        {
            context.Response.StatusCode = 404;
            return;
        }
        var bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(answer));
        context.Response.ContentType = "application/json";
        context.Response.OutputStream.Write(bytes, 0, bytes.Length);
    }

    void Queue(string pushToken, string message)
    {
        if (string.IsNullOrEmpty(pushToken)) return;
        if (!pushes.ContainsKey(pushToken)) pushes[pushToken] = new List<string>();
        pushes[pushToken].Add(message);
    }
}
