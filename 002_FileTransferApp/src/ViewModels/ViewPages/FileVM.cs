/*
 * Pairs a File with an Uploaded flag; neither property raises PropertyChanged.
 */
using FileTransferApp.Models;

namespace FileTransferApp.ViewModels.ViewPages
{
    public class FileVM : BaseVM
    {
        public File File { get; set; }
        public bool Uploaded { get; set; }
    }
}
