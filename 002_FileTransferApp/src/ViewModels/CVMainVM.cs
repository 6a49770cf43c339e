using FileTransferApp.Pages;
using FileTransferApp.ViewModels.ViewPages;
using Xamarin.Forms;

namespace FileTransferApp.ViewModels
{
    /// <summary>Holds the main page and switches the view shown in it.</summary>
    public class CVMainVM : BaseVM
    {
        public static CVMainVM Singleton { get; private set; }

        public CVMain _Page { get; }

        private IBaseVM _current;

        private bool _Busy;
        public bool Busy { get => _Busy; set => SetField(ref _Busy, value); }

        public CVMainVM(CVMain page)
        {
            _Page = page;
            Singleton = this;
            GotoVM(new WelcomeVM());
        }

        /// <summary>Leaves the current view model and shows the given one. A GotoVM made from inside
        /// OnEnter runs to its end first, so its view model is the one left showing.</summary>
        public void GotoVM(IBaseVM vm)
        {
            _current?.OnLeave();
            _current = vm;
            var view = vm.CreateView();
            var grid = _Page.FindByName<Grid>("gridCurrentView");
            grid.Children.Clear();
            grid.Children.Add(view);
            vm.OnEnter();
        }
    }
}
