using Xamarin.Forms;

namespace FileTransferApp.ViewModels
{
    /// <summary>
    /// Contract every view model follows so navigation can build and switch views.
    /// </summary>
    public interface IBaseVM
    {
        /// <summary>
        /// Creation and configuration of the corresponding view
        /// </summary>
        /// <returns>The set up View</returns>
        View CreateView();

        /// <summary>
        /// Called when this view is entered from the side.
        /// </summary>
        void OnEnter();

        /// <summary>
        /// Called when this view moves off screen
        /// or when a new navigation event occurs.
        /// </summary>
        void OnLeave();
    }

    /// <summary>
    /// Values are explicit, so keep them fixed if they are stored or sent between devices.
    /// </summary>
    public enum TransferType
    {
        Files = 0,
        Contacts = 1,
    }
}
