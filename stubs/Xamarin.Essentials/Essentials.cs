// Stand-in for Xamarin.Essentials (SecureStorage, Connectivity, Launcher, VersionTracking): the
// served package throws off-device, so these do the same work with what this machine has.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading.Tasks;

namespace Xamarin.Essentials
{
    /// <summary>Keeps its values in a file: PHONE_STORAGE_DIR/securestorage.txt, one "key=value" a line.</summary>
    public static class SecureStorage
    {
        static readonly object Gate = new object();

        static string StoreFile => Path.Combine(Environment.GetEnvironmentVariable("PHONE_STORAGE_DIR") ?? AppContext.BaseDirectory, "securestorage.txt");

        static Dictionary<string, string> Load() => System.IO.File.Exists(StoreFile)
            ? System.IO.File.ReadAllLines(StoreFile).Where(l => l.Contains('=')).ToDictionary(l => l.Substring(0, l.IndexOf('=')), l => l.Substring(l.IndexOf('=') + 1))
            : new Dictionary<string, string>();

        public static Task<string> GetAsync(string key)
        {
            lock (Gate)
                return Task.FromResult(Load().TryGetValue(key, out var value) ? value : null);
        }

        public static Task SetAsync(string key, string value)
        {
            lock (Gate)
            {
                var values = Load();
                values[key] = value;
                Directory.CreateDirectory(Path.GetDirectoryName(StoreFile));
                System.IO.File.WriteAllLines(StoreFile, values.Select(v => v.Key + "=" + v.Value));
            }
            return Task.CompletedTask;
        }
    }

    public enum NetworkAccess { Unknown, None, Local, ConstrainedInternet, Internet }

    public enum ConnectionProfile { Unknown, Bluetooth, Cellular, Ethernet, WiFi }

    /// <summary>What the machine's network interfaces show; loopback counts, since the servers are on this machine.</summary>
    public static class Connectivity
    {
        static IEnumerable<NetworkInterface> Up => NetworkInterface.GetAllNetworkInterfaces().Where(n => n.OperationalStatus == OperationalStatus.Up || n.NetworkInterfaceType == NetworkInterfaceType.Loopback);

        public static NetworkAccess NetworkAccess => Up.Any() ? NetworkAccess.Internet : NetworkAccess.None;

        public static IEnumerable<ConnectionProfile> ConnectionProfiles => Up.Select(n => n.NetworkInterfaceType switch
        {
            NetworkInterfaceType.Wireless80211 => ConnectionProfile.WiFi,
            NetworkInterfaceType.Ethernet or NetworkInterfaceType.Loopback => ConnectionProfile.Ethernet,
            NetworkInterfaceType.Wwanpp or NetworkInterfaceType.Wwanpp2 => ConnectionProfile.Cellular,
            _ => ConnectionProfile.Unknown
        }).Distinct().ToList();
    }

    /// <summary>Writes the address to the log instead of opening a browser or store.</summary>
    public static class Launcher
    {
        public static Task OpenAsync(string uri)
        {
            Console.Error.WriteLine("[launcher] open " + uri);
            return Task.CompletedTask;
        }

        public static Task OpenAsync(Uri uri) => OpenAsync(uri.ToString());
    }

    public static class VersionTracking
    {
        public static string CurrentVersion => typeof(VersionTracking).Assembly.GetName().Version.ToString(3);
    }
}
