/*
 * Drives a reusable message page with a title, a message, and Back/Next targets that the caller
 * supplies. Next goes straight to NextViewVM when there is no NextCondition. Otherwise it goes
 * there only when the condition holds, and runs MessageAction when it does not. OnEnter needs the
 * view from CreateView. It sets which buttons show and subscribes to PermissionGranted messages,
 * and OnLeave removes that subscription.
 */
using FileTransferApp.Helpers;
using FileTransferApp.Helpers.Utils;
using FileTransferApp.Translation;
using FileTransferApp.Views.ViewPages;
using Microsoft.AppCenter.Analytics;
using System;
using System.Windows.Input;
using Xamarin.Forms;

namespace FileTransferApp.ViewModels.ViewPages
{
    public class ActionMessageVM : BaseVM, IBaseVM
    {
        /// <summary>
        /// When set, a PermissionGranted message whose Code equals this value runs Next as if the
        /// user had tapped it.
        /// </summary>
        public int? AutoNextCode { get; set; } = null;

        private ActionMessage _view;

        public String Icon { get; set; }

        private string _TitleText;
        public string TitleText { get => _TitleText; set => SetField(ref _TitleText, value); }

        private string _MessageText;
        public string MessageText { get => _MessageText; set => SetField(ref _MessageText, value); }
        public IBaseVM NextViewVM { get; set; }
        public IBaseVM BackViewVM { get; set; }
        /// <summary>
        /// Each read creates a new Command instance.
        /// </summary>
        public ICommand PreviousCMD => new Command(Previous);

        private void Previous(object obj)
        {
            CVMainVM.Singleton.GotoVM(BackViewVM);
        }

        public ICommand NextCMD => new Command(Next);

        public Func<bool> NextCondition { get; set; }
        public Action MessageAction { get; set; }

        private void Next(object obj)
        {
            if (NextCondition != null)
            {
                // If the condition fails and MessageAction is null, nothing happens and the page
                // stays put.
                if (NextCondition.Invoke())
                {
                    Analytics.TrackEvent("User conformed");
                    CVMainVM.Singleton.GotoVM(NextViewVM);
                }
                else
                {
                    if (MessageAction != null)
                    {
                        Analytics.TrackEvent("User rejected call for action!", Utilities.CreateDict("Message", this._TitleText));
                        MessageAction.Invoke();
                    }
                }
            }
            else
            {// no condition
                CVMainVM.Singleton.GotoVM(NextViewVM);
            }
        }

        public View CreateView()
        {
            _view = new ActionMessage(this);
            return _view;
        }

        public void OnEnter()
        {
            // Each button shows only when it has a target. Its placeholder box shows in the
            // opposite case, so one of each pair is visible.
            _view.NextBtn.IsVisible = NextViewVM != null;
            _view.BackBtn.IsVisible = BackViewVM != null;

            _view.NextBox.IsVisible = NextViewVM == null;
            _view.BackBox.IsVisible = BackViewVM == null;

            // Recolors the icon to the dark theme color on every entry, so a color change made
            // while away is picked up.
            _view.Icon.ReplaceStringMap = CVColors.ReplaceMapColorBtnBG(StaticVM.DarkColor.ToHex().Substring(3));

            // The subscription is tied to this instance and OnLeave removes it. An automatic Next
            // still goes through NextCondition.
            MessagingCenter.Subscribe<PermissionMSG>(this, Constants.MSGS.PermissionGranted.ToString(), (PermissionMSG sender) =>
            {
                if(AutoNextCode != null&&sender.Code == AutoNextCode)
                {
                    Next(null);
                }
            });
        }
        public void OnLeave()
        {
            MessagingCenter.Unsubscribe<PermissionMSG>(this, Constants.MSGS.PermissionGranted.ToString());
        }
    }
}
