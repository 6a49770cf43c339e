/*
 * Code-behind of EnterRefID. InitializeComponent builds the XAML first, then the given
 * EnterRefIDVM becomes the binding context.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Views.ViewPages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class EnterRefID : ContentView
    {
        public EnterRefID(FileTransferApp.ViewModels.ViewPages.EnterRefIDVM vm)
        {
            InitializeComponent();
            BindingContext = vm;
        }
    }
}
