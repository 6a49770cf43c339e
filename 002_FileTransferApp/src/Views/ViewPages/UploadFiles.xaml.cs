/*
 * Code-behind of UploadFiles. InitializeComponent builds the XAML first, then the given
 * UploadFilesVM becomes the binding context.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Views.ViewPages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class UploadFiles : ContentView
    {
        public UploadFiles(FileTransferApp.ViewModels.ViewPages.UploadFilesVM vm)
        {
            InitializeComponent();
            BindingContext = vm;
        }
    }
}
