/*
 * Moves files between phone processes through the data service and the S3 server. It checks the
 * bytes or text that arrive, the end screens, and the ad and analytics lines in each phone's log.
 * UploadingPhone takes one phone up to its reference number and then makes the receiver's lookup
 * itself over HTTP, so the upload tests need only one phone. Tests that delete the bucket or start
 * their own data service restore or stop it in finally, because the Servers fixture is shared by
 * the whole collection.
 */
using System.IO;
using System.Linq;
using Xunit;

namespace Phone.Tests
{
    [Collection("phones")]
    public class TransferTests
    {
        readonly Servers servers;

        public TransferTests(Servers servers) => this.servers = servers;

        [Fact]
        public void P5_P6_TwoPhotosGoFromPhoneAToPhoneBByteForByte()
        {
            using var a = servers.StartPhone("A");
            using var b = servers.StartPhone("B");
            // A fixed seed gives the same sizes and bytes on every run; each file holds 20000 to
            // 24999 bytes.
            var random = new System.Random(5);
            foreach (var name in new[] { "one.jpg", "two.jpg" })
            {
                var bytes = new byte[20000 + random.Next(5000)];
                random.NextBytes(bytes);
                a.PutFile("storage/Pictures/" + name, bytes);
            }
            var pictures = Path.Combine(a.Folder, "storage", "Pictures");
            a.ToHome();
            b.ToHome();
            // Send Photos, Next, then Send Photos again passes the Wi-Fi consent by hand, since a
            // new process shows it once.
            a.Tap("Send Photos");
            a.Tap("Next");
            a.Tap("Send Photos");
            a.Tap("Select Files");
            a.WaitFor("2 Files Selected");
            a.Tap("Next");
            var code = a.WaitForCode();

            b.Tap("Receive");
            b.Tap("Next");
            b.Tap("Receive");
            b.Type(code);
            b.Tap("Receive");
            // The waits are longer than the default 60 seconds because the transfer goes through
            // S3.
            a.WaitFor(System.TimeSpan.FromSeconds(90), "Sending 2 files finished");
            b.WaitFor(System.TimeSpan.FromSeconds(90), "Successfully received 2 files");
            foreach (var name in new[] { "one.jpg", "two.jpg" })
                Assert.Equal(File.ReadAllBytes(Path.Combine(pictures, name)), File.ReadAllBytes(Path.Combine(b.Folder, "storage", "Pictures", name)));
            a.WaitForLog("[ads] Google interstitial shown");
            b.WaitForLog("[ads] Google interstitial shown");
            a.Tap("Next");
            a.WaitFor("==== Home ====");
        }

        /// <summary>Two files of one name from two folders both arrive; a second transfer in the same
        /// session ends once on each phone; an ad timer that Previous starts on the code screen runs
        /// once. Both phones are side-loaded, so each ad the app asks for logs that it is blocked.</summary>
        [Fact]
        public void P5_P6_SameNamedFilesArriveApartAndASecondTransferEndsOnce()
        {
            using var a = servers.StartPhone("A2");
            using var b = servers.StartPhone("B2");
            a.PutFile("storage/Download/a/x.txt", System.Text.Encoding.UTF8.GetBytes("first"));
            a.PutFile("storage/Download/b/x.txt", System.Text.Encoding.UTF8.GetBytes("second"));
            a.PutFile("storage/Pictures/p.jpg", new byte[] { 1, 2, 3 });
            foreach (var phone in new[] { a, b })
            {
                // Naming this installer marks both phones as side-loaded, so their ads are blocked
                // and logged as such.
                phone.PutFile("installer.txt", System.Text.Encoding.UTF8.GetBytes("com.example.sideloader"));
                phone.ToHome();
            }
            a.TapPastWifiConsent("Send Files", "==== ChooseFiles ====");
            a.Tap("Select Files");
            // For each folder: go into Download and then that folder, check its x.txt, and go up
            // twice to the root.
            foreach (var folder in new[] { "a", "b" })
            {
                a.Tap("<folder> Download");
                a.Tap("<folder> " + folder);
                a.Tap("<unchecked> <file> x.txt");
                a.Tap("<folder> ..");
                a.Tap("<folder> ..");
            }
            a.WaitFor("2 Selected");
            a.Tap("Continue");
            a.WaitFor("2 Files Selected");
            a.Tap("Next");
            var code = a.WaitForCode();
            b.TapPastWifiConsent("Receive", "==== EnterRefID ====");
            b.Tap("Previous");
            // The stopwatch starts at Previous, the tap that starts the ad timer on B.
            var sincePrevious = System.Diagnostics.Stopwatch.StartNew();
            b.Tap("Receive");
            b.Type(code);
            b.Tap("Receive");
            a.WaitFor(System.TimeSpan.FromSeconds(90), "Sending 2 files finished");
            b.WaitFor(System.TimeSpan.FromSeconds(90), "Successfully received 2 files");
            Assert.Equal("first", File.ReadAllText(Path.Combine(b.Folder, "storage", "Documents", "x.txt")));
            // Both files land in Documents; the second x.txt gets "-1" before its extension.
            Assert.Equal("second", File.ReadAllText(Path.Combine(b.Folder, "storage", "Documents", "x-1.txt")));

            a.Tap("Next");
            a.TapPastWifiConsent("Send Photos", "==== ChooseFiles ====");
            a.Tap("Select Files");
            a.WaitFor("1 Files Selected");
            a.Tap("Next");
            code = a.WaitForCode();
            // B's Next leaves the success screen, as A's Next does.
            b.Tap("Next");
            b.Tap("Receive");
            b.Type(code);
            b.Tap("Receive");
            a.WaitFor(System.TimeSpan.FromSeconds(90), "Sending 1 files finished");
            b.WaitFor(System.TimeSpan.FromSeconds(90), "Successfully received 1 files");
            // The test waits until 65 seconds have passed since Previous, so that a timer firing
            // more than once would show in the count.
            var left = System.TimeSpan.FromSeconds(65) - sincePrevious.Elapsed;
            if (left > System.TimeSpan.Zero) System.Threading.Thread.Sleep(left);
            // The text is counted by splitting on it; two occurrences give three parts, minus one.
            int Ads(PhoneDriver phone) => phone.LogText.Split("Ad Blocked by installerID").Length - 1;
            // B has one blocked ad more than A, which is what the ad timer adds.
            Assert.Equal(2, Ads(a));
            Assert.Equal(3, Ads(b));
            // After the wait, B still shows the second transfer's success screen.
            Assert.Contains("Successfully received 1 files", b.Screen);
        }

        [Fact]
        public void P5_JobFoldersStartWithTheTwentyFourHourTime()
        {
            // Times are written as yyyyMMddHHmm on a 24-hour clock: 3:30 PM gives 1530.
            Assert.Equal("202612161530", FileTransferApp.Helpers.Extensions.DateTimeExt.GetDTTM(new System.DateTime(2026, 12, 16, 15, 30, 0)));
        }

        /// <summary>Phone A picks one photo and shows its reference number; the receiver's lookup
        /// (as phone B's Receive makes it) pushes StartUpload to A. An installer given is the one the
        /// phone names for the app.</summary>
        PhoneProcess UploadingPhone(string name, string cvDataUrl = null, string installer = null)
        {
            // Each call starts a new process, which the caller must dispose.
            var a = servers.StartPhone(name, cvDataUrl);
            a.PutFile("storage/Pictures/only.jpg", new byte[] { 1, 2, 3, 4 });
            if (installer != null) a.PutFile("installer.txt", System.Text.Encoding.UTF8.GetBytes(installer));
            a.ToHome();
            a.TapPastWifiConsent("Send Photos", "==== ChooseFiles ====");
            a.Tap("Select Files");
            a.WaitFor("1 Files Selected");
            a.Tap("Next");
            var code = a.WaitForCode();
            using var http = new System.Net.Http.HttpClient();
            // This GET to /jobs/{code} makes the same lookup that phone B's Receive makes, and it
            // sends StartUpload to A.
            http.GetStringAsync($"{cvDataUrl ?? servers.CVDataUrl}/jobs/{code}?pushToken=receiver&deviceType=Android").Wait();
            a.WaitFor("==== UploadFiles ====");
            return a;
        }

        /// <summary>Facebook's interstitial when the settings ask for it; none, and the event that
        /// says why, when the app store did not install the app.</summary>
        [Fact]
        public void P10_AdsAfterAnUploadFollowTheSettingsAndTheInstaller()
        {
            // A separate service whose settings turn ads on and ask for the FAN interstitial.
            var service = servers.ServiceWithSettings("fan", "[{\"SettingID\":\"FTW_Android_ShowAds\",\"Value\":\"true\"},{\"SettingID\":\"FTW_Android_UseFAN\",\"Value\":\"true\"}]", out var url);
            try
            {
                using var fan = UploadingPhone("fan", url);
                // Both phones use that service; the second phone differs only in its installer.
                using var sideLoaded = UploadingPhone("side-loaded", url, "com.example.sideloader");
                fan.WaitFor(System.TimeSpan.FromSeconds(60), "Sending 1 files finished");
                fan.WaitForLog("[ads] Facebook interstitial shown: FAN_INTERSTITIAL_PLACEMENT");
                sideLoaded.WaitFor(System.TimeSpan.FromSeconds(60), "Sending 1 files finished");
                sideLoaded.WaitForLog("[analytics] Ad Blocked by installerID");
                Assert.DoesNotContain("Google interstitial", fan.LogText);
                // The side-loaded phone logs no ad at all, only the analytics event.
                Assert.DoesNotContain("[ads]", sideLoaded.LogText);
            }
            finally
            {
                service.Stop();
            }
        }

        [Fact]
        public void P5_AFailedUploadIsQueuedAgain()
        {
            // With the bucket gone, the upload cannot succeed until it is created again.
            servers.DeleteBucket();
            try
            {
                using var a = UploadingPhone("retry");
                // This sleep gives the upload time to fail before the bucket comes back.
                System.Threading.Thread.Sleep(2000);
                servers.CreateBucket();
                a.WaitFor(System.TimeSpan.FromSeconds(60), "Sending 1 files finished");
            }
            finally
            {
                // Any error is swallowed, so the finally block cannot replace the test's own
                // failure.
                try { servers.CreateBucket(); } catch { }
            }
        }

        [Fact]
        public void P5_CancelAsksThenHaltsTheJob()
        {
            // The missing bucket keeps the upload from finishing before Cancel is tapped.
            servers.DeleteBucket();
            try
            {
                using var a = UploadingPhone("cancel");
                a.Tap("Cancel");
                a.WaitFor("? Are you sure?: Transfer will be canceled");
                a.Tap("Yes");
                a.WaitFor("==== Home ====");
                servers.CreateBucket();
                // An upload already under way may still end, but the halted job never reports finishing.
                System.Threading.Thread.Sleep(15000);
                // After 15 seconds, the screen must still start with Home.
                Assert.StartsWith("==== Home ====", a.Screen);
            }
            finally
            {
                try { servers.CreateBucket(); } catch { }
            }
        }
    }
}
