using System.Collections.Generic;
using System.Threading.Tasks;
using FileTransferApp.Models;

namespace FileTransferApp.DepService
{
    /// <summary>
    /// Interface for platform specific services.
    /// </summary>
    public interface IFileService
    {

        /// <summary>
        /// Receives permission from platform for access to local storage
        /// </summary>
        /// <param name="readOrWrite">Is this Read or write</param>
        bool CheckPermissions(int readOrWrite);

        bool GetPhotosPermission();

        /// <summary>
        /// Returns the chosen items as a list of File, filtered by the given file type.
        /// </summary>
        Task<List<File>> GetSelectedPhotos(FileType fileType);

        string GetPushToken();

        void SavePhoto(string filename, string name);

        void SaveVideo(string filename, string name);

        /// <summary>
        /// Saves content from a stream, with the file type deciding how it is stored.
        /// </summary>
        void SavePhotoStream(System.IO.Stream stream, FileType fileType, string name);

        void CleanUpTempFiles();

        string GetGalleryPath();

        /// <summary>
        /// The directory is passed by reference, so the implementation may change the caller's path
        /// string.
        /// </summary>
        List<File> GetFilesListForDirectory(ref string dir);

        /// <summary>
        /// Getting the users storage root path
        /// </summary>
        /// <returns>User storage root path</returns>
        string GetAndroidRoot();

        /// <summary>
        /// Gets the users document path
        /// </summary>
        /// <returns>document path</returns>
        string GetDocumentPath();
    }
}
