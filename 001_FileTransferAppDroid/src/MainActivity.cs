using System.Linq;
using Android.Content.PM;
using Android.OS;
using FileTransferApp.DepService;
using FileTransferApp.Droid.Services;
using FileTransferApp.Helpers;
using FileTransferApp.ViewModels;
using Xamarin.Facebook.Ads;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;

namespace FileTransferApp.Droid
{
    /// <summary>
    /// The launcher activity: starts Forms with the app, registers the platform services and
    /// prepares the interstitials. It listens for the Facebook interstitial that AdsService loads.
    /// </summary>
    public class MainActivity : FormsAppCompatActivity, IInterstitialAdListener
    {
        /// <summary>The app store's package name; ads are allowed only when it installed the app.</summary>
        const string StoreInstaller = "com.android.vending";

        public static MainActivity Current { get; private set; }

        protected override void OnCreate(Bundle savedInstanceState)
        {
            base.OnCreate(savedInstanceState);
            Current = this;

            Forms.Init(this, savedInstanceState);
            DependencyService.Register<IFileService, FileService>();
            DependencyService.Register<IContactService, ContactService>();
            DependencyService.Register<IAdsService, AdsService>();
            DependencyService.Register<IGeneralUtils, GeneralUtils>();

            AdsService.AllowAds = PackageManager.GetInstallerPackageName(PackageName) == StoreInstaller;
            AdsService.mInterstitialAd = new Android.Gms.Ads.InterstitialAd(this) { AdUnitId = Constants.Ads.Google_Interstitial_AdUnit };
            AdsService.mInterstitialAd.LoadAd(new Android.Gms.Ads.AdRequest.Builder().Build());

            LoadApplication(new App());
        }

        /// <summary>
        /// Sends PermissionGranted with the request code once every permission asked for is granted.
        /// </summary>
        public override void OnRequestPermissionsResult(int requestCode, string[] permissions, Permission[] grantResults)
        {
            base.OnRequestPermissionsResult(requestCode, permissions, grantResults);
            if (grantResults.Length > 0 && grantResults.All(x => x == Permission.Granted))
                MessagingCenter.Send(new PermissionMSG { Code = requestCode }, Constants.MSGS.PermissionGranted.ToString());
        }

        public void OnAdLoaded(IAd ad)
        {
            AdsService.fbInterstitialAd?.Show();
        }
    }
}
