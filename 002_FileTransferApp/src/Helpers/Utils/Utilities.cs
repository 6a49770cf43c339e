/*
 * Shared helpers for the UI and app services: briefly disabling a button, reading a stream into
 * bytes, showing alerts on the current main page, logging only when IsDev is set, checking the
 * network and building property dictionaries for analytics and crash reports. TryReview runs a
 * one-time like-and-rate dialog, gated by the remote CollectReviews flag and a secure-storage
 * marker. RateAppAsync opens the store page for the platform.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using FileTransferApp.DepService;
using FileTransferApp.Translation;
using FileTransferApp.Views;
using Microsoft.AppCenter;
using Microsoft.AppCenter.Analytics;
using Microsoft.AppCenter.Crashes;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace FileTransferApp.Helpers.Utils
{
    public static class Utilities
    {
        public static bool  LogToService { get; set; }

        /// <summary>
        /// Disables the button and turns it back on once after milSecs using the UI timer. Repeated
        /// calls each schedule their own re-enable.
        /// </summary>
        public static void PreventButtonClickFor(Button btn, double milSecs = 1000)
        {
            btn.IsEnabled = false;
            Device.StartTimer(TimeSpan.FromMilliseconds(milSecs), () =>
            {
                btn.IsEnabled = true;
                return false; // True = Repeat again, False = Stop the timer
            });
        }

        /// <summary>
        /// Reads in 16 KB chunks until Read returns 0. The input stream is left open, with its
        /// position at the end.
        /// </summary>
        public static byte[] ReadFully(Stream input)
        {
            byte[] buffer = new byte[16 * 1024];
            using (var ms = new MemoryStream())
            {
                int read;
                while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
                {
                    ms.Write(buffer, 0, read);
                }
                return ms.ToArray();
            }
        }


        /// <summary>
        /// Mind the argument order: the message comes first here, but DisplayAlert takes the
        /// caption first.
        /// </summary>
        public async static Task ShowMessageAsync(string msg, string cap, string ok = "Ok")
        {
            await Application.Current.MainPage.DisplayAlert(cap, msg, ok);
        }

        public async static Task<bool> ShowQuestionMessageAsync(string msg, string cap, string yes = "Yes", string no = "No")
        {
            return await Application.Current.MainPage.DisplayAlert(cap, msg, yes, no);
        }


        /// <summary>
        /// Writes through the platform IGeneralUtils service only when Constants.IsDev is set;
        /// otherwise messages are dropped.
        /// </summary>
        public static void Log(string v)
        {
            if (Constants.IsDev)
                DependencyService.Get<IGeneralUtils>().Log(v);
        }

        public static bool IsConnected()
        {
            return Connectivity.NetworkAccess == NetworkAccess.Internet;
        }

        public static bool IsWifi()
        {
            // True when any active connection profile is WiFi, even if another profile is also
            // active.
            return Connectivity.ConnectionProfiles.ToList().Contains(ConnectionProfile.WiFi);

        }


        public static Dictionary<string, string> ErrorInfo()
        {
            
            return new Dictionary<string, string>()
                       {
                { "Region",RegionInfo.CurrentRegion.Name},
                { "RegionName",RegionInfo.CurrentRegion.DisplayName}};

        }


        public static Dictionary<string, string> CreateDict(string name, string val)
        {
            return new Dictionary<string, string>(){{name, val}};
        }

        /// <summary>
        /// Returns the same dictionary so calls can be chained. Dictionary.Add throws
        /// ArgumentException if the name is already present.
        /// </summary>
        public static Dictionary<string, string> AddProp(this Dictionary<string, string> dict, string name, string val)
        {

            dict.Add(name, val);


            return dict;
        }


        public async static Task TryReview(bool bypass = false)
        {
            if (!SettingsProvider.CollectReviews && !bypass) return;
            // The Rated marker is written before the question is asked, so the dialog appears at
            // most once, even if it is dismissed or the app stops midway.
            if ((await SecureStorage.GetAsync(Constants.SS.Rated.ToString())) == "true") return;

            await SecureStorage.SetAsync(Constants.SS.Rated.ToString(), "true");

            if (await Utilities.ShowQuestionMessageAsync(AppRes.v5Didyoulikethisapp, AppRes.v5Feedback, AppRes.v1Yes, AppRes.v1No))
            {
                Analytics.TrackEvent("Like");

                if (await Utilities.ShowQuestionMessageAsync(AppRes.v5Pleasetakeaminutetoratetheapp, AppRes.v5Thanksforyourfeedback, AppRes.v1Yes, AppRes.v1No))
                {
                    Analytics.TrackEvent("Like And Rate");

                    await Utilities.RateAppAsync();
                }
            }
            else
            {
                await Utilities.ShowMessageAsync(AppRes.v5Weareworkingtoimproveit, AppRes.v5Thanksforyourfeedback, AppRes.v1Ok);
                Analytics.TrackEvent("Didn't Like");
            }
        }

        internal static async Task RateAppAsync()
        {


            try
            {
                // Any platform other than Android gets the App Store link. Launch failures are
                // reported to Crashes and not rethrown.
                if (Device.RuntimePlatform == "Android")
                {
                    await Launcher.OpenAsync("https://play.google.com/store/apps/details?id=com.example.filetransfer");

                }
                else
                {
                    await Launcher.OpenAsync("https://itunes.apple.com/us/app/apple-store/idYOUR_APP_ID?mt=8");

                }
            }
            catch (Exception ex)
            {
                Crashes.TrackError(ex);
            }


        }
    }
}
