using FileTransferApp.Helpers;
using FileTransferApp.ViewModels;
using Firebase.Messaging;
using Xamarin.Forms;

namespace FileTransferApp.Droid.Services
{
    /// <summary>
    /// Receives the app's pushes. StartUpload tells the sender that the receiver entered the
    /// reference number; the app hears of it on the main thread.
    /// </summary>
    public class PushService : FirebaseMessagingService
    {
        public override void OnMessageReceived(RemoteMessage message)
        {
            if (message.GetNotification()?.Body == Constants.MSGS.StartUpload.ToString())
                Device.BeginInvokeOnMainThread(() => MessagingCenter.Send(new BaseVM(), Constants.MSGS.StartUpload.ToString()));
        }
    }
}
