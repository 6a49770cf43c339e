/*
 * Home screen view-model: it adapts the layout per platform, gates entry on storage and contacts
 * permissions, and routes each menu tap to the next view-model through CVMainVM.Singleton.GotoVM.
 * Every send or receive tap first writes theme colors into StaticVM, then calls CheckConnection,
 * which either returns true or navigates to a blocking ActionMessageVM and returns false.
 * Permission and connection screens name a new HomeVM as their next view-model, so passing them
 * re-enters Home and repeats its checks. Sending contacts also requires CVBilling.IsFullyUnlocked;
 * otherwise the unlock modal opens.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using Xamarin.Forms;
using FileTransferApp.Views.ViewPages;
using FileTransferApp.Pages;
using FileTransferApp.DepService;
using System.Linq;
using Humanizer;
using AsyncAwaitBestPractices.MVVM;
using Plugin.InAppBilling;
using Microsoft.AppCenter.Analytics;
using FileTransferApp.Helpers;
using FileTransferApp.Translation;
using FileTransferApp.Helpers.Utils;

namespace FileTransferApp.ViewModels.ViewPages
{
    public class HomeVM : IBaseVM
    {
        Home _view;
        public View CreateView()
        {
            _view = new Home(this);
            return _view;
        }

        public void OnEnter()
        {
            Analytics.TrackEvent("Entering Home...");
            // step numbers the breadcrumb events "Home at 0" through "Home at 5", so App Center
            // analytics show how far OnEnter got.
            int step = 0;
            Analytics.TrackEvent($"Home at {step++}");
            if (Device.RuntimePlatform == Device.iOS)
            {


                // iOS has no Files button: it is removed from the menu grid, Videos and Photos
                // move up to row 1, Contacts moves to row 2, Receive drops to one column, and the
                // title is shown with a 52-unit first row.
                _view.gridMainMenu.Children.Remove(_view.btnFiles);

                Grid.SetRow(_view.btnVideos, 1);
                Grid.SetRow(_view.btnPhotos, 1);
                Grid.SetRow(_view.btnContacts, 2);
                Grid.SetColumnSpan(_view.btnReceive, 1);
                _view.lblTitle.IsVisible = true;
                _view.row1.Height = new GridLength(52);
            }
            Analytics.TrackEvent($"Home at {step++}");
            var fileServ = DependencyService.Get<IFileService>();
            Analytics.TrackEvent($"Home at {step++}");
            // The permission screen is shown unless the file service reports both Granted and
            // Limited as true.
            if (!fileServ.CheckPermissions(CVData.Contracts.Enums.PermissionStatus.Granted) || !fileServ.CheckPermissions(CVData.Contracts.Enums.PermissionStatus.Limited))
            {
                // AutoNextCode carries the Android storage request code to the message screen.
                // BackViewVM null leaves it with no back target, and NextViewVM is a fresh Home so
                // the checks run again after Next.
                var vm = new ActionMessageVM()
                {
                    Icon = "resource://FileTransferApp.GFX.key.svg",
                    AutoNextCode = Constants.ANDROID_PERM_STORAGE_REQCODE
                };
                vm.BackViewVM = null;
                vm.NextViewVM = new HomeVM();
                vm.TitleText = AppRes.v1Permissions;
                vm.MessageText = AppRes.v1Pleaseallowthisapptoaccessyourfilesaccessisneededtostartthet;
                vm.MessageAction = () =>
                {
                    DependencyService.Get<DepService.IFileService>().GetPhotosPermission();
                };
                // Next only proceeds once both permission checks pass, the same test as the entry
                // condition above.
                vm.NextCondition = () =>
                {
                    var service = DependencyService.Get<DepService.IFileService>();
                    return service.CheckPermissions(CVData.Contracts.Enums.PermissionStatus.Granted) && service.CheckPermissions(CVData.Contracts.Enums.PermissionStatus.Limited);
                };
                StaticVM.LightColor = Color.FromHex("ed7fed");
                StaticVM.DarkColor = Color.DarkMagenta;
                StaticVM.HCColor = Color.White;
                CVMainVM.Singleton.GotoVM(vm);
            }
            Analytics.TrackEvent($"Home at {step++}");
            var cs = DependencyService.Get<DepService.IContactService>();
            Analytics.TrackEvent($"Home at {step++}");
            // Contacts use the same gate as storage, with the contacts service and the Android
            // contacts request code.
            if (!cs.CheckPermissions(CVData.Contracts.Enums.PermissionStatus.Granted) || !cs.CheckPermissions(CVData.Contracts.Enums.PermissionStatus.Limited))
            {
                var vm = new ActionMessageVM()
                {
                    Icon = "resource://FileTransferApp.GFX.key.svg",
                    AutoNextCode = Constants.ANDROID_PERM_CONTACTS_REQCODE
                };
                vm.BackViewVM = null;
                vm.NextViewVM = new HomeVM();
                vm.TitleText = AppRes.v4ContactsPermission;
                vm.MessageText = AppRes.v4Pleaseallowthisapptoaccessyour;
                vm.MessageAction = () =>
                {
                    DependencyService.Get<DepService.IContactService>().GetContactsPermission();
                };
                vm.NextCondition = () =>
                {
                    var contactService = DependencyService.Get<DepService.IContactService>();

                    return contactService.CheckPermissions(CVData.Contracts.Enums.PermissionStatus.Granted) && contactService.CheckPermissions(CVData.Contracts.Enums.PermissionStatus.Limited);
                };
                StaticVM.LightColor = Color.FromHex("ed7fed");
                StaticVM.DarkColor = Color.DarkMagenta;
                StaticVM.HCColor = Color.White;
                CVMainVM.Singleton.GotoVM(vm);
            }
            Analytics.TrackEvent($"Home at {step++}");
            Utilities.Log("Done entering Home...");

            // Unlocked users lose the unlock panel and get the help button instead.
            if (CVBilling.IsFullyUnlocked)
            {
                _view.gridUnlocked.IsVisible = false;
                _view.btnHelp.IsVisible = true;
            }
            // ReceiveFilesVM sets AskToRate to true when a receive finishes. TryReview is not
            // awaited, and its flag is true only when StaticVM.Contacts holds any entry.
            if (StaticVM.AskToRate)
                Utilities.TryReview(StaticVM.Contacts?.Any() ?? false);
            Analytics.TrackEvent("Done entering Home...");

        }

        public void OnLeave()
        {
            Console.WriteLine("Leaving Home..");
        }

        #region Commands

        /// <summary>
        /// Each getter returns a new Command wrapping the handler.
        /// </summary>
        public ICommand SendPhotosTappedCMD { get => new Command(SendPhotosTapped); }

        public ICommand SendVideosTappedCMD { get => new Command(SendVideosTapped); }
        public ICommand SendFilesTappedCMD { get => new Command(SendFilesTapped); }
        public ICommand SendContactsTappedCMD { get => new Command(SendContactsTapped); }

        public ICommand ReceiveTappedCMD { get => new Command(ReceiveTapped); }

        public ICommand UnlockTappedCMD { get => new Command(UnlockTapped); }

        public ICommand ContactTappedCMD { get => new Command(ContactTapped); }
        public ICommand RateTappedCMD { get => new Command(RateTapped); }

        async void RateTapped(object obj)
        {

            await Utilities.RateAppAsync();
        }
        void ContactTapped(object obj)
        {
            StaticVM.LightColor = Color.LightBlue;
            StaticVM.DarkColor = Color.DarkBlue;
            StaticVM.HCColor = Color.White;
            _view.Navigation.PushModalAsync(new HelpModal());
        }

        /// <summary>
        /// Also used by SendContactsTapped to send locked users to the unlock modal.
        /// </summary>
        void UnlockTapped(object obj)
        {
            StaticVM.LightColor = Color.FromHex("23d001");
            StaticVM.DarkColor = Color.DarkGreen;
            StaticVM.HCColor = Color.White;
            _view.Navigation.PushModalAsync(new UnlockModal());
        }


        /// <summary>
        /// The three file senders differ only in FileTransferType and colors. StaticVM state is
        /// written before CheckConnection, so it is in place even when a connection screen is shown
        /// instead.
        /// </summary>
        void SendPhotosTapped(object obj)
        {
            StaticVM.FileTransferType = FileTransferApp.Models.FileType.Photos;

            StaticVM.LightColor = Color.FromHex("ed7fed");
            StaticVM.DarkColor = Color.DarkMagenta;
            StaticVM.HCColor = Color.White;
            if (CheckConnection())
            {
                StaticVM.TransferType = TransferType.Files;
                CVMainVM.Singleton.GotoVM(new ChooseFilesVM());
            }
        }
        void SendVideosTapped(object obj)
        {
            StaticVM.FileTransferType = FileTransferApp.Models.FileType.Videos;

            StaticVM.LightColor = Color.FromHex("d86161");
            StaticVM.DarkColor = Color.Maroon;
            StaticVM.HCColor = Color.White;
            if (CheckConnection())
            {
                StaticVM.TransferType = TransferType.Files;
                CVMainVM.Singleton.GotoVM(new ChooseFilesVM());
            }
        }
        void SendFilesTapped(object obj)
        {
            StaticVM.FileTransferType = FileTransferApp.Models.FileType.Files;

            StaticVM.LightColor = Color.FromHex("d38c59");
            StaticVM.DarkColor = Color.SaddleBrown;
            StaticVM.HCColor = Color.White;
            if (CheckConnection())
            {
                StaticVM.TransferType = TransferType.Files;
                CVMainVM.Singleton.GotoVM(new ChooseFilesVM());
            }
        }

        /// <summary>
        /// Contacts sending is a paid feature: without a full unlock, the tap opens the unlock
        /// modal and stops.
        /// </summary>
        void SendContactsTapped(object obj)
        {
            if (!CVBilling.IsFullyUnlocked)
            {
                UnlockTapped(obj);
                return;
            }
            StaticVM.LightColor = Color.DeepSkyBlue;
            StaticVM.DarkColor = Color.Blue;
            StaticVM.HCColor = Color.White;
            if (CheckConnection())
            {
                StaticVM.TransferType = TransferType.Contacts;
                CVMainVM.Singleton.GotoVM(new PickContactsVM());
            }
        }

        /// <summary>
        /// Returns true only when connected and either on Wi-Fi or after the user has accepted
        /// mobile data. Otherwise it navigates to a message screen and returns false, so callers
        /// must not navigate themselves.
        /// </summary>
        bool CheckConnection()
        {
            // One new HomeVM serves as both back and next target for whichever warning screen is
            // built.
            var vm = new HomeVM();
            if (!Utilities.IsConnected())
            {
                var vmm = new ActionMessageVM()
                {
                    Icon = "resource://FileTransferApp.GFX.disconnect.svg"
                };
                vmm.BackViewVM = vm;
                vmm.NextViewVM = vm;
                vmm.TitleText = AppRes.v1NotConnected;
                vmm.MessageText = AppRes.v1ThisMobileisnotconnectedtotheinternet;
                vmm.MessageAction = () =>
                {

                };
                // Next only succeeds once a connection exists again.
                vmm.NextCondition = () =>
                {
                    return Utilities.IsConnected();
                };
                CVMainVM.Singleton.GotoVM(vmm);
                return false;
            }
            else if (!Utilities.IsWifi() && !StaticVM.OkNonWifi)
            {
                var vmm = new ActionMessageVM()
                {
                    Icon = "resource://FileTransferApp.GFX.wifi.svg"
                };
                vmm.BackViewVM = vm;
                vmm.NextViewVM = vm;
                vmm.TitleText = AppRes.v1YouarenotonWiFi;
                vmm.MessageText = AppRes.v1Filetransfersmayconsumeallofyourdatalimit;
                vmm.MessageAction = () =>
                {

                };
                // Pressing Next on the Wi-Fi warning records consent in StaticVM.OkNonWifi, so
                // later calls skip this warning while it stays true. The user lands back on Home
                // and taps again.
                vmm.NextCondition = () =>
                {
                    StaticVM.OkNonWifi = true;
                    return true;
                };
                CVMainVM.Singleton.GotoVM(vmm);
                return false;
            }
            return true;
        }
        /// <summary>
        /// Receiving needs no unlock and goes to the reference code screen once connected.
        /// </summary>
        void ReceiveTapped(object obj)
        {
            StaticVM.LightColor = Color.FromHex("faca91");
            StaticVM.DarkColor = Color.DarkOrange;
            StaticVM.HCColor = Color.White;
            if (CheckConnection())
            {
                CVMainVM.Singleton.GotoVM(new EnterRefIDVM());
            }
        }

        #endregion
    }
}
