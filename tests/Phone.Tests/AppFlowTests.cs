using System;
using System.IO;
using System.Linq;
using Xunit;

namespace Phone.Tests
{
    /// <summary>Jobs P1-P3, P9, P10 of a locked phone, each through App as the phone stand-in starts it.</summary>
    [Collection("phones")]
    public class AppFlowTests
    {
        /// <summary>
        /// Comes from the "phones" collection, so all tests in it share the same servers. Each
        /// phone is disposed when its test ends.
        /// </summary>
        readonly Servers servers;

        public AppFlowTests(Servers servers) => this.servers = servers;

        [Fact]
        public void P1_StartLoadsSettingsAndGoesFromWelcomeToHome()
        {
            using var phone = servers.StartPhone("start");
            // Every permission the app asks for is granted before it starts, so no permission
            // screen comes between Welcome and Home.
            phone.PutFile("permissions.txt", System.Text.Encoding.UTF8.GetBytes(string.Join("\n", "android.permission.READ_CONTACTS",
                "android.permission.WRITE_CONTACTS", "android.permission.READ_EXTERNAL_STORAGE", "android.permission.WRITE_EXTERNAL_STORAGE")));
            phone.Start();
            phone.WaitFor("==== Welcome ====", "(busy)", "Contacts & File Transfer Wizard");
            phone.WaitFor("==== Home ====", "[1] Send Photos", "Unlock Unlimited");
            phone.WaitForLog("[analytics] Settings applied Unlocked=False, CollectReviews=False");
        }

        [Fact]
        public void P2_PermissionScreensStayUntilGrantedAndMoveOnByThemselves()
        {
            using var phone = servers.StartPhone("permissions");
            phone.Start();
            phone.WaitFor("Contacts Permission");
            phone.Tap("Next");
            phone.Tap("Deny");
            // Denying leaves the contacts screen in place. A second Next shows the note and asks
            // again.
            phone.WaitFor("Please allow this app to access your contacts", "[1] Next");
            // Always Light here, whatever the machine uses; a real platform reports the system
            // theme.
            phone.Tap("Next");
            phone.WaitFor("(note) Contacts permission is needed to continue.", "? Allow the app to access your contacts?");
            phone.Tap("Allow");
            // After Allow the app moves on to the file permission screen with no tap.
            phone.WaitFor("Permissions", "Please allow this app to access your files");
            phone.Tap("Next");
            phone.Tap("Allow");
            phone.WaitFor("==== Home ====");
        }

        [Fact]
        public void P3_GalleryPicksKeepTheFreeLimitsAndAnEmptyPickIsRefused()
        {
            using var phone = servers.StartPhone("gallery");
            // 22 photos plus big.jpg make 23 gallery files. The alert says 3 were excluded, which
            // leaves 20 selected.
            for (int i = 0; i < 22; i++)
                phone.PutFile($"storage/Pictures/p{i:00}.jpg", new byte[] { 1, 2, 3 });
            // SetLength makes the file one byte over 10,000,000 without writing its bytes.
            using (var big = File.OpenWrite(phone.PutFile("storage/Pictures/big.jpg", new byte[0])))
                big.SetLength(10000001);
            phone.ToHome();
            phone.Tap("Send Photos");
            phone.WaitFor("You are not on WiFi");
            phone.Tap("Next");
            phone.Tap("Send Photos");
            phone.WaitFor("==== ChooseFiles ====", "0 Files Selected");
            phone.Tap("Next");
            // Next with nothing picked gives an alert rather than moving on.
            phone.WaitFor("? 0 Files selected: Please select files to proceed");
            phone.Tap("Ok");
            phone.Tap("Select Files");
            phone.WaitFor("? Free Version Limitation: 3 files were excluded, unlock full version to lift all limitations");
            phone.Tap("Ok");
            phone.WaitFor("20 Files Selected");
            // A pick that fails, here for want of the gallery folder, leaves the app no longer busy.
            Directory.Delete(Path.Combine(phone.Folder, "storage", "Pictures"), true);
            phone.Tap("Select Files");
            phone.WaitForLog("DirectoryNotFoundException");
            // This gives a late refresh time to print before the test checks that the busy sign is
            // gone.
            System.Threading.Thread.Sleep(1000);
            Assert.DoesNotContain("(busy)", phone.Screen);
        }

        [Fact]
        public void P3_FilePickerBrowsesFoldersTogglesSelectsAllAndContinues()
        {
            using var phone = servers.StartPhone("picker");
            phone.PutFile("storage/Download/a.txt", new byte[] { 1 });
            phone.PutFile("storage/Download/b.txt", new byte[] { 1, 2 });
            // A name that starts with a dot must not be listed.
            phone.PutFile("storage/Download/.hidden", new byte[] { 3 });
            phone.ToHome();
            phone.Tap("Send Files");
            phone.Tap("Next");
            phone.Tap("Send Files");
            phone.Tap("Select Files");
            phone.WaitFor("==== AndroidFileSelectModal ====", "0 Selected");
            // The storage root has no parent entry.
            Assert.DoesNotContain("..", phone.Screen);
            phone.Tap("<folder> Download");
            var listing = phone.WaitFor("<folder> ..", "<unchecked> <file> a.txt", "<unchecked> <file> b.txt");
            Assert.DoesNotContain(".hidden", listing);
            phone.Tap("<unchecked> <file> a.txt");
            phone.WaitFor("1 Selected", "<checked> <file> a.txt");
            phone.Tap("<checked> <file> a.txt");
            phone.WaitFor("0 Selected", "<unchecked> <file> a.txt");
            phone.Tap("Select All");
            phone.WaitFor("2 Selected", "<checked> <file> b.txt");
            phone.Tap("<folder> ..");
            // Going up from Download returns to the root, which lists Download again and has no
            // "..".
            phone.WaitUntil(TimeSpan.FromSeconds(30), s => s.Contains("<folder> Download") && !s.Contains("<folder> .."), "the storage root");
            phone.Tap("Continue");
            phone.WaitFor("==== ChooseFiles ====", "2 Files Selected");
            // Without the storage permission the picker says so and closes.
            File.WriteAllText(Path.Combine(phone.Folder, "permissions.txt"), "android.permission.READ_CONTACTS\nandroid.permission.WRITE_CONTACTS\n");
            phone.Tap("Select Files");
            phone.WaitFor("? Permission Needed: You have not granted the app permission");
            phone.Tap("Ok");
            phone.WaitFor("==== ChooseFiles ====", "0 Files Selected");
        }

        [Fact]
        public void P9_UnlockThroughTheStoreStaysLockedWhenUnpaid()
        {
            using var phone = servers.StartPhone("locked");
            phone.ToHome();
            phone.Tap("Send Contacts");
            // On a locked phone, Send Contacts opens the unlock modal instead of the contacts
            // flow.
            phone.WaitFor("==== UnlockModal ====", "Unlock 1.99", "Restore Purchase");
            phone.Tap("Unlock 1.99");
            phone.Tap("Restore Purchase");
            phone.Tap("Privacy Policy");
            phone.Tap("Close");
            phone.WaitFor("==== Home ====", "Unlock Unlimited");
            phone.WaitForLog("[launcher] open http://apps.example/file-transfer-privacy-policy/");
            // With "Unlocked=False" removed, any other "Unlocked" left in the log would mean the
            // app was unlocked.
            Assert.DoesNotContain("Unlocked", phone.LogText.Replace("Unlocked=False", ""));
        }

        [Fact]
        public void P10_RateOpensTheStoreAddress()
        {
            using var phone = servers.StartPhone("rate");
            phone.ToHome();
            phone.Tap("Rate This App");
            phone.WaitForLog("[launcher] open https://play.google.com/store/apps/details?id=com.example.filetransfer");
        }
    }
}
