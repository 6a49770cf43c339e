// Stand-in for AndroidX (AppCompat, Core) and Material (Snackbar): the permission calls go to the
// platform's permissions, and a snackbar's text shows on the device's screen.
using Android.App;
using Android.Content;
using Android.Content.PM;

namespace AndroidX.AppCompat.App
{
    public class AppCompatActivity : Activity { }
}

namespace AndroidX.Core.Content
{
    public static class ContextCompat
    {
        public static Permission CheckSelfPermission(Context context, string permission) =>
            Permissions.IsGranted(permission) ? Permission.Granted : Permission.Denied;
    }
}

namespace AndroidX.Core.App
{
    public static class ActivityCompat
    {
        /// <summary>True once the user denied the permission, while it is not granted.</summary>
        public static bool ShouldShowRequestPermissionRationale(Activity activity, string permission) => Permissions.WasDenied(permission);

        /// <summary>Asks the user, then calls the activity's OnRequestPermissionsResult.</summary>
        public static void RequestPermissions(Activity activity, string[] permissions, int requestCode) =>
            Permissions.Request(activity, permissions, requestCode);
    }
}

namespace Google.Android.Material.Snackbar
{
    public class Snackbar : Java.Lang.Object
    {
        public const int LengthLong = 0;

        readonly string text;

        Snackbar(string text) => this.text = text;

        public static Snackbar Make(global::Android.Views.View view, string text, int duration) => new Snackbar(text);

        public void Show() => ActivityThread.Device.Show(text);
    }
}
