// Stand-in for Xamarin.Forms' Android platform (Xamarin.Forms.Platform.Android): Forms.Init has
// the device put in the Forms platform services, and LoadApplication makes the app the one that
// the device's screen shows.
namespace Xamarin.Forms
{
    public static class Forms
    {
        public static void Init(global::Android.Content.Context activity, global::Android.OS.Bundle bundle) =>
            global::Android.App.ActivityThread.Device.InitForms();
    }
}

namespace Xamarin.Forms.Platform.Android
{
    public class FormsAppCompatActivity : global::AndroidX.AppCompat.App.AppCompatActivity
    {
        protected void LoadApplication(Application application) => Application.Current = application;
    }
}
