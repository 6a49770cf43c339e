/*
 * Shows a prompt to rate the app, reached from ChooseFilesVM before the reference-number page.
 * Entering it records through CVBilling that the review prompt was shown. ChooseFilesVM checks
 * that record to decide whether to route here. Rate opens the store page for the current platform.
 * Previous returns to file choosing and Next continues to ShowRefNoVM.
 */
using AsyncAwaitBestPractices;
using AsyncAwaitBestPractices.MVVM;
using FileTransferApp.Models;
using FileTransferApp.ViewModels.Utils;
using FileTransferApp.Views.ViewPages;
using Microsoft.AppCenter.Crashes;
using System;
using System.Windows.Input;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace FileTransferApp.ViewModels.ViewPages
{
    public class CatVM : IBaseVM
    {
        private Cat _view;

        public View CreateView()
        {
            _view = new Cat(this);

            return _view;
        }

        public async void OnEnter()
        {
            // async void: the call is awaited, but an exception from it is not caught here.
            await Helpers.Utils.CVBilling.SetCalledToReview2(true);
        }

        public void OnLeave()
        {
        }

        public ICommand RateCMD => new Command(Rate);

        private void Rate(object obj)
        {
            try
            {
                // Any platform other than Android gets the App Store link.
                if (Device.RuntimePlatform == (Device.Android))
                {
                    // The task from OpenAsync is not awaited, so the catch only sees exceptions
                    // thrown before the task is returned.
                    Launcher.OpenAsync(new Uri("https://play.google.com/store/apps/details?id=com.example.filetransfer"));
                }
                else
                {
                    Launcher.OpenAsync(new Uri("https://itunes.apple.com/us/app/apple-store/id0000000000?mt=8"));
                }
            }
            catch (Exception ex)
            {
                Crashes.TrackError(ex);
            }
            }

        public ICommand PreviousCMD => new Command(Previous);

        private void Previous(object obj)
        {
            CVMainVM.Singleton.GotoVM(new ChooseFilesVM());
        }

        public ICommand NextCMD => new Command(Next);

        private async void Next(object obj)
        {
           
            CVMainVM.Singleton.GotoVM(
                new ShowRefNoVM()
            );
        }
    }
}
