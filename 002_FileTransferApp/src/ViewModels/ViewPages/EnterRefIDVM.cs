/*
 * Drives the screen where the user types a reference code to receive a transfer. Receive first
 * asks CVDataClient for a job with that code. If no job matches, the same trimmed code is tried as
 * a contacts transfer, and any contacts returned are saved on the device. A matching job is passed
 * on through StaticVM.CurrentJob before navigating to ReceiveFilesVM. CVMainVM.Singleton.Busy is
 * raised at the start of Receive and cleared on every exit path before any message or navigation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using Xamarin.Forms;
using CVData.Contracts.Models.S3;
using FileTransferApp.Helpers;
using FileTransferApp.Helpers.Utils;
using FileTransferApp.Translation;
using Microsoft.AppCenter.Crashes;
using Microsoft.AppCenter.Analytics;

namespace FileTransferApp.ViewModels.ViewPages
{
    public class EnterRefIDVM : IBaseVM
    {
        Views.ViewPages.EnterRefID _view;

        public View CreateView()
        {
            _view = new Views.ViewPages.EnterRefID(this);
            return _view;
        }
        public void OnEnter()
        {
            // On Android only, the code entry's background is made transparent each time the
            // screen is entered.
            if (Device.RuntimePlatform == "Android")
                _view.txtRefID.BackgroundColor = Color.Transparent;
        }
        public void OnLeave()
        {

        }
        public ICommand PreviousCMD { get => new Command(Previous); }
        void Previous(object obj)
        {
            // The timer callback returns false, so it runs once, 30 seconds after the tap.
            Device.StartTimer(System.TimeSpan.FromSeconds(30), () =>
            {
                if (!CVBilling.IsFullyUnlocked && SettingsProvider.ShowAds)
                    DependencyService.Get<DepService.IAdsService>().ServerInterstitial(SettingsProvider.UseFAN);
                return false;
            });

            // Navigation back to Home does not wait for the timer.
            CVMainVM.Singleton.GotoVM(new HomeVM());
        }
        public ICommand ReceiveCMD { get => new Command(Receive); }
        async void Receive(object obj)
        {
            CVMainVM.Singleton.Busy = true;
            var s = DependencyService.Get<DepService.IFileService>();
            S3JobData job = null;
            if (!string.IsNullOrEmpty(_view.txtRefID.Text))
            {
                // The last argument tags the platform, for example "Android", or "Dev-Android"
                // when Constants.IsDev is set.
                job = await CVDataClient.ReceiveJobBinary(_view.txtRefID.Text, s.GetPushToken(), (Constants.IsDev ? "Dev-" : "") + Device.RuntimePlatform);

                // A job only counts when its JobRefID equals the trimmed code; a null or different
                // job sends the code down the contacts path instead.
                if (job == null || job.JobRefID != _view.txtRefID.Text.Trim())
                {
                    var contacts = await CVDataClient.ReceiveBinary(_view.txtRefID.Text.Trim());
                    if (contacts != null)
                    {
                        try
                        {
                            DependencyService.Get<DepService.IContactService>().SaveContacts(contacts.Select(x => x.Contact).ToList());
                            await Application.Current.MainPage.DisplayAlert(AppRes.v4ContactsReceived, AppRes.v4Received0contacts.Replace("0", $"{contacts.Count}"), AppRes.v1Ok);
                            var props = new System.Collections.Generic.Dictionary<string, string>();
                            props.Add("ContactsNo", contacts.Count.ToString());
                            // Integer division buckets the count, so 37 contacts are logged as
                            // category "3" and 9 as "0".
                            props.Add("ContactsCategoryBy10", (contacts.Count / 10).ToString());
                            Analytics.TrackEvent("Received contacts", props);
                            CVMainVM.Singleton.Busy = false;
                            await Utilities.TryReview(true);
                            return;
                        }
                        catch (Exception ex)
                        {
                            // If saving fails, the user is told so.
                            Crashes.TrackError(ex, Utilities.AddProp(Utilities.ErrorInfo(), "contactsCount", contacts.Count.ToString()));
                            CVMainVM.Singleton.Busy = false;
                            await Utilities.ShowMessageAsync("The received contacts could not be saved", "Error", AppRes.v1Ok);
                            return;
                        }
                    }
                }
            }
            // Reached with no accepted job when the text is empty, or when neither a matching job
            // nor any contacts came back.
            if (job == null || job.JobRefID != _view.txtRefID.Text.Trim())
            {
                CVMainVM.Singleton.Busy = false;
                await Utilities.ShowMessageAsync(AppRes.v1InvalidCode, AppRes.v1Pleasetryagain, AppRes.v1Ok);
            }
            else
            {
                // StaticVM.CurrentJob is how ReceiveFilesVM gets the job, so it is set before
                // navigating there.
                StaticVM.CurrentJob = job;
                CVMainVM.Singleton.Busy = false;
                CVMainVM.Singleton.GotoVM(new ReceiveFilesVM());
            }
        }
    }
}
