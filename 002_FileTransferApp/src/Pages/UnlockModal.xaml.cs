/*
 * Shows a modal page for unlocking the app's full version, with close, unlock, privacy-policy and
 * restore commands that the XAML binds to. Unlock closes at once if already unlocked; otherwise it
 * buys the unlock product, refreshes the billing state and confirms before closing. Restore checks
 * for an earlier purchase of the same product instead.
 */
using System;
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Microsoft.AppCenter.Analytics;
using Xamarin.Essentials;
using FileTransferApp.Helpers.Utils;
using static FileTransferApp.Helpers.Constants;

namespace FileTransferApp.Pages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class UnlockModal : ContentPage
    {
        public UnlockModal()
        {
            InitializeComponent();
            // The page is its own binding context, so the XAML command bindings resolve to the CMD
            // properties below.
            this.BindingContext = this;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            Analytics.TrackEvent($"Entered Unlock");
        }

        /// <summary>
        /// Each getter builds a new Command on every read.
        /// </summary>
        public ICommand CloseCMD { get => new Command(Close); }
        void Close(object obj)
        {
            Navigation.PopModalAsync();
        }

        public ICommand UnlockCMD { get => new Command(Unlock); }
        async void Unlock(object obj)
        {
            Analytics.TrackEvent($"Unlock Pressed");
            if (CVBilling.IsFullyUnlocked)
            {
                await Navigation.PopModalAsync();
                return;
            }
            var completed = await CVBilling.MakePurchase(ProductID.unlockunlimited.ToString());
            if (completed)
            {
                // The state is refreshed after a completed purchase, and the modal stays open if
                // it still isn't unlocked.
                await CVBilling.UpdateState();
                if (CVBilling.IsFullyUnlocked)
                {
                    Analytics.TrackEvent($"Unlocked");
                    await Utilities.ShowMessageAsync("Unlock Successful", "Enjoy full experience", "Ok");
                    await Navigation.PopModalAsync();
                }
            }
        }
        public ICommand PrivacyPolicyCMD { get => new Command(PrivacyPolicy); }
        async void PrivacyPolicy(object obj)
        {
            Analytics.TrackEvent($"Privacy Clicked");
            await Launcher.OpenAsync(new Uri("http://apps.example/file-transfer-privacy-policy/"));
        }

        public ICommand RestoreCMD { get => new Command(Restore); }
        async void Restore(object obj)
        {
            var purchased = await CVBilling.CheckPurchase(ProductID.unlockunlimited.ToString());
            if (purchased)
            {
                await CVBilling.UpdateState();
                await Utilities.ShowMessageAsync("Unlock Successful", "Enjoy full experience", "Ok");
                await Navigation.PopModalAsync();
            }
            // Tracked whether or not a purchase was found; when none is found, no message is shown
            // and the modal stays open.
            Analytics.TrackEvent($"Restore");
        }
    }
}
