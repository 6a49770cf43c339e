using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Amazon.S3;
using Amazon.S3.Model;
using Xunit;

namespace Phone.Tests
{
    /// <summary>The data service stand-in and moto's S3 server on free ports, shared by the tests.</summary>
    public class Servers : IDisposable
    {
        public string CVDataUrl { get; }
        public string S3Url { get; }
        public string Root { get; } = Directory.CreateTempSubdirectory("phones-").FullName;
        public string Outbox => Path.Combine(Root, "outbox");
        readonly CVDataService service;
        readonly Process moto;

        public static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        public Servers()
        {
            var port = FreePort();
            var settings = Path.Combine(AppContext.BaseDirectory, "settings.json");
            service = new CVDataService(port, Outbox, settings);
            service.Start();
            CVDataUrl = $"http://127.0.0.1:{port}";
            var s3Port = FreePort();
            S3Url = $"http://127.0.0.1:{s3Port}";
            moto = Process.Start(new ProcessStartInfo("moto_server", $"-H 127.0.0.1 -p {s3Port}") { RedirectStandardError = true, RedirectStandardOutput = true });
            moto.ErrorDataReceived += (s, e) => { };
            moto.BeginErrorReadLine();
            moto.BeginOutputReadLine();
            using var http = new HttpClient();
            for (int i = 0; i < 100; i++)
            {
                try { if (http.GetAsync(S3Url + "/moto-api/").Result.IsSuccessStatusCode) break; } catch { }
                Thread.Sleep(200);
            }
            CreateBucket();
        }

        public AmazonS3Client S3() => new AmazonS3Client("testing", "testing", new AmazonS3Config { ServiceURL = S3Url, ForcePathStyle = true });

        public void CreateBucket()
        {
            using var s3 = S3();
            s3.PutBucketAsync("tc2photos").Wait();
        }

        /// <summary>Takes the bucket away, so that every transfer fails until it is created again.</summary>
        public void DeleteBucket()
        {
            using var s3 = S3();
            foreach (var o in s3.ListObjectsAsync("tc2photos").Result.S3Objects)
                s3.DeleteObjectAsync("tc2photos", o.Key).Wait();
            s3.DeleteBucketAsync("tc2photos").Wait();
        }

        /// <summary>Another data service stand-in on a free port, serving these settings (JSON); its
        /// address comes back in url. Stop it when done.</summary>
        public CVDataService ServiceWithSettings(string name, string settings, out string url)
        {
            var settingsFile = Path.Combine(Root, name + "-settings.json");
            File.WriteAllText(settingsFile, settings);
            var port = FreePort();
            var service = new CVDataService(port, Path.Combine(Root, name + "-outbox"), settingsFile);
            service.Start();
            url = $"http://127.0.0.1:{port}";
            return service;
        }

        public PhoneProcess StartPhone(string name, string cvDataUrl = null) => new PhoneProcess(Path.Combine(Root, name + "-" + Guid.NewGuid().ToString("N")), this, cvDataUrl);

        InProcessPhone inProcess;

        /// <summary>The in-process phone, started once and shared.</summary>
        public InProcessPhone InProcess => inProcess ??= (InProcessPhone)new InProcessPhone(this).ToHome();

        public void Dispose()
        {
            service.Stop();
            try { moto.Kill(true); } catch { }
        }
    }

    /// <summary>A phone as a user sees it: its screens are read as they are printed, lines are sent as a user types them.</summary>
    public abstract class PhoneDriver : IDisposable
    {
        public string Folder { get; protected set; }
        readonly List<string> screens = new List<string>();
        readonly StringBuilder current = new StringBuilder();
        public readonly StringBuilder Log = new StringBuilder();

        protected void OnLine(string line)
        {
            if (line == null) return;
            lock (screens)
            {
                if (line == "----") { screens.Add(current.ToString()); current.Clear(); Monitor.PulseAll(screens); }
                else current.AppendLine(line);
            }
        }

        public abstract void Send(string line);

        protected abstract void Launch();

        public PhoneDriver Start()
        {
            Launch();
            return this;
        }

        public string Screen { get { lock (screens) return screens.LastOrDefault() ?? ""; } }

        /// <summary>Waits until the screen shown contains every text given, and returns it.</summary>
        public string WaitFor(params string[] texts) => WaitFor(TimeSpan.FromSeconds(60), texts);

        public string WaitFor(TimeSpan timeout, params string[] texts) => WaitUntil(timeout, screen => texts.All(screen.Contains), string.Join(", ", texts));

        /// <summary>The reference number that the screen shows, once it shows one.</summary>
        public string WaitForCode()
        {
            string Code(string screen) => screen.Split('\n').Select(l => l.Trim()).FirstOrDefault(l => l.Length == 6 && l.All(char.IsDigit));
            return Code(WaitUntil(TimeSpan.FromSeconds(60), screen => Code(screen) != null, "a reference number"));
        }

        public string WaitUntil(TimeSpan timeout, Func<string, bool> shows, string what)
        {
            var end = DateTime.Now + timeout;
            lock (screens)
            {
                while (true)
                {
                    var last = screens.LastOrDefault() ?? "";
                    if (shows(last)) return last;
                    var left = end - DateTime.Now;
                    if (left <= TimeSpan.Zero || !Monitor.Wait(screens, left))
                        throw new Xunit.Sdk.XunitException($"Screen never showed [{what}]. Last screen:\n{last}\nLog:\n{Log}");
                }
            }
        }

        /// <summary>Puts a file into the phone folder, such as "storage/Pictures/a.jpg"; returns its full path.</summary>
        public string PutFile(string relativePath, byte[] bytes)
        {
            var path = Path.Combine(Folder, relativePath);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllBytes(path, bytes);
            return path;
        }

        /// <summary>Waits until the phone's log holds the text.</summary>
        public void WaitForLog(string text)
        {
            var end = DateTime.Now.AddSeconds(60);
            while (!LogText.Contains(text))
            {
                if (DateTime.Now > end) throw new Xunit.Sdk.XunitException($"Log never showed [{text}]:\n{LogText}");
                Thread.Sleep(100);
            }
        }

        public string LogText { get { lock (Log) return Log.ToString(); } }

        /// <summary>Waits for the screen to show a button or row with this text, then taps it.</summary>
        public void Tap(string label)
        {
            WaitFor("] " + label + Environment.NewLine);
            Send(label);
        }

        /// <summary>Types into the first entry of the screen.</summary>
        public void Type(string text)
        {
            bool IsEntry(string l) => l.StartsWith("[") && l.Contains(": ");
            var screen = WaitUntil(TimeSpan.FromSeconds(60), s => s.Split('\n').Any(IsEntry), "an entry");
            var line = screen.Split('\n').First(IsEntry);
            Send(line.Substring(1, line.IndexOf(']') - 1) + " " + text);
        }

        /// <summary>Taps a Home button that first asks for consent when not on Wi-Fi (once a run).</summary>
        public void TapPastWifiConsent(string label, string nextScreen)
        {
            Tap(label);
            var screen = WaitUntil(TimeSpan.FromSeconds(60), s => s.Contains("You are not on WiFi") || s.Contains(nextScreen), nextScreen);
            if (!screen.Contains("You are not on WiFi")) return;
            Tap("Next");
            Tap(label);
            WaitFor(nextScreen);
        }

        /// <summary>From a new phone to Home: both permissions granted as a user would.</summary>
        public PhoneDriver ToHome()
        {
            Start();
            Tap("Next");
            Tap("Allow");
            Tap("Next");
            Tap("Allow");
            WaitFor("==== Home ====");
            return this;
        }

        public virtual void Dispose() { }
    }

    /// <summary>A phone stand-in in its own process.</summary>
    public class PhoneProcess : PhoneDriver
    {
        readonly Process process;

        public PhoneProcess(string folder, Servers servers, string cvDataUrl = null)
        {
            Folder = folder;
            Directory.CreateDirectory(folder);
            var dll = Path.Combine(AppContext.BaseDirectory, "Phone.dll");
            var info = new ProcessStartInfo("dotnet", $"\"{dll}\" \"{folder}\"")
            {
                RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true, UseShellExecute = false
            };
            info.Environment["CVDATA_URL"] = cvDataUrl ?? servers.CVDataUrl;
            info.Environment["AWS_ENDPOINT_URL_S3"] = servers.S3Url;
            process = new Process { StartInfo = info };
            process.OutputDataReceived += (s, e) => OnLine(e.Data);
            process.ErrorDataReceived += (s, e) => { lock (Log) Log.AppendLine(e.Data); };
        }

        protected override void Launch()
        {
            process.Start();
            process.BeginOutputReadLine();
            process.BeginErrorReadLine();
        }

        public override void Send(string line)
        {
            process.StandardInput.WriteLine(line);
            process.StandardInput.Flush();
        }

        public override void Dispose()
        {
            try { process.Kill(true); } catch { }
        }
    }

    /// <summary>The one phone that runs inside the test process (Xamarin.Forms keeps its state in
    /// statics), so that a test can make calls of its own into it, such as the billing stand-in's.</summary>
    public class InProcessPhone : PhoneDriver
    {
        Func<string, bool> command;
        readonly Servers servers;

        public InProcessPhone(Servers servers)
        {
            this.servers = servers;
            Folder = Path.Combine(servers.Root, "in-process");
        }

        class LineWriter : TextWriter
        {
            readonly Action<string> line;
            public LineWriter(Action<string> line) => this.line = line;
            public override Encoding Encoding => Encoding.UTF8;
            public override void WriteLine(string value)
            {
                foreach (var part in value.Split(Environment.NewLine)) line(part);
            }
        }

        protected override void Launch()
        {
            Environment.SetEnvironmentVariable("CVDATA_URL", servers.CVDataUrl);
            Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_S3", servers.S3Url);
            command = Program.Start(Folder, new LineWriter(OnLine));
        }

        public override void Send(string line) => command(line);
    }

    [CollectionDefinition("phones")]
    public class PhonesCollection : ICollectionFixture<Servers> { }
}
