/*
 * Help page that loads a fixed web address into its WebView and binds to itself, so its close
 * command can pop it off the modal navigation stack.
 */
using FileTransferApp.Translation;
using FileTransferApp.ViewModels;
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Pages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class HelpModal : ContentPage
    {
        /// <summary>
        /// Each read of this property builds a new Command that wraps Close.
        /// </summary>
        public ICommand CloseCMD => new Command(Close);



        public HelpModal()
        {
            InitializeComponent();
            BindingContext = this;
            webView.Source = new UrlWebViewSource() { Url = "http://help.example/ftw" };
        }
        void Close(object obj)
        {
            // Removes the top page from the modal stack, which returns to the page beneath it.
            Navigation.PopModalAsync();
        }


    }
}
