/*
 * Compiled XAML view whose declared bindings all resolve against the WelcomeVM handed to its
 * constructor.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using FileTransferApp.ViewModels;
using FileTransferApp.ViewModels.ViewPages;

namespace FileTransferApp.Views.ViewPages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class Welcome : ContentView
    {
        public Welcome(WelcomeVM vm)
        {
            InitializeComponent();
            // Bindings declared in the XAML read their values from vm from here on.
            BindingContext = vm;
        }
    }
}
