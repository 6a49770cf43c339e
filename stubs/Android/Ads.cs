// Stand-in for Google Play Services Ads (Android.Gms.Ads) and Facebook Audience Network
// (Xamarin.Facebook.Ads): interstitials that load at once and, when shown, write to the phone's
// log what they show; the Google one then closes.
using Android.App;
using Android.Content;
using Android.Util;

namespace Android.Gms.Ads
{
    public abstract class AdListener : Java.Lang.Object
    {
        public virtual void OnAdLoaded() { }

        public virtual void OnAdClosed() { }

        public virtual void OnAdFailedToLoad(int errorCode) { }
    }

    public class AdRequest : Java.Lang.Object
    {
        public class Builder : Java.Lang.Object
        {
            public AdRequest Build() => new AdRequest();
        }
    }

    public class InterstitialAd : Java.Lang.Object
    {
        public InterstitialAd(Context context) { }

        public string AdUnitId { get; set; }

        public AdListener AdListener { get; set; }

        public bool IsLoaded { get; private set; }

        public void LoadAd(AdRequest request) => ActivityThread.Device.Post(() =>
        {
            IsLoaded = true;
            AdListener?.OnAdLoaded();
        });

        /// <summary>An interstitial is shown once; it needs loading again after that.</summary>
        public void Show()
        {
            if (!IsLoaded) return;
            IsLoaded = false;
            Log.Info("ads", "Google interstitial shown: " + AdUnitId);
            ActivityThread.Device.Post(() => AdListener?.OnAdClosed());
        }
    }
}

namespace Xamarin.Facebook.Ads
{
    public interface IAd { }

    public interface IInterstitialAdListener
    {
        void OnAdLoaded(IAd ad);
    }

    public class InterstitialAd : Java.Lang.Object, IAd
    {
        readonly string placementId;
        IInterstitialAdListener listener;

        public InterstitialAd(Context context, string placementId) => this.placementId = placementId;

        public void SetAdListener(IInterstitialAdListener listener) => this.listener = listener;

        public void LoadAd() => ActivityThread.Device.Post(() => listener?.OnAdLoaded(this));

        public void Show() => Log.Info("ads", "Facebook interstitial shown: " + placementId);
    }
}
