/*
 * Code-behind of ShowRefNo. It loads its XAML, then binds it to the ShowRefNoVM passed in, which
 * the bindings read.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Views.ViewPages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ShowRefNo : ContentView
    {
        public ShowRefNo(FileTransferApp.ViewModels.ViewPages.ShowRefNoVM vm)
        {
            InitializeComponent();
            BindingContext = vm;
        }
    }
}
