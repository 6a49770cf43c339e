// Part of the phone stand-in: the phone's own services over a phone folder given on the command
// line: storage and gallery, contacts, the permissions prompt, push token, ads and log.
//   storage/            the storage root that the file picker browses
//   storage/Pictures    the gallery's photos; storage/Movies its videos; storage/Documents documents
//   cache/              where received files land before they are saved into the gallery
//   contacts.json       the phone's contacts; permissions.txt the granted permissions; pushtoken.txt
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using FileTransferApp.DepService;
using FileTransferApp.Helpers;
using FileTransferApp.Models;
using FileTransferApp.ViewModels;
using Newtonsoft.Json;
using Xamarin.Forms;
using File = FileTransferApp.Models.File;

namespace Phone
{
    public class PhoneFolder
    {
        public string Root { get; }
        public string Storage => Path.Combine(Root, "storage");
        public string Pictures => Path.Combine(Storage, "Pictures");
        public string Movies => Path.Combine(Storage, "Movies");
        public string Documents => Path.Combine(Storage, "Documents");
        public string Cache => Path.Combine(Root, "cache");

        /// <summary>Where files of the type are kept: photos and videos in the gallery, the rest in documents.</summary>
        public string For(FileType fileType) => fileType == FileType.Videos ? Movies : fileType == FileType.Photos ? Pictures : Documents;

        public PhoneFolder(string root)
        {
            Root = Path.GetFullPath(root);
            foreach (var dir in new[] { Pictures, Movies, Documents, Cache })
                Directory.CreateDirectory(dir);
        }
    }

    /// <summary>Permissions start not granted; a request asks on the screen and, on Allow, grants and
    /// sends PermissionGranted with its request code, as Android's activity result does.</summary>
    public class Permissions
    {
        readonly string file;
        readonly Screen screen;

        public Permissions(PhoneFolder folder, Screen screen)
        {
            file = Path.Combine(folder.Root, "permissions.txt");
            this.screen = screen;
        }

        public bool Has(string name) => System.IO.File.Exists(file) && System.IO.File.ReadAllLines(file).Contains(name);

        public void Request(string name, int requestCode)
        {
            if (Has(name)) return;
            screen.Ask("Allow the app to access your " + name + "?", new[] { "Allow", "Deny" }, answer =>
            {
                if (answer != 0) return;
                System.IO.File.AppendAllLines(file, new[] { name });
                MessagingCenter.Send(new PermissionMSG { Code = requestCode }, Constants.MSGS.PermissionGranted.ToString());
            });
        }
    }

    public class FileService : IFileService
    {
        readonly PhoneFolder folder;
        readonly Permissions permissions;

        public FileService(PhoneFolder folder, Permissions permissions)
        {
            this.folder = folder;
            this.permissions = permissions;
        }

        public bool CheckPermissions(int readOrWrite) => permissions.Has("files");

        public bool GetPhotosPermission()
        {
            permissions.Request("files", Constants.ANDROID_PERM_STORAGE_REQCODE);
            return permissions.Has("files");
        }

        /// <summary>The gallery's photos or videos, as the phone's picker would offer them.</summary>
        public Task<List<File>> GetSelectedPhotos(FileType fileType)
        {
            var dir = folder.For(fileType);
            return Task.FromResult(new DirectoryInfo(dir).GetFiles().Where(Visible).OrderBy(f => f.Name)
                .Select(f => new File { Path = f.FullName, Name = f.Name, Size = f.Length }).ToList());
        }

        public string GetPushToken()
        {
            var tokenFile = Path.Combine(folder.Root, "pushtoken.txt");
            if (!System.IO.File.Exists(tokenFile)) System.IO.File.WriteAllText(tokenFile, Guid.NewGuid().ToString("N"));
            return System.IO.File.ReadAllText(tokenFile).Trim();
        }

        void SaveInto(string targetDir, string filename, string name)
        {
            var target = Path.Combine(targetDir, name);
            if (Path.GetFullPath(filename) != target) System.IO.File.Copy(filename, target, true);
        }

        public void SavePhoto(string filename, string name) => SaveInto(folder.Pictures, filename, name);

        public void SaveVideo(string filename, string name) => SaveInto(folder.Movies, filename, name);

        public void SavePhotoStream(Stream stream, FileType fileType, string name)
        {
            var dir = folder.For(fileType);
            using (var target = System.IO.File.Create(Path.Combine(dir, name)))
                stream.CopyTo(target);
        }

        public void CleanUpTempFiles()
        {
            foreach (var temp in Directory.GetFiles(folder.Cache))
                System.IO.File.Delete(temp);
        }

        public string GetGalleryPath() => folder.Cache + "/";

        public string GetDocumentPath() => folder.Documents + "/";

        public string GetAndroidRoot() => folder.Storage;

        /// <summary>Lists dir (relative to the storage root); a trailing ".." climbs one folder and
        /// dir is rewritten to the folder listed. Hidden entries are left out. Null without permission.</summary>
        public List<File> GetFilesListForDirectory(ref string dir)
        {
            if (!permissions.Has("files")) return null;
            if (dir.EndsWith(".."))
            {
                var current = dir.Substring(0, dir.Length - 2).TrimEnd('/');
                dir = current.Contains('/') ? current.Substring(0, current.LastIndexOf('/')) : "";
            }
            var info = new DirectoryInfo(folder.Storage + dir);
            var relative = dir;
            return info.GetFileSystemInfos().Where(Visible).OrderBy(f => f.Name).Select(f => new File
            {
                Path = relative + "/" + f.Name,
                Name = f.Name,
                isDir = f is DirectoryInfo,
                Size = f is FileInfo file ? file.Length : 0
            }).ToList();
        }

        static bool Visible(FileSystemInfo fsi) => fsi.Exists && (fsi.Attributes & FileAttributes.Hidden) != FileAttributes.Hidden;
    }

    public class ContactService : IContactService
    {
        readonly string file;
        readonly Permissions permissions;

        public ContactService(PhoneFolder folder, Permissions permissions)
        {
            file = Path.Combine(folder.Root, "contacts.json");
            this.permissions = permissions;
        }

        public List<Contact> GetPlatformContacts() => System.IO.File.Exists(file)
            ? JsonConvert.DeserializeObject<List<Contact>>(System.IO.File.ReadAllText(file))
            : new List<Contact>();

        public bool CheckPermissions(int writeOrRead) => permissions.Has("contacts");

        public bool GetContactsPermission()
        {
            permissions.Request("contacts", Constants.ANDROID_PERM_CONTACTS_REQCODE);
            return permissions.Has("contacts");
        }

        public void SaveContacts(List<Contact> contacts)
        {
            var all = GetPlatformContacts();
            all.AddRange(contacts);
            System.IO.File.WriteAllText(file, JsonConvert.SerializeObject(all, Formatting.Indented));
        }
    }

    /// <summary>Stand-in for the ad network: each interstitial request is written to the log.</summary>
    public class AdsService : IAdsService
    {
        public bool ServerInterstitial(bool FAN)
        {
            Console.Error.WriteLine("[ads] interstitial requested" + (FAN ? " (FAN)" : ""));
            return true;
        }
    }

    public class GeneralUtils : IGeneralUtils
    {
        public void Log(string text) => Console.Error.WriteLine("[app] " + text);
    }
}
