/*
 * Shows progress while the job in StaticVM.CurrentJob is received through AmazonS3Utils. OnEnter
 * wires StaticVM.OnUpdate to the file counter, starts the receive, and runs a one-second timer
 * that refreshes bytes, progress and elapsed time. It also subscribes to the ReceiveFinished
 * message. The finish handler and Cancel both call CleanUp before leaving, and OnLeave drops the
 * subscription.
 */
using System;
using System.Windows.Input;
using Xamarin.Forms;
using FileTransferApp.DepService;
using FileTransferApp.Helpers.Utils;
using FileTransferApp.Models;
using Humanizer;
using FileTransferApp.Translation;
using CVData.Contracts.Models.S3;
using CVData.Contracts.Models;
using FileTransferApp.Helpers;
using Microsoft.AppCenter.Analytics;

namespace FileTransferApp.ViewModels.ViewPages
{
    public class ReceiveFilesVM : IBaseVM
    {
        Views.ViewPages.ReceiveFiles _view;
        public View CreateView()
        {
            _view = new Views.ViewPages.ReceiveFiles(this);
            return _view;
        }

        public void OnEnter()
        {
            // Set before ReceiveJob so the callback is in place when the transfer begins; the
            // label change is posted to the main thread.
            StaticVM.OnUpdate = () =>
            {
                Device.BeginInvokeOnMainThread(() =>
                {
                    _view.lblFilesNo.Text = StaticVM.NoOfFilesReceived.ToString();

                });
            };
            // If the receive cannot start, no timer or subscription is set up.
            if (!AmazonS3Utils.ReceiveJob())
            {
                Analytics.TrackEvent("Receive Failed");
                return;
            }

            // secs is shared by the timer and the finish handler, which reports it as the total
            // time.
            var secs = 0;
            Device.StartTimer(System.TimeSpan.FromSeconds(1), () =>
            {
                secs++;
                // The timer keeps running while fewer files have been received than
                // AmazonS3Utils.RemainingFiles, and it stops by returning false once that count is
                // reached.
                if (StaticVM.NoOfFilesReceived < AmazonS3Utils.RemainingFiles)
                {
                    // Byte counts are formatted in megabytes, e.g. 1572864 processed of 3145728
                    // shows "1.50 MB/3.00 MB". The ratio below is skipped while the total is 0, to
                    // avoid dividing by zero.
                    _view.lblBytes.Text = AmazonS3Utils.TotalBytesProcessed.Bytes().Humanize("0.00 MB") + "/" + AmazonS3Utils.TotalBytesToProcess.Bytes().Humanize("0.00 MB");
                    if (AmazonS3Utils.TotalBytesToProcess > 0)
                        _view.Progress.Progress = (double)AmazonS3Utils.TotalBytesProcessed / AmazonS3Utils.TotalBytesToProcess;
                    try
                    {
                        // Precision 1 keeps only the largest unit, so 125 seconds shows as "2
                        // minutes".
                        _view.lblTimeElapsed.Text = secs.Seconds().Humanize(1);
                    }
                    catch
                    {
                    }
                    return true;
                }

                return false;
            });
            // The subscription is tied to this instance; OnLeave removes it.
            MessagingCenter.Subscribe<S3JobData>(this, Constants.MSGS.ReceiveFinished.ToString(), async (sender) =>
            {
                DependencyService.Get<IFileService>().CleanUpTempFiles();
                Device.BeginInvokeOnMainThread(() =>
                {
                    var vm = new ActionMessageVM()
                    {
                        Icon = "resource://FileTransferApp.GFX.finish.svg"
                    };
                    vm.NextViewVM = new HomeVM();
                    Utilities.Log(Newtonsoft.Json.JsonConvert.SerializeObject(StaticVM.CurrentJob));
                    // The file count is read before CleanUp nulls CurrentJob; without a job it
                    // falls back to StaticVM.Files.
                    var fileCount = StaticVM.CurrentJob?.Files.Count ?? StaticVM.Files.Count;
                    vm.TitleText = AppRes.v1Successfullyreceived555files.Replace("555", fileCount.ToString());
                    try
                    {
                        vm.MessageText = $"{AppRes.v1TotalTime} {secs.Seconds().Humanize(1)}\r\n\r\n{AppRes.v1PressNexttocontinue}";
                    }
                    catch { }
                    StaticVM.AskToRate = true;
                    vm.NextCondition = () =>
                    {
                        return true;
                    };
                    CleanUp();
                    CVMainVM.Singleton.GotoVM(vm);
                    if (!CVBilling.IsFullyUnlocked && SettingsProvider.ShowAds)
                        DependencyService.Get<DepService.IAdsService>().ServerInterstitial(SettingsProvider.UseFAN);


                });
            });
        }
        /// <summary>
        /// Detaches the update callback, clears the current job and halts the transfer, so a later
        /// screen does not see this job or its callback.
        /// </summary>
        void CleanUp()
        {
            StaticVM.OnUpdate = null;
            StaticVM.CurrentJob = null;
            AmazonS3Utils.Halt();
        }


        public void OnLeave()
        {
            MessagingCenter.Unsubscribe<S3JobData>(this, Constants.MSGS.ReceiveFinished.ToString());
        }



        public ICommand CancelCMD { get => new Command(Cancel); }

        async void Cancel(object obj)
        {
            if (await Utilities.ShowQuestionMessageAsync(AppRes.v1TransferwillbeCanceled, AppRes.v1Areyousure, AppRes.v1Yes, AppRes.v1No))
            {
                CleanUp();
                CVMainVM.Singleton.GotoVM(new HomeVM());
            }
        }
    }
}
