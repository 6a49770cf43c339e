/*
 * Startup screen: it marks the app busy and, two seconds after entering, checks the connection
 * once. With a connection it refreshes billing state and settings; without one it shows a
 * not-connected message whose Next leads to a new welcome screen. A SettingsLoaded message moves
 * on to the home screen, and OnLeave clears busy and drops that subscription.
 */
using System;
using FileTransferApp.Helpers;
using FileTransferApp.Helpers.Utils;
using FileTransferApp.Translation;
using FileTransferApp.Views.ViewPages;
using Microsoft.AppCenter.Analytics;
using Xamarin.Forms;

namespace FileTransferApp.ViewModels.ViewPages
{
    public class WelcomeVM:IBaseVM
    {
        private Welcome _view;
		public View CreateView()
		{
			_view = new Welcome(this);
			return _view;
		}
		
		public async void OnEnter()
		{
            CVMainVM.Singleton.Busy = true;
            // Returning false makes this a single delayed check rather than a repeating one.
            Device.StartTimer(TimeSpan.FromSeconds(2), () =>
            {
                if (CheckConnection())
                {
                    CVBilling.UpdateState();
                    SettingsProvider.RefreshSettings();
                }
                return false;
            });

            MessagingCenter.Subscribe<BaseVM>(this, Constants.MSGS.SettingsLoaded.ToString(), (sender) =>
            {
                Analytics.TrackEvent("Settings loaded going to Home...");
                CVMainVM.Singleton.GotoVM(new HomeVM());
            });
		}

		public void OnLeave()
		{
            CVMainVM.Singleton.Busy = false;
            MessagingCenter.Unsubscribe<BaseVM>(this, Constants.MSGS.SettingsLoaded.ToString());
        }

        bool CheckConnection()
        {
            var welcome = new WelcomeVM();
            if (!Utilities.IsConnected())
            {
                Analytics.TrackEvent("No internet!");
                var vm = new ActionMessageVM() { Icon = "resource://FileTransferApp.GFX.disconnect.svg" };
                vm.BackViewVM = null;
                vm.NextViewVM = welcome;
                vm.TitleText = AppRes.v1NotConnected;
                vm.MessageText = AppRes.v1ThisMobileisnotconnectedtotheinternet + "\r\n\r\n" + AppRes.v2PleaseConnecttotheinternetthentapthenextbutton;
                vm.MessageAction = () => { };
                // Next is allowed only once the device is connected again, and it then starts the
                // welcome flow over.
                vm.NextCondition = () => Utilities.IsConnected();
                CVMainVM.Singleton.GotoVM(vm);
                return false;
            }
            return true;
        }

    }
}
