/*
 * Main page whose XAML-built layout gets a view model, constructed with a reference to this page,
 * as its binding context.
 */
using FileTransferApp.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Pages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class CVMain : ContentPage
    {
        public CVMain()
        {
            InitializeComponent();
            BindingContext = new CVMainVM(this);
        }

    }
}
