using FileTransferApp.ViewModels;

namespace FileTransferApp.Models
{
    /// <summary>A file or folder on the phone; Path is relative to the storage root while browsing.</summary>
    public class File : BaseVM
    {
        public string Path { get; set; }
        public string Name { get; set; }
        public long Size { get; set; }
        public bool isDir { get; set; }

        private bool _Selected;
        public bool Selected { get => _Selected; set => SetField(ref _Selected, value); }
    }
}
