/*
 * Code-behind of ReceiveFiles. InitializeComponent builds the XAML first, then the given
 * ReceiveFilesVM becomes the binding context.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Views.ViewPages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ReceiveFiles : ContentView
    {
        public ReceiveFiles(FileTransferApp.ViewModels.ViewPages.ReceiveFilesVM vm)
        {
            InitializeComponent();
            BindingContext = vm;
        }
    }
}
