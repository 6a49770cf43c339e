/*
 * Lets the user browse device folders, pick files and hand the picks back to a caller that awaits
 * them. GetFilesAsync stores a static TaskCompletionSource, pushes this page and awaits it.
 * Continue completes it with the selected files, each path prefixed with the Android root, while
 * Close completes it with an empty list. Listings come from IFileService for the current relative
 * path. Picks live in the static SelectedFiles list, which each constructor resets, and the busy
 * flag lets only the first Close or Continue on a page run.
 */
using FileTransferApp.DepService;
using FileTransferApp.Models;
using FileTransferApp.ViewModels;
using FileTransferApp.Views;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Microsoft.AppCenter.Crashes;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Pages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class AndroidFileSelectModal : ContentPage
    {
        /// <summary>
        /// Static, so it is shared by every instance; each entry keeps the path relative to the
        /// Android root.
        /// </summary>
        public static List<Models.File> SelectedFiles;
        /// <summary>
        /// Passed by ref to the service, which may rewrite it; an empty value means the top level,
        /// where no ".." entry is added.
        /// </summary>
        private string path = "";
        public List<Models.File> CurDirFiles { get; set; }
        IFileService service = DependencyService.Get<IFileService>(DependencyFetchTarget.GlobalInstance);

        #region Commands
        public ICommand SelectAllCMD => new Command(SelectAll);
        public ICommand ContinueCMD => new Command(Continue);
        public ICommand CloseCMD => new Command(Close);
        #endregion

        /// <summary>
        /// A second call replaces the stored completion source, so only the newest caller gets a
        /// result.
        /// </summary>
        public static async Task<List<Models.File>> GetFilesAsync(INavigation navigation)
        {
            //set task
            selectedFilesTask = new TaskCompletionSource<System.Collections.Generic.List<Models.File>>();

            //push page
            await navigation.PushModalAsync(new AndroidFileSelectModal());

            //wait
            return await selectedFilesTask.Task;
        }

        //prevents double tap or double select
        private bool busyUI = false;

        private static TaskCompletionSource<System.Collections.Generic.List<Models.File>> selectedFilesTask;


        void Close(object obj)
        {
            if (busyUI) //Double tap protection
                return;
            busyUI = true;

            // SetResult throws if the task was already completed; swallowing that still lets the
            // page pop.
            try
            {
                //set result
                selectedFilesTask.SetResult(new System.Collections.Generic.List<Models.File>());
            }
            catch 
            {
            }

            //close
            Navigation.PopModalAsync();
        }

        void Continue(object obj)
        {
            if (busyUI) //Double tap protection
                return;
            busyUI = true;

            try
            {
                //set results
                string pathRoot = service.GetAndroidRoot();
                // New File objects carry the full path, for example root "R/" plus "a.txt" gives
                // "R/a.txt", so the listed entries keep their relative paths.
                selectedFilesTask.SetResult(SelectedFiles.Select(x => new Models.File() {Path = pathRoot + x.Path, Size = x.Size}).ToList());

                //close
                Navigation.PopModalAsync();
            }
            catch (Exception e)
            {
                Crashes.TrackError(e);
            }
        }

        public AndroidFileSelectModal()
        {
            busyUI = false;
            InitializeComponent();
            BindingContext = this;
            // Clears picks left over from an earlier page, since the list is static.
            SelectedFiles = new List<Models.File>();
            UpdateDir();
        }

        private void RemovePathFromList(string p)
        {
            // ToList copies the matches first so the list is not changed while it is enumerated;
            // every entry with that path goes.
            SelectedFiles.Where(s => s.Path == p).ToList().ForEach(r => SelectedFiles.Remove(r));
        }

        private void SelectAll(object obj)
        {
            try
            {
                // Directories are skipped; removing by path first keeps one entry per file even
                // when it was already picked.
                CurDirFiles.Where(x => !x.isDir).ToList().ForEach(x =>
                {
                    RemovePathFromList(x.Path);
                    x.Selected = true;
                    SelectedFiles.Add(x);
                });
                lblFilesSelected.Text = $"{SelectedFiles.Count} Selected";
            }
            catch (Exception e)
            {
                Crashes.TrackError(e);
                // Close returns an empty list to the caller.
                Close(null);
            }
        }

        private void DirList_ItemSelected(object sender, SelectedItemChangedEventArgs e)
        {
            Models.File file = (Models.File) e.SelectedItem;
            if (file == null)
                return;
            if (file.isDir)
            {
                // For the ".." entry this is the current path plus "..", which the service
                // resolves through the ref path.
                path = file.Path;
                UpdateDir();
                if (CurDirFiles != null)
                    DirList.ItemsSource = CurDirFiles;
            }
            else
            {
                // Any old entry with this path is removed before adding, so toggling never leaves
                // duplicates.
                file.Selected = !file.Selected;
                if (file.Selected)
                {
                    RemovePathFromList(file.Path);
                    SelectedFiles.Add(file);
                }
                else
                {
                    RemovePathFromList(file.Path);
                }
                lblFilesSelected.Text = $"{SelectedFiles.Count} Selected";
            }

            // Clearing the selection lets the same row fire ItemSelected again on the next tap.
            DirList.SelectedItem = null;
        }

        private void UpdateDir()
        {
            var res = service.GetFilesListForDirectory(ref path);
            if (res != null)
            {
                // Ordering descending on a bool puts directories, which are true, before files.
                CurDirFiles = res.OrderByDescending(x => x.isDir).ToList();
                // Check marks are matched by path, so picks still show after leaving a folder and
                // coming back.
                CurDirFiles.ForEach(x => x.Selected = SelectedFiles.Any(s => s.Path == x.Path));
                if (path.Length > 0)
                {
                    CurDirFiles.Insert(0, new Models.File() {isDir = true, Name = "..", Path = path + ".."});
                }
                DirList.ItemsSource = CurDirFiles;
            }
            else
            {
                // A null listing is treated as missing storage permission.
                Helpers.Utils.Utilities.ShowMessageAsync("You have not granted the app permission", "Permission Needed", "Ok");
                // On the first listing the page is not pushed yet, so it closes once it appears.
                if (CurDirFiles == null) Appearing += (s, e) => Close(null); else Close(null);
            }
        }
    }
}
