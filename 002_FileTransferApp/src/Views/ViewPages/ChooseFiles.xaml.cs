/*
 * Code-behind of ChooseFiles. It loads its XAML, then binds it to the ChooseFilesVM passed in,
 * which the bindings read.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Views.ViewPages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ChooseFiles : ContentView
    {
        public ChooseFiles(FileTransferApp.ViewModels.ViewPages.ChooseFilesVM vm)
        {
            InitializeComponent();
            BindingContext = vm;
        }
    }
}
