/*
 * Wraps a Contact with a Selected flag that raises change notification through SetField.
 */
using FileTransferApp.Models;

namespace FileTransferApp.ViewModels.ViewPages
{
    public class ContactVM : BaseVM
    {
        public Contact Contact { get; set; }
        private bool _Selected;
        public bool Selected { get { return _Selected; } set { SetField(ref _Selected, value); } }

    }
}
