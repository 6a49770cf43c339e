/*
 * Runs the upload of the current job and shows its progress. OnEnter records the start time, hooks
 * StaticVM.OnUpdate to refresh the uploaded-file count, starts a one-second timer showing bytes,
 * progress and elapsed time from AmazonS3Utils, subscribes to UploadFinished, and only then starts
 * the upload. A finished message cleans temp files and shows a summary that leads home; cancelling
 * asks first, then halts the upload and goes home. Both ways end in CleanUp, which clears the
 * shared job.
 */
using System;
using System.Linq;
using System.Windows.Input;
using FileTransferApp.Helpers;
using FileTransferApp.Helpers.Utils;
using FileTransferApp.Translation;
using FileTransferApp.Views.ViewPages;
using Humanizer;
using Xamarin.Forms;
using FileTransferApp.DepService;

namespace FileTransferApp.ViewModels.ViewPages
{
    public class UploadFilesVM : IBaseVM
    {
        private UploadFiles _view;
        /// <summary>
        /// Set in OnEnter; the progress timer and the summary both measure elapsed time from it.
        /// </summary>
        private DateTime startTime;
        public View CreateView()
        {
            _view = new UploadFiles(this);
            return _view;
        }

        public void OnEnter()
        {
            startTime = DateTime.Now;
            StaticVM.OnUpdate = () =>
            {
                // Updates arriving after CleanUp has cleared the job are ignored.
                if (StaticVM.CurrentJob == null)
                    return;
                Device.BeginInvokeOnMainThread(() =>
                {
                    _view.lblFilesNo.Text = StaticVM.NoOfFilesUploaded + "";
                });
            };

            // The timer stops by returning false once every file is counted as uploaded, or once
            // the job is cleared.
            Device.StartTimer(System.TimeSpan.FromSeconds(1), () =>
            {
                var t = System.DateTime.Now.Subtract(startTime);
                if (StaticVM.CurrentJob != null && StaticVM.NoOfFilesUploaded < StaticVM.Files.Count)
                {
                    // Both byte counts are formatted in megabytes with one decimal place.
                    _view.lblBytes.Text= AmazonS3Utils.TotalBytesProcessed.Bytes().Humanize("0.0MB") + "/" + AmazonS3Utils.TotalBytesToProcess.Bytes().Humanize("0.0MB");
                    // The division is skipped while the total is still 0; 2 MB done of 8 MB gives
                    // a progress of 0.25.
                    if(AmazonS3Utils.TotalBytesToProcess>0)
                         _view.Progress.Progress = (double)AmazonS3Utils.TotalBytesProcessed / AmazonS3Utils.TotalBytesToProcess;
                    // Any exception from formatting the elapsed time is ignored, leaving the
                    // previous text shown.
                    try
                    {
                        _view.lblTimeElapsed.Text = t.TotalSeconds.Seconds().Humanize(maxUnit: Humanizer.Localisation.TimeUnit.Week, minUnit: Humanizer.Localisation.TimeUnit.Millisecond);
                    }
                    catch
                    {
                        
                    }
                    return true;
                }
                return false;
            });

            // Temp files are removed before the summary screen is shown. OnLeave removes the subscription.
            MessagingCenter.Subscribe<CVData.Contracts.Models.S3.S3JobData>(this, Constants.MSGS.UploadFinished.ToString(), async (sender) =>
            {
                DependencyService.Get<IFileService>().CleanUpTempFiles();
                Device.BeginInvokeOnMainThread(ShowUploadFinished);
            });

            // Started last so the update hook, timer and finish subscription are all in place
            // before progress or a finish message can arrive.
            AmazonS3Utils.UploadJob();
        }

        /// <summary>
        /// Clearing CurrentJob also makes the progress timer return false on its next tick. On iOS
        /// the selected files list is emptied too.
        /// </summary>
        private void CleanUp()
        {
            StaticVM.OnUpdate = null;
            StaticVM.CurrentJob = null;
            AmazonS3Utils.Halt();
            if (Device.RuntimePlatform == Device.iOS)
                StaticVM.Files.Clear();
        }

        public void OnLeave()
        {
            MessagingCenter.Unsubscribe<CVData.Contracts.Models.S3.S3JobData>(this, Constants.MSGS.UploadFinished.ToString());
        }

        public ICommand CancelCMD => new Command(Cancel);
        private async void Cancel(object obj)
        {
            if (await Utilities.ShowQuestionMessageAsync(AppRes.v1TransferwillbeCanceled, AppRes.v1Areyousure, AppRes.v1Yes, AppRes.v1No))
            {
                CleanUp();
                CVMainVM.Singleton.GotoVM(new HomeVM());
            }
        }

        void ShowUploadFinished()
        {
            var t = System.DateTime.Now.Subtract(startTime);
            var vm = new ActionMessageVM() { Icon = "resource://FileTransferApp.GFX.finish.svg"};
            vm.NextViewVM = new HomeVM();
            // Counts come from the job when one is set, otherwise from the selected files; a file
            // with a null Size adds nothing to the byte total.
            var fileCount = StaticVM.CurrentJob?.Files.Count ?? StaticVM.Files.Count;
            var totalbytes= StaticVM.CurrentJob?.Files.Select(x => x.Size).Sum() ?? 0;
            // The "555" placeholder in the title becomes the file count, so 3 files put "3" in its
            // place.
            vm.TitleText = AppRes.v1Sending555filesfinished.Replace("555", fileCount.ToString());
            
            try
            {
                vm.MessageText = AppRes.v1TotalTime + " " + t.TotalSeconds.Seconds().Humanize(maxUnit: Humanizer.Localisation.TimeUnit.Week, minUnit: Humanizer.Localisation.TimeUnit.Millisecond) + "\r\n"
                    + AppRes.v1TotalSize + " " + totalbytes.Bytes().Humanize("0.0MB") + "\r\n" + AppRes.v1PressNexttocontinue;
            }
            catch { }
            vm.NextCondition = () => true;
            // CleanUp runs only after the counts above are read, because it sets CurrentJob to
            // null.
            CleanUp();
            CVMainVM.Singleton.GotoVM(vm);
            if (!CVBilling.IsFullyUnlocked && SettingsProvider.ShowAds)
                DependencyService.Get<IAdsService>().ServerInterstitial(SettingsProvider.UseFAN);
        }

    }
}
