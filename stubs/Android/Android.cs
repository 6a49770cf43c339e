// Stand-in for the Android platform (Mono.Android): the members the app's Android head calls, doing
// the device's work over the phone folder of the device under it, which the phone stand-in
// supplies. ActivityThread starts an app as Android does, from the manifest its assembly carries.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Android.Content;
using Android.Content.PM;
using Android.OS;
using Android.Views;

namespace Java.Lang
{
    public class Object { }
}

namespace Java.IO
{
    public class File : Java.Lang.Object
    {
        public File(string path) => AbsolutePath = System.IO.Path.GetFullPath(path);

        public string AbsolutePath { get; }
    }
}

namespace Android
{
    public static class Manifest
    {
        public static class Permission
        {
            public const string ReadContacts = "android.permission.READ_CONTACTS";
            public const string WriteContacts = "android.permission.WRITE_CONTACTS";
            public const string ReadExternalStorage = "android.permission.READ_EXTERNAL_STORAGE";
            public const string WriteExternalStorage = "android.permission.WRITE_EXTERNAL_STORAGE";
        }
    }

    public static class Resource
    {
        public static class Id
        {
            public const int Content = 16908290;
        }
    }
}

namespace Android.Runtime
{
    public static class ResourceIdManager
    {
        /// <summary>Xamarin copies the app's resource ids into its libraries' Resource classes here;
        /// the app and its resources are one assembly, so there is nothing to copy.</summary>
        public static void UpdateIdValues() { }
    }
}

namespace Android.Util
{
    /// <summary>The phone's log: the device's standard error.</summary>
    public static class Log
    {
        public static int Info(string tag, string msg)
        {
            Console.Error.WriteLine($"[{tag}] {msg}");
            return 0;
        }
    }
}

namespace Android.Net
{
    public class Uri : Java.Lang.Object
    {
        readonly string text;

        Uri(string text) => this.text = text;

        public static Uri Parse(string uriString) => new Uri(uriString);

        public override string ToString() => text;
    }
}

namespace Android.Views
{
    public class View : Java.Lang.Object { }
}

namespace Android.OS
{
    public class Bundle : Java.Lang.Object { }

    public enum BuildVersionCodes { M = 23 }

    public static class Build
    {
        public static class VERSION
        {
            public static BuildVersionCodes SdkInt => BuildVersionCodes.M;
        }
    }

    /// <summary>The shared storage is the phone folder's storage/.</summary>
    public static class Environment
    {
        public const string DirectoryPictures = "Pictures";
        public const string DirectoryMovies = "Movies";
        public const string DirectoryDocuments = "Documents";

        public static Java.IO.File ExternalStorageDirectory => new Java.IO.File(Path.Combine(App.ActivityThread.Device.Folder, "storage"));

        public static Java.IO.File GetExternalStoragePublicDirectory(string type) => new Java.IO.File(Path.Combine(ExternalStorageDirectory.AbsolutePath, type));
    }
}

namespace Android.Content.PM
{
    public enum Permission { Denied = -1, Granted = 0 }

    public class PackageManager : Java.Lang.Object
    {
        /// <summary>The installer named in the phone folder's installer.txt (empty: none, as for a
        /// side-loaded app); without that file, the app store's.</summary>
        public string GetInstallerPackageName(string packageName)
        {
            var file = Path.Combine(App.ActivityThread.Device.Folder, "installer.txt");
            if (!File.Exists(file)) return "com.android.vending";
            var installer = File.ReadAllText(file).Trim();
            return installer == "" ? null : installer;
        }
    }

    /// <summary>The granted permissions are the lines of the phone folder's permissions.txt; a
    /// request asks the user on the device for those the manifest declares and that are not granted.</summary>
    internal static class Permissions
    {
        static readonly HashSet<string> denied = new HashSet<string>();

        static string GrantedFile => Path.Combine(App.ActivityThread.Device.Folder, "permissions.txt");

        internal static bool IsGranted(string permission) => File.Exists(GrantedFile) && File.ReadAllLines(GrantedFile).Contains(permission);

        internal static bool WasDenied(string permission) => denied.Contains(permission) && !IsGranted(permission);

        internal static void Request(App.Activity activity, string[] permissions, int requestCode)
        {
            void Answer() => App.ActivityThread.Device.Post(() => activity.OnRequestPermissionsResult(requestCode, permissions,
                permissions.Select(p => IsGranted(p) ? Permission.Granted : Permission.Denied).ToArray()));
            var declared = App.ActivityThread.DeclaredPermissions;
            var asked = permissions.Where(p => declared.Contains(p) && !IsGranted(p)).ToList();
            if (!asked.Any())
            {
                Answer();
                return;
            }
            // android.permission.READ_EXTERNAL_STORAGE asks for "external storage".
            var what = string.Join(" and ", asked.Select(p => p.Substring(p.IndexOf('_') + 1).Replace('_', ' ').ToLowerInvariant()).Distinct());
            App.ActivityThread.Device.Ask($"Allow the app to access your {what}?", new[] { "Allow", "Deny" }, answer =>
            {
                if (answer == 0) File.AppendAllLines(GrantedFile, asked);
                else denied.UnionWith(asked);
                Answer();
            });
        }
    }
}

namespace Android.Content
{
    public class Context : Java.Lang.Object
    {
        public string PackageName => App.ActivityThread.Package;

        public PackageManager PackageManager { get; } = new PackageManager();

        public ContentResolver ContentResolver { get; } = new ContentResolver();

        public Java.IO.File CacheDir => new Java.IO.File(Path.Combine(App.ActivityThread.Device.Folder, "cache"));
    }
}

namespace Android.App
{
    public class Activity : Context
    {
        readonly View content = new View();

        protected virtual void OnCreate(Bundle savedInstanceState) { }

        internal void PerformCreate(Bundle savedInstanceState) => OnCreate(savedInstanceState);

        public virtual void OnRequestPermissionsResult(int requestCode, string[] permissions, Permission[] grantResults) { }

        public View FindViewById(int id) => id == Android.Resource.Id.Content ? content : null;
    }

    public class Service : Context { }

    public class Application : Context
    {
        public static Context Context { get; internal set; }
    }

    /// <summary>The device under this stand-in: the phone stand-in supplies it.</summary>
    public interface IDevice
    {
        /// <summary>The phone folder, where the device keeps its storage and state.</summary>
        string Folder { get; }

        /// <summary>Runs the action on the main thread.</summary>
        void Post(Action action);

        /// <summary>Asks the user on the screen; answer gets the index of the option chosen.</summary>
        void Ask(string text, string[] options, Action<int> answer);

        /// <summary>Shows a line of text on the screen for a while.</summary>
        void Show(string text);

        /// <summary>Puts in the platform services of Xamarin.Forms.</summary>
        void InitForms();
    }

    /// <summary>Starts an app as Android does: reads the manifest (AndroidManifest.xml) that the app's
    /// assembly carries, makes the application context, has Firebase start delivering pushes, then
    /// creates the launcher activity and calls its create step.</summary>
    public static class ActivityThread
    {
        static readonly XNamespace android = "http://schemas.android.com/apk/res/android";
        static XElement manifest;
        static Assembly apk;

        internal static IDevice Device { get; private set; }

        internal static string Package => (string)manifest.Attribute("package");

        internal static List<string> DeclaredPermissions => manifest.Elements("uses-permission").Select(p => (string)p.Attribute(android + "name")).ToList();

        /// <summary>The class of the app's component of this kind (activity, service) whose intent
        /// filter names the action.</summary>
        internal static Type Component(string kind, string action) => manifest.Element("application").Elements(kind)
            .Where(c => c.Descendants("action").Any(a => (string)a.Attribute(android + "name") == action))
            .Select(c => apk.GetType((string)c.Attribute(android + "name"), true)).FirstOrDefault();

        public static Activity Main(IDevice device, Assembly app)
        {
            Device = device;
            apk = app;
            using (var stream = app.GetManifestResourceStream("AndroidManifest.xml"))
                manifest = XElement.Load(stream);
            Application.Context = new Application();
            Firebase.Messaging.FirebaseMessagingService.StartDelivery();
            var activity = (Activity)Activator.CreateInstance(Component("activity", "android.intent.action.MAIN"));
            activity.PerformCreate(null);
            return activity;
        }
    }
}
