using FileTransferApp.Helpers.Converters;
using FileTransferApp.Pages;
using Xamarin.Forms;

namespace FileTransferApp
{
    /// <summary>The application a platform creates: the main page, whose view model shows the welcome screen.</summary>
    public class App : Application
    {
        public App()
        {
            Resources = new ResourceDictionary { { "Not", new NotConverter() } };
            MainPage = new CVMain();
        }
    }
}
