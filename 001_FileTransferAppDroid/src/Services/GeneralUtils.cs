/*
 * Writes each text given to Log to the Android log at info level, under the tag FileTransferApp.
 */
using FileTransferApp.DepService;

namespace FileTransferApp.Droid.Services
{
    public class GeneralUtils : IGeneralUtils
    {
        public void Log(string text)
        {
            Android.Util.Log.Info("FileTransferApp", text);
        }
    }
}
