/*
 * Extension treating a file or directory as visible only when it exists and lacks Hidden; null
 * gives false.
 */
using System.IO;
using Java.IO;
using Microsoft.AppCenter.Crashes;

namespace FileTransferApp.Droid.Services
{
    public static class FileHelpers
    {
        public static bool IsVisible(this FileSystemInfo fsi)
        {

            if (fsi == null || !fsi.Exists)
                return false;

            return (fsi.Attributes & FileAttributes.Hidden) != FileAttributes.Hidden;
        }    
    }
}
