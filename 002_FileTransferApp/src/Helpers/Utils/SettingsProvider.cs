/*
 * Fetches remote settings whose IDs start with FTW_, picks this platform's entries and turns them
 * into static feature flags. Along the way it may prompt for an app upgrade and may grant the
 * unlimited unlock through secure storage, either by a random share or by region, before
 * refreshing CVBilling's state. Listeners learn the flags are ready through the SettingsLoaded
 * message. On an exception the error is reported and the whole refresh is retried one second
 * later.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using CVData.Client;
using CVData.Contracts.Models;
using FileTransferApp.Helpers.Extensions;
using FileTransferApp.Translation;
using FileTransferApp.ViewModels;
using Microsoft.AppCenter.Analytics;
using Microsoft.AppCenter.Crashes;
using Newtonsoft.Json;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace FileTransferApp.Helpers.Utils
{
    public static class SettingsProvider
    {

        public static bool CollectReviews { get; set; }
        public static bool ShowCat { get; set; }

        public static bool ShowAds { get; private set; }

        public static bool ExtensiveErrorLog { get; set; }

        public static bool UnlockedBySetting { get; private set; }
        public static bool UseFAN { get; set; }

        /// <summary>
        /// Seeded from the current tick count and used only for the free-unlock roll.
        /// </summary>
        static Random RND = new Random((int)System.DateTime.Now.Ticks);

        async public static void RefreshSettings()
        {


            try
            {

                var xlst = await CVDataClient.GetSettingsStartingWith("FTW_");
                // Retries once a second until the client returns a list, so a null result never
                // ends the method.
                while (xlst == null)
                {
                    System.Threading.Thread.Sleep(1000);
                    xlst = await CVDataClient.GetSettingsStartingWith("FTW_");

                }

                if (xlst != null)
                {

                    // Reset on each refresh; either of the two unlock rules below can set it back
                    // to true.
                    UnlockedBySetting = false;


                    var unlockByUpgradeAsk = xlst.FirstOrDefault(x => x.SettingID == Constants.Settings.FTW_XXX_AskToUpgrade.AsSetting());

                    if (unlockByUpgradeAsk != null)
                    {
                        try
                        {
                            // Versions are compared as numbers with the dots removed. For example,
                            // "2.1.0" becomes 210 and "2.0.5" becomes 205, so the prompt shows.
                            // Any parse failure skips the prompt without notice.
                            var version = int.Parse(unlockByUpgradeAsk.Value.Replace(".", ""));
                            var currentV = int.Parse(VersionTracking.CurrentVersion.Replace(".", ""));

                            if (version > currentV)
                            {
                                await Utilities.ShowMessageAsync(AppRes.v1Pleaseupgradetolatestversion, AppRes.v1Anewerversionisavailable, AppRes.v1Ok);
                            }
                        }
                        catch
                        {
                        }
                    }


                    var shareP = xlst.FirstOrDefault(x => x.SettingID == Constants.Settings.FTW_XXX_FreePercent.AsSetting())?.Value.AsInteger() ?? 0;
                    // A missing or non-numeric percent counts as 0. Next(100) yields 0–99, so a
                    // value of 25 unlocks about one refresh in four, and 100 or more always
                    // unlocks.
                    if (RND.Next(100) < shareP)
                    {
                        await SecureStorage.SetAsync("SSFTW" + Constants.ProductID.unlockunlimited, "true");

                        UnlockedBySetting = true;
                    }

                    var paidCountries = xlst.FirstOrDefault(x => x.SettingID == Constants.Settings.FTW_XXX_PaidCountries.AsSetting())?.Value;

                    // A missing setting changes nothing. Otherwise any region whose RegionInfo
                    // name is not an exact entry in the comma list is unlocked. An empty value
                    // splits into one empty entry, so every region is unlocked.
                    if (paidCountries != null && !paidCountries.Split(',').Contains(RegionInfo.CurrentRegion.Name))
                    {
                        //unlock for free!
                        await SecureStorage.SetAsync("SSFTW" + Constants.ProductID.unlockunlimited, "true");
                        UnlockedBySetting = true;

                    }

                    // Each flag is true only when the value is present and equals "true", ignoring
                    // case. An absent setting or a null value turns it off.
                    if (xlst.FirstOrDefault(x => x.SettingID == Constants.Settings.FTW_XXX_CollectReviews.AsSetting())?.Value?.ToLower() == "true")
                        CollectReviews = true;
                    else
                        CollectReviews = false;

                    if (xlst.FirstOrDefault(x => x.SettingID == Constants.Settings.FTW_XXX_ShowCat.AsSetting())?.Value?.ToLower() == "true")
                        ShowCat = true;
                    else
                        ShowCat = false;

                    if (xlst.FirstOrDefault(x => x.SettingID == Constants.Settings.FTW_XXX_ShowAds.AsSetting())?.Value?.ToLower() == "true")
                        ShowAds = true;
                    else
                        ShowAds = false;


                    if (xlst.FirstOrDefault(x => x.SettingID == Constants.Settings.FTW_XXX_UseFAN.AsSetting())?.Value?.ToLower() == "true")
                        UseFAN = true;
                    else
                        UseFAN = false;

                    // don't go wild

                    CollectReviews = CollectReviews && UnlockedBySetting;
                    // CollectReviews and ShowCat stay on only when this refresh unlocked the app
                    // by setting.
                    ShowCat = ShowCat && UnlockedBySetting;


                    //Checking Extensive error log ##
                    ExtensiveErrorLog = xlst.FirstOrDefault(x => x.SettingID == Constants.Settings.FTW_XXX_ExtensiveErrorLog.AsSetting())?.Value?.ToLower() == "true";

                    Dictionary<string, string> props = new Dictionary<string, string>();
                    props.Add("Unlocked", UnlockedBySetting.ToString());
                    props.Add("CollectReviews", CollectReviews.ToString());


                    // UnlockedBySetting is true only after the key has been written, so
                    // UpdateState then reads "true" from storage.
                    if (UnlockedBySetting)
                    {
                        await CVBilling.UpdateState();
                    }


                    Analytics.TrackEvent("Settings applied", props);



                    // Sent with a new BaseVM as the sender. Subscribers to this message name run
                    // only after all the flags above are set.
                    MessagingCenter.Send(new BaseVM(), Constants.MSGS.SettingsLoaded.ToString());


                }

            }
            catch (Exception ex)
            {
                Crashes.TrackError(ex, Utilities.ErrorInfo());

                // Schedules a single retry after one second; returning false stops the timer. The
                // new call repeats the full fetch and can schedule its own retry.
                Device.StartTimer(TimeSpan.FromSeconds(1), () =>
                {
                    RefreshSettings();

                    return false; // True = Repeat again, False = Stop the timer
                });
            }
        }
    }


}
