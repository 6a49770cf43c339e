/*
 * Code-behind of Home. It loads its XAML, then sets the given HomeVM as its binding context.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Views.ViewPages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class Home : ContentView
    {
        public Home(FileTransferApp.ViewModels.ViewPages.HomeVM vm)
        {
            InitializeComponent();
            BindingContext = vm;
        }
    }
}
