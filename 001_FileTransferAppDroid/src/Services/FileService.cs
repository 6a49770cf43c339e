using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using AndroidX.Core.App;
using AndroidX.Core.Content;
using FileTransferApp.DepService;
using FileTransferApp.Helpers;
using FileTransferApp.Models;
using File = FileTransferApp.Models.File;

namespace FileTransferApp.Droid.Services
{
    /// <summary>
    /// The storage side of the app: permissions, the gallery, the public folders, the folder
    /// listing of the file picker and the push token.
    /// </summary>
    public class FileService : IFileService
    {
        static readonly string[] permissions = { Android.Manifest.Permission.ReadExternalStorage, Android.Manifest.Permission.WriteExternalStorage };

        /// <summary>
        /// readOrWrite indexes the permissions: 0 checks read, 1 checks write.
        /// </summary>
        public bool CheckPermissions(int readOrWrite)
        {
            return ContextCompat.CheckSelfPermission(MainActivity.Current, permissions[readOrWrite]) == Android.Content.PM.Permission.Granted;
        }

        /// <summary>
        /// Returns true once the request is made; the answer arrives in MainActivity.
        /// </summary>
        public bool GetPhotosPermission()
        {
            ActivityCompat.RequestPermissions(MainActivity.Current, permissions, Constants.ANDROID_PERM_STORAGE_REQCODE);
            return true;
        }

        /// <summary>
        /// Photos are kept in Pictures, videos in Movies and other files in Documents.
        /// </summary>
        static string PublicFolder(FileType fileType)
        {
            var type = fileType == FileType.Videos ? Android.OS.Environment.DirectoryMovies
                : fileType == FileType.Photos ? Android.OS.Environment.DirectoryPictures : Android.OS.Environment.DirectoryDocuments;
            return Android.OS.Environment.GetExternalStoragePublicDirectory(type).AbsolutePath;
        }

        /// <summary>
        /// The gallery's photos or videos, as its picker offers them.
        /// </summary>
        public Task<List<File>> GetSelectedPhotos(FileType fileType)
        {
            return Task.FromResult(new DirectoryInfo(PublicFolder(fileType)).GetFiles().Where(x => x.IsVisible()).OrderBy(x => x.Name)
                .Select(x => new File { Path = x.FullName, Name = x.Name, Size = x.Length }).ToList());
        }

        public string GetPushToken()
        {
            return Firebase.Iid.FirebaseInstanceId.Instance.Token;
        }

        public void SavePhoto(string filename, string name)
        {
            System.IO.File.Copy(filename, Path.Combine(PublicFolder(FileType.Photos), name), true);
        }

        public void SaveVideo(string filename, string name)
        {
            System.IO.File.Copy(filename, Path.Combine(PublicFolder(FileType.Videos), name), true);
        }

        public void SavePhotoStream(Stream stream, FileType fileType, string name)
        {
            using (var target = System.IO.File.Create(Path.Combine(PublicFolder(fileType), name)))
                stream.CopyTo(target);
        }

        public void CleanUpTempFiles()
        {
            foreach (var temp in Directory.GetFiles(GetGalleryPath()))
                System.IO.File.Delete(temp);
        }

        /// <summary>
        /// Received photos and videos land in the cache first, then SavePhoto or SaveVideo puts them
        /// into the gallery.
        /// </summary>
        public string GetGalleryPath()
        {
            return Application.Context.CacheDir.AbsolutePath + "/";
        }

        public string GetDocumentPath()
        {
            return PublicFolder(FileType.Files) + "/";
        }

        public string GetAndroidRoot()
        {
            return Android.OS.Environment.ExternalStorageDirectory.AbsolutePath;
        }

        /// <summary>
        /// Lists dir, relative to the storage root. A trailing ".." climbs one folder and dir is
        /// rewritten to the folder listed. Hidden entries are left out. Null without permission.
        /// </summary>
        public List<File> GetFilesListForDirectory(ref string dir)
        {
            if (!CheckPermissions(0))
                return null;

            if (dir.EndsWith(".."))
            {
                var current = dir.Substring(0, dir.Length - 2).TrimEnd('/');
                dir = current.Contains('/') ? current.Substring(0, current.LastIndexOf('/')) : "";
            }

            var relative = dir;
            return new DirectoryInfo(GetAndroidRoot() + dir).GetFileSystemInfos().Where(x => x.IsVisible()).OrderBy(x => x.Name).Select(x => new File
            {
                Path = relative + "/" + x.Name,
                Name = x.Name,
                isDir = x is DirectoryInfo,
                Size = x is FileInfo file ? file.Length : 0
            }).ToList();
        }
    }
}
