/*
 * Runs the contact picking page. Contacts are loaded once from IContactService, keeping only those
 * with a first name, grouped by first character and cached in StaticVM.Contacts, so selections
 * persist between visits. Tapping a row toggles it, and the select-all and clear commands set
 * every contact at once. After each change, the Next button is shown and enabled only while some
 * contact is selected. CreateView must run first because every handler uses the view and its list.
 */
using AsyncAwaitBestPractices.MVVM;
using FileTransferApp.DepService;
using FileTransferApp.Helpers.Utils;
using FileTransferApp.Models;
using FileTransferApp.Translation;
using FileTransferApp.Views.ViewPages.Contacts;
using Microsoft.AppCenter.Analytics;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;
using FileTransferApp.ViewModels.Utils;
using System.Collections.ObjectModel;

namespace FileTransferApp.ViewModels.ViewPages
{
    public class PickContactsVM : IBaseVM
    {
        private PickContacts _view;

        public ObservableCollection<Grouping<string, ContactVM>> contacts { get; set; }
        Xamarin.Forms.ListView _LstContacts;

        internal void OnAppearing()
        {
            // A cached set is reused as is, so earlier selections are kept.
            if (StaticVM.Contacts != null)
                contacts = StaticVM.Contacts;
            else
            {
                contacts = GetAllContactsGrouped();
                StaticVM.Contacts = contacts;
            }
            _LstContacts.ItemsSource = contacts;
            // StaticVM.ContactsList reads the same groups just bound, so the Next button state
            // matches what is shown.
            _view.btnNext.IsEnabled = _view.btnNext.IsVisible = StaticVM.ContactsList.Any(x => x.Selected);
            Analytics.TrackEvent("Entered Contacts");
        }
        internal void OnItemSelected(SelectedItemChangedEventArgs e)
        {
            if (e.SelectedItem != null)
            {
                var sl = (ContactVM)e.SelectedItem;
                // Toggles the tapped contact instead of following ListView selection.
                sl.Selected = !sl.Selected;

                // Clearing the selection lets a second tap on the same row raise the event again.
                // The null selection it raises is ignored by the guard above.
                _LstContacts.SelectedItem = null;
                _view.btnNext.IsEnabled = _view.btnNext.IsVisible = StaticVM.ContactsList.Any(x => x.Selected);
            }
        }

        public IAsyncCommand<Button> SelectAllCmd { get; set; }
        public IAsyncCommand<Button> ClearSelectionCmd { get; set; }

        public PickContactsVM()
        {
            SelectAllCmd = new AsyncCommand<Button>(SelectAll);
            ClearSelectionCmd = new AsyncCommand<Button>(ClearSelection);
        }

        private async Task ClearSelection(object sender)
        {
            if (sender != null)
                Utilities.PreventButtonClickFor((Button)sender);

            // ContactsList is a fresh list, but its items are the shared ContactVM objects, so
            // this updates the cached groups.
            StaticVM.ContactsList.ForEach(x => x.Selected = false);
            _LstContacts.ItemsSource = StaticVM.Contacts;

            _view.btnNext.IsEnabled = _view.btnNext.IsVisible = StaticVM.ContactsList.Any(x => x.Selected);
        }

        private async Task SelectAll(object sender)
        {
            if (sender != null)
                Utilities.PreventButtonClickFor((Button)sender);

            StaticVM.ContactsList.ForEach(x => x.Selected = true);
            _LstContacts.ItemsSource = StaticVM.Contacts;

            _view.btnNext.IsEnabled = _view.btnNext.IsVisible = StaticVM.ContactsList.Any(x => x.Selected);
        }

        ObservableCollection<Grouping<string, ContactVM>> GetAllContactsGrouped()
        {
            ObservableCollection<Grouping<string, ContactVM>> ret;
            List<ContactVM> allContacts;
            ret = new ObservableCollection<Grouping<string, ContactVM>>();
            // Contacts with a null or empty first name are dropped, which also keeps First[0]
            // below in range.
            allContacts = DependencyService.Get<IContactService>().GetPlatformContacts().Where(x => !string.IsNullOrEmpty(x.First)).Select(x =>
            {
                return new ContactVM
                {
                    Contact = x,
                    Selected = false
                };
            }).ToList();
            // Groups are keyed by the exact first character, so "anna" and "Anna" land in separate
            // "a" and "A" groups. The groups follow the sorted order of first names.
            var grouped = allContacts.OrderBy(c => c.Contact.First).GroupBy(c => c.Contact.First[0].ToString() ?? "");
            ret = new ObservableCollection<Grouping<string, ContactVM>>(grouped.Select(theGroup => new Grouping<string, ContactVM>(theGroup.Key, theGroup)));

            return ret;
        }
        public View CreateView()
        {
            _view = new PickContacts(this);
            _LstContacts = _view.lstContacts;
            return _view;
        }

        public ICommand PreviousCMD => new Command(Previous);

        private void Previous(object obj)
        {
            CVMainVM.Singleton.GotoVM(new HomeVM());
        }

        public ICommand NextCMD => new Command(Next);

        private async void Next(object obj)
        {
            CVMainVM.Singleton.GotoVM(new ShowRefNoVM());
        }

        /// <summary>
        /// Entering this page also records the review prompt as shown, as CatVM does, so
        /// ChooseFilesVM will not route to CatVM afterwards.
        /// </summary>
        public async void OnEnter()
        {
            await Helpers.Utils.CVBilling.SetCalledToReview2(true);
        }

        public void OnLeave()
        {
        }
    }
}
