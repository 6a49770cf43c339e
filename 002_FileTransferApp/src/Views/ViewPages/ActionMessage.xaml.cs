/*
 * Code-behind of ActionMessage. InitializeComponent builds the XAML first, then the given
 * ActionMessageVM becomes the binding context.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Views.ViewPages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ActionMessage : ContentView
    {
        public ActionMessage(FileTransferApp.ViewModels.ViewPages.ActionMessageVM vm)
        {
            InitializeComponent();
            BindingContext = vm;
        }
    }
}
