/*
 * Shows interstitial ads from one of two networks, gated by the static AllowAds flag. With FAN
 * true, it creates a Facebook interstitial and starts loading it, with MainActivity.Current as
 * listener. Otherwise it shows the shared Google interstitial only if it is already loaded, and
 * registers this instance as its listener so the overrides below log load, close and failure
 * events. The two ad objects are static, so every instance shares them.
 */
using System;
using FileTransferApp.DepService;
using Android.Gms.Ads;
using FileTransferApp.Helpers;
using FileTransferApp.Helpers.Utils;
using Xamarin.Facebook.Ads;
using InterstitialAd = Xamarin.Facebook.Ads.InterstitialAd;
using Microsoft.AppCenter.Analytics;

namespace FileTransferApp.Droid.Services
{
    public class AdsService : AdListener, IAdsService
    {
        #region variable

        /// <summary>
        /// Never assigned here, so it must be created and loaded elsewhere before
        /// ServerInterstitial can show it.
        /// </summary>
        public static Android.Gms.Ads.InterstitialAd mInterstitialAd;

        public static Xamarin.Facebook.Ads.InterstitialAd fbInterstitialAd;

        public static bool AllowAds { get; set; }

        #endregion

        #region method

        #region Ads

        /// <summary>
        /// True means a Facebook load was started or a Google ad was shown. False covers blocked
        /// ads, an unloaded Google ad and any thrown exception. The Facebook path returns true
        /// before its ad has loaded.
        /// </summary>
        public bool ServerInterstitial(bool FAN)
        {
            if (!AllowAds)
            {
                Analytics.TrackEvent("Ad Blocked by installerID");

                return false;
            }

            try
            {
                if (FAN)
                {
                    // Each Facebook call builds a new ad object that replaces the static one.
                    fbInterstitialAd = new InterstitialAd(MainActivity.Current, Constants.Ads.Facebook_Interstitial_Placement);
                    fbInterstitialAd.SetAdListener(MainActivity.Current);
                    fbInterstitialAd.LoadAd();
                    return true;
                }
                else
                {
                    if (mInterstitialAd.IsLoaded)
                    {
                        // The listener is set just before Show so the close event reaches
                        // OnAdClosed.
                        mInterstitialAd.AdListener = this;
                        mInterstitialAd.Show();
                        return true;
                    }
                    else
                    {
                        Utilities.Log("The interstitial wasn't loaded yet.");
                        return false;
                    }
                }
            }
            catch (Exception)
            {
                return false;
            }

        }
        public override void OnAdLoaded()
        {
            base.OnAdLoaded();
            Utilities.Log("The interstitial Loaded..");
        }

        public override void OnAdClosed()
        {
            base.OnAdClosed();
            Utilities.Log("The interstitial was Closed!");
            Analytics.TrackEvent("Ad Closed");
        }



        public override void OnAdFailedToLoad(int errorCode)
        {
            base.OnAdFailedToLoad(errorCode);
            Utilities.Log("The interstitial Failed to Load!");
            Analytics.TrackEvent("Ad Failed", Utilities.AddProp(new System.Collections.Generic.Dictionary<string, string>(), "Error Code", errorCode.ToString()));

        }

        #endregion

        #endregion
    }
}
