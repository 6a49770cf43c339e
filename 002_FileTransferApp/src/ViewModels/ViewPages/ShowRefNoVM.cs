/*
 * Shows the reference the server returns for the current transfer. On entering, the files path
 * builds an upload job from the selected files, registers it through CVDataClient, shows its
 * JobRefID and waits for a StartUpload message to move on to the upload screen. The contacts path
 * zips the selected contacts as JSON, uploads them at once, shows the returned string and runs a
 * repeating ad timer. Both paths work from the shared StaticVM state, and OnLeave undoes what
 * OnEnter set up.
 */
using System.IO;
using System.Linq;
using System.Windows.Input;
using CVData.Contracts.Models.S3;
using FileTransferApp.Helpers;
using FileTransferApp.Helpers.Utils;
using FileTransferApp.Models;
using FileTransferApp.Views.ViewPages;
using Microsoft.AppCenter.Analytics;
using Newtonsoft.Json;
using Xamarin.Essentials;
using Xamarin.Forms;
using FileTransferApp.DepService;
using FileTransferApp.Helpers.Extensions;

namespace FileTransferApp.ViewModels.ViewPages
{
    public class ShowRefNoVM : IBaseVM
    {
        private ShowRefNo _view;
        /// <summary>
        /// Set by OnLeave; the contacts timer checks it on each tick to stop itself.
        /// </summary>
        private bool _left;

        public View CreateView()
        {
            _view = new ShowRefNo(this);
            return _view;
        }

        public async void OnEnter()
        {
            if (StaticVM.TransferType == TransferType.Files)
            {
                if (StaticVM.FileTransferType == FileType.Videos) _view.lblRefNo.TextColor = Color.White;
                var fs = DependencyService.Get<IFileService>();
                // The job folder name is the GetDTTM text of the current time followed by a GUID
                // with its dashes removed, so two jobs started in the same moment still get
                // distinct folders.
                var folder = System.DateTime.Now.GetDTTM() + System.Guid.NewGuid().ToString().Replace("-","");
                // Each file keeps its device path for reading and gets its server path under the
                // job folder; a file whose name an earlier file has gets its position added, as in
                // "a-2.jpg".
                var files = StaticVM.Files.Select((x, i) => new S3JobFileData()
                {
                    DeviceFullPath = x.File.Path,
                    ServerFulldPath = folder + "/" + (StaticVM.Files.Take(i).Any(y => Path.GetFileName(y.File.Path) == Path.GetFileName(x.File.Path))
                        ? Path.GetFileNameWithoutExtension(x.File.Path) + "-" + i + Path.GetExtension(x.File.Path) : Path.GetFileName(x.File.Path)),
                    Done = false,
                    Size = x.File.Size,
                    UID = System.Guid.NewGuid().ToString()
                }).ToList();
                // TotalSize counts a file with no Size as 0, so sizes 5, null and 3 give 8. Meta
                // records the unlock state and the review setting as text.
                var job = new S3JobData()
                {
                    CreationTime = System.DateTime.Now,
                    TotalSize = files.Select(x=> x.Size ?? 0).Sum(),
                    SenderPushToken = fs.GetPushToken(),
                    SenderDeviceType = (Constants.IsDev ? "Dev-" : "")+ Device.RuntimePlatform + "-FT",
                    Folder = folder,
                    Files = files,
                    FileType = (int?)StaticVM.FileTransferType,
                    Finished = 0,
                    FilesNumber = files.Count,
                    Meta = "Unlocked All: " + CVBilling.unlockunlimitedAll.AsYesNoUnknown() + "  Collect Reviews: " + SettingsProvider.CollectReviews.ToString()
                };
                // A null result is retried once with the same job; a second null shows an error
                // and ends OnEnter, leaving this screen without a reference or subscription.
                StaticVM.CurrentJob = await CVDataClient.InserBinaryS3JobAsync(job);
                if (StaticVM.CurrentJob == null) StaticVM.CurrentJob = await CVDataClient.InserBinaryS3JobAsync(job);

                Utilities.Log("InserBinaryS3JobAsync returned "+JsonConvert.SerializeObject( StaticVM.CurrentJob));

                if (StaticVM.CurrentJob == null)
                {
                    await Utilities.ShowMessageAsync("Failed to get Ref ID", "Error");
                    return;
                }
                // The locally built list replaces whatever Files the returned job holds, so the
                // upload works from the DeviceFullPath values built above.
                StaticVM.CurrentJob.Files = files;
                _view.lblRefNo.Text = StaticVM.CurrentJob.JobRefID;
                // The navigation is posted to the main thread so the screen change happens on the
                // UI thread whatever thread sends the message.
                MessagingCenter.Subscribe<BaseVM>(this, Constants.MSGS.StartUpload.ToString(), sender =>
                {
                    Device.BeginInvokeOnMainThread(() => { CVMainVM.Singleton.GotoVM(new UploadFilesVM()); });
                });
            }
            else
            if(StaticVM.TransferType == TransferType.Contacts)
            {
                // Only contacts marked Selected are sent. The JSON is zipped and uploaded as a
                // single file named Contacts.Json, and the string the call returns is shown as the
                // reference.
                var json = JsonConvert.SerializeObject(StaticVM.ContactsList.Where(x => x.Selected).ToList());
                _view.lblRefNo.Text = await CVDataClient.InsertBinaryFileAsync(new CVData.Contracts.Models.BinaryFiletransferData()
                {
                    File = Zipper.Zip(json),
                    FileName = "Contacts.Json",
                    TimeAdded = System.DateTime.Now
                });
                Analytics.TrackEvent("Sending Contacts");
                // Repeats every 30 seconds while this screen shows; leaving it stops the timer.
                Device.StartTimer(System.TimeSpan.FromSeconds(30),()=> {
                    if (_left) return false;
                    // A tick shows an interstitial ad only when the app is not fully unlocked and
                    // the settings allow ads.
                    if (!CVBilling.IsFullyUnlocked && SettingsProvider.ShowAds)
                        DependencyService.Get<IAdsService>().ServerInterstitial(SettingsProvider.UseFAN);
                    return true;
                });
            }
            // Reached after the contacts upload and after a successful files job; the early return
            // on a failed job skips it.
            StaticVM.AskToRate = true;
        }

        /// <summary>
        /// Only the files path subscribed, so only it unsubscribes. The contacts path's timer stops.
        /// </summary>
        public void OnLeave()
        {
            _left = true;
            if (StaticVM.TransferType == TransferType.Files)
            {
                MessagingCenter.Unsubscribe<BaseVM>(this, Constants.MSGS.StartUpload.ToString());
            }
        }

        public ICommand PreviousCMD => new Command(Previous);
        /// <summary>
        /// Goes back to the picker matching the transfer type; any other type stays on this screen.
        /// </summary>
        private void Previous(object obj)
        {
            if (StaticVM.TransferType == TransferType.Files)
                CVMainVM.Singleton.GotoVM(new ChooseFilesVM());
            else
            if (StaticVM.TransferType == TransferType.Contacts)
                CVMainVM.Singleton.GotoVM(new PickContactsVM());
        }

        public ICommand PrivacyPolicyCMD => new Command(PrivacyPolicy);
        private async void PrivacyPolicy(object obj)
        {
            await Launcher.OpenAsync(new System.Uri("http://www.apps.example/w1/index.php/file-transfer-wizard-privacy-policy/"));
        }
    }
}
