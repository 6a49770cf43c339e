using FileTransferApp.ViewModels.ViewPages;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Views.ViewPages.Contacts
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PickContacts : ContentView
    {
        private readonly PickContactsVM _vm;
        private bool _shown;

        public PickContacts(PickContactsVM vm)
        {
            InitializeComponent();
            BindingContext = _vm = vm;
        }

        /// <summary>The view is shown once it is put on the page; by then CreateView has stored the list.</summary>
        protected override void OnParentSet()
        {
            base.OnParentSet();
            if (Parent != null && !_shown)
            {
                _shown = true;
                _vm.OnAppearing();
            }
        }

        private void LstContacts_ItemSelected(object sender, SelectedItemChangedEventArgs e)
        {
            _vm.OnItemSelected(e);
        }
    }
}
