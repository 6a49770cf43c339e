/*
 * Xamarin.Forms content view with build-time compiled markup, whose bindings read from the given
 * view model.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Views.ViewPages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class Cat : ContentView
    {
        public Cat(FileTransferApp.ViewModels.ViewPages.CatVM vm)
        {
            InitializeComponent();
            // Bindings created by InitializeComponent resolve against this view model.
            BindingContext = vm;
        }
    }
}
