/*
 * Lets the user pick files or photos to send, applies the free-version limits and moves on.
 * OnEnter clears the shared list when the transfer type has changed since the last visit.
 * SelectFiles gets the picks from the file modal or from the platform photo service and trims them
 * when the app is not fully unlocked. It then replaces StaticVM.Files and updates the count label.
 * Next needs at least one file and routes to CatVM or to ShowRefNoVM.
 */
using AsyncAwaitBestPractices.MVVM;
using FileTransferApp.DepService;
using FileTransferApp.Helpers;
using FileTransferApp.Helpers.Utils;
using FileTransferApp.Models;
using FileTransferApp.Pages;
using FileTransferApp.Translation;
using FileTransferApp.ViewModels.Utils;
using FileTransferApp.Views;
using FileTransferApp.Views.ViewPages;
using Microsoft.AppCenter;
using Microsoft.AppCenter.Analytics;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.ViewModels.ViewPages
{

    public class ChooseFilesVM : IBaseVM
    {
        private ChooseFiles _view;
        /// <summary>
        /// Static, so it survives the new ChooseFilesVM created on each navigation here and can be
        /// compared on the next entry.
        /// </summary>
        private static FileType LastType = default;


        public View CreateView()
        {
            _view = new ChooseFiles(this);

            return _view;
        }

        public void OnEnter()
        {
            // For example, a user who picked photos, went back and chose Files finds the list
            // emptied.
            if (LastType != StaticVM.FileTransferType)
                StaticVM.Files.Clear();

            // The "555" placeholder in the resource text is replaced by the current file count.
            _view.lblFilesSelected.Text = AppRes.v1555FilesSelcted.Replace("555", StaticVM.Files.Count.ToString());
            // The upgrade panel is hidden once the app is fully unlocked.
            _view.gridUpgrade.IsVisible = !CVBilling.IsFullyUnlocked;
            LastType = StaticVM.FileTransferType;
        }

        public void OnLeave()
        {

        }
        public ICommand UnlockCMD => new Command(Unlock);
        private async void Unlock(object obj)
        {
            await _view.Navigation.PushModalAsync(new UnlockModal());
        }

        public ICommand PreviousCMD => new Command(Previous);

        private void Previous(object obj)
        {
            CVMainVM.Singleton.GotoVM(new HomeVM());
        }

        public ICommand NextCMD => new Command(Next);

        private async void Next(object obj)
        {
            if (!StaticVM.Files.Any())
            {
                await Utilities.ShowMessageAsync(AppRes.v1Pleaseselectfilestoproceed, AppRes.v10Filesselected, AppRes.v1Ok);
                return;
            }
            // The rating page is shown only while both settings flags are on and the review prompt
            // has not yet been recorded. CatVM.OnEnter records it, so later passes go straight to
            // ShowRefNoVM.
            if (SettingsProvider.ShowCat && SettingsProvider.UnlockedBySetting && !await CVBilling.CalledToReview2())
                CVMainVM.Singleton.GotoVM(new CatVM());
            else
                CVMainVM.Singleton.GotoVM(new ShowRefNoVM());
        }

        /// <summary>
        /// A new AsyncCommand is created on each read.
        /// </summary>
        public IAsyncCommand<Button> SelectFilesCMD => new AsyncCommand<Button>(SelectFiles);

        /// <summary>
        /// The picked set replaces StaticVM.Files rather than adding to it. Busy is reset in a
        /// finally block, also when picking throws.
        /// </summary>
        private async Task SelectFiles(object obj)
        {
            CVMainVM.Singleton.Busy = true;
            try
            {
                var service = DependencyService.Get<IFileService>(DependencyFetchTarget.GlobalInstance);
                Dictionary<string, string> data;
                List<FileVM> filesTemp;
                // Only the Files type uses the file-select modal. Every other type asks
                // IFileService for photos of that type.
                if (StaticVM.FileTransferType == FileType.Files)
                {
                    filesTemp = (await AndroidFileSelectModal.GetFilesAsync(CVMainVM.Singleton._Page.Navigation)).Select(x =>
                    {
                        return new FileVM
                        {
                            File = x,
                            Uploaded = false
                        };
                    }).ToList();
                }
                else
                    filesTemp = (await service.GetSelectedPhotos(StaticVM.FileTransferType)).Select(x =>
                    {
                        return new FileVM
                        {
                            File = x,
                            Uploaded = false
                        };
                    }).ToList();

                if (!CVBilling.IsFullyUnlocked)
                {
                    // Free-version size limit: any file whose Size exceeds 10000000 is excluded.
                    var overSizeFiles = filesTemp.Where(x => x.File.Size > 10000000).ToList();
                    // The 20-file cap counts only files within the size limit and keeps the first
                    // 20 in picked order. For example, 25 picks with 2 oversize leave 23, so 3 are
                    // extra, 5 are excluded and 20 remain.
                    var extraFiles = filesTemp.Where(x => !overSizeFiles.Contains(x)).ToList().Skip(20).ToList();
                    var excludedCount = overSizeFiles.Count + extraFiles.Count;
                    if (excludedCount > 0)
                    {
                        // Removal is by reference from filesTemp, and the message reports the
                        // combined count.
                        overSizeFiles.ForEach(x => filesTemp.Remove(x));
                        extraFiles.ForEach(x => filesTemp.Remove(x));
                        await Utilities.ShowMessageAsync(AppRes.v1555fileswereexcludedunlockfullversiontoliftalllimitations.Replace("555", excludedCount.ToString()), AppRes.v1FreeVersionLimitation, AppRes.v1Ok);
                    }
                }
                StaticVM.PickingFiles = false;
                StaticVM.Files = new System.Collections.ObjectModel.ObservableCollection<FileVM>(filesTemp);
                _view.lblFilesSelected.Text = AppRes.v1555FilesSelcted.Replace("555", StaticVM.Files.Count.ToString());
                data = new Dictionary<string, string>
                    {
                        {"Files No",StaticVM.Files.Count.ToString() },
                        {"Files No CategoryBy10",(StaticVM.Files.Count/10).ToString() }
                    };
                Analytics.TrackEvent("Select Files", data);
            }
            finally
            {
                CVMainVM.Singleton.Busy = false;
            }
        }
    }
}
