/*
 * Drives the shared in-process phone and separate phone processes through contacts transfer, help,
 * the contact form and the remote settings, and checks each printed screen and the files that
 * result. All tests here share one Servers fixture through the "phones" collection. That shared
 * fixture carries the in-process phone, its unlock state and the process-wide environment
 * variables over from test to test. UnlockedPhone goes through the purchase only while the app is
 * still locked. Data services started with ServiceWithSettings are stopped in finally blocks.
 */
using System;
using System.IO;
using System.Linq;
using FileTransferApp.Pages;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Plugin.InAppBilling;
using Xamarin.Forms;
using Xunit;

namespace Phone.Tests
{
    /// <summary>Jobs P7, P8, P10 (help), P11 and the rules of the remote settings.</summary>
    [Collection("phones")]
    public class ContactsTests
    {
        /// <summary>
        /// The fixture shared by every test in the "phones" collection; xUnit passes it to the
        /// constructor.
        /// </summary>
        readonly Servers servers;

        public ContactsTests(Servers servers) => this.servers = servers;

        /// <summary>The in-process phone, bought through the billing stand-in by this test's own call.</summary>
        InProcessPhone UnlockedPhone()
        {
            var phone = servers.InProcess;
            // IsFullyUnlocked is read from a static, so once one test has bought the unlock, later
            // calls skip the purchase screens.
            if (!FileTransferApp.Helpers.Utils.CVBilling.IsFullyUnlocked)
            {
                // The purchase is recorded first, so it is already there when Unlock 1.99 is
                // tapped.
                CrossInAppBilling.Current.RecordPurchaseForTest("unlockunlimited");
                // Send, unlike Tap, does not wait for the label to show, so Previous goes out
                // whatever screen the shared phone is on.
                phone.Send("Previous");
                phone.Tap("Unlock Unlimited");
                phone.Tap("Unlock 1.99");
                phone.WaitFor("? Enjoy full experience: Unlock Successful");
                phone.Tap("Ok");
                phone.WaitFor("==== Home ====");
            }
            return phone;
        }

        [Fact]
        public void P7_P8_PickedContactsGoToAnotherPhoneByTheirCode()
        {
            var sender = servers.InProcess;
            // The contacts provider's raw contacts: Cy's name parts hold one letter, so his display
            // name is listed; Nora has no phone, so she is not.
            object Raw(int id, string display, string given, string family, string phone = null, string type = null) => new
            {
                _id = id,
                data = new object[] { new { _id = id * 10, mimetype = "vnd.android.cursor.item/name", display_name = display, data2 = given, data3 = family } }
                    .Concat(phone == null ? new object[0] : new object[] { new { _id = id * 10 + 1, mimetype = "vnd.android.cursor.item/phone_v2", data1 = phone, data2 = type } })
            };
            // Raw gives each contact a name row with _id id*10 and, when a phone is given, a phone
            // row with id*10+1; for example, id 2 gives rows 20 and 21. The file must exist before
            // the picker opens.
            File.WriteAllText(Path.Combine(sender.Folder, "contacts.json"), JsonConvert.SerializeObject(new[]
            {
                Raw(1, "Bob Stone", "Bob", "Stone", "555-0101", "2"),
                Raw(2, "Anna Berg", "Anna", "Berg", "555-0102", "1"),
                Raw(3, "Adam Ek", "Adam", "Ek", "555-0103", "2"),
                Raw(4, "Cy Twombly", "C", null, "555-0104", "3"),
                Raw(5, "Nora Nophone", "Nora", "Nophone"),
            }));
            // Called for its effect alone: it returns the same shared phone as sender, now
            // unlocked.
            UnlockedPhone();
            sender.TapPastWifiConsent("Send Contacts", "==== PickContacts ====");
            // WaitFor only checks that each text is somewhere on the screen, not their order.
            var list = sender.WaitFor("-- A --", "[ ] Adam Ek", "[ ] Anna Berg", "-- B --", "[ ] Bob Stone", "-- C --", "[ ] Cy Twombly");
            Assert.DoesNotContain("Nora", list);
            // Buttons print as "] label", so the absence of this text means Next is hidden while
            // nothing is picked.
            Assert.DoesNotContain("] Next", list);
            sender.Tap("[ ] Anna Berg");
            sender.WaitFor("[x] Anna Berg", "] Next");
            sender.Tap("Select All");
            sender.WaitFor("[x] Adam Ek", "[x] Anna Berg", "[x] Bob Stone");
            sender.Tap("Clear");
            // WaitUntil is used because WaitFor cannot check that a text is gone; Clear must both
            // uncheck the rows and hide Next.
            sender.WaitUntil(TimeSpan.FromSeconds(30), s => s.Contains("[ ] Bob Stone") && !s.Contains("] Next"), "nothing picked");
            sender.Tap("[ ] Anna Berg");
            sender.Tap("[ ] Bob Stone");
            sender.Tap("Next");
            // The code is the first trimmed screen line of exactly six digits.
            var code = sender.WaitForCode();

            // A separate process with its own folder; the using declaration kills it when the test
            // ends.
            using var receiver = servers.StartPhone("contacts-receiver");
            receiver.ToHome();
            receiver.TapPastWifiConsent("Receive", "==== EnterRefID ====");
            // Receive with the entry still empty is refused with the same message as a wrong code.
            receiver.Tap("Receive");
            receiver.WaitFor("? Please try again: Invalid code");
            receiver.Tap("Ok");
            // Type sends the first entry's id followed by the text.
            receiver.Type("999999");
            receiver.Tap("Receive");
            receiver.WaitFor("? Please try again: Invalid code");
            receiver.Tap("Ok");
            receiver.Type(code);
            receiver.Tap("Receive");
            // Only the two rows picked after Clear are counted.
            receiver.WaitFor("? Contacts Received: Received 2 contacts");
            receiver.Tap("Ok");
            receiver.WaitFor("? Feedback: Did you like this app?");
            // Only each raw contact's data array is kept for the checks.
            var saved = JArray.Parse(File.ReadAllText(Path.Combine(receiver.Folder, "contacts.json"))).Select(raw => raw["data"]).ToList();
            Assert.Equal(2, saved.Count);
            // The name row is expected first and the phone row second, with the number and its
            // type as sent.
            Assert.Contains(saved, rows => (string)rows[0]["display_name"] == "Anna Berg" && (string)rows[1]["data1"] == "555-0102" && (string)rows[1]["data2"] == "1");
        }

        [Fact]
        public void P10_HelpOpensItsWebAddressOnceUnlocked()
        {
            // The unlock comes first because the test name ties the help page to the unlocked
            // state.
            var phone = UnlockedPhone();
            phone.Send("Previous");
            // Visiting Receive and going back passes the Wi-Fi consent, if it shows, before Help
            // is tapped.
            phone.TapPastWifiConsent("Receive", "==== EnterRefID ====");
            phone.Tap("Previous");
            phone.Tap("Help");
            phone.WaitFor("==== HelpModal ====", "web page http://help.example/ftw");
            phone.Tap("Close");
            phone.WaitFor("==== Home ====");
        }

        [Fact]
        public void P11_ContactUsRefusesABadAddressAndSendsAGoodOne()
        {
            var phone = servers.InProcess;
            phone.Send("Previous");
            // The modal is pushed directly on the main thread, which only works because this phone
            // runs in the test process.
            Device.BeginInvokeOnMainThread(() => Application.Current.MainPage.Navigation.PushModalAsync(new ContactUsModal()));
            phone.WaitFor("==== ContactUsModal ====", "Your eMail Addeess: ", "Your Message: ");
            // Lines of the form "id text" fill an entry directly, the same form Type builds.
            phone.Send("1 not-an-address");
            phone.Send("2 Hello there");
            phone.Tap("Send Message");
            phone.WaitFor("? Invalid email or message: Please provide a vaild email address and message");
            phone.Tap("Ok");
            phone.Send("1 me@example.info");
            // With the data service out of reach the message is not sent, and the user is told so.
            Environment.SetEnvironmentVariable("CVDATA_URL", "http://127.0.0.1:" + Servers.FreePort());
            phone.Tap("Send Message");
            phone.WaitFor("? Error: Your message could not be sent, please try again later");
            // Restored before the retry, so the same message now reaches the shared service, and
            // later tests in this process see the normal address again.
            Environment.SetEnvironmentVariable("CVDATA_URL", servers.CVDataUrl);
            phone.Tap("Ok");
            phone.Tap("Send Message");
            phone.WaitFor("? Thank you: Your message was sent, we will get back to you within 24 hours");
            phone.Tap("Ok");
            phone.WaitFor("==== Home ====");
            // Single fails if the refused attempt had also left a mail with this message in the
            // outbox.
            var mail = Directory.GetFiles(servers.Outbox).Select(File.ReadAllText).Single(m => m.Contains("Hello there"));
            Assert.Contains("me@example.info", mail);
            Assert.Contains("support@filetransfer.example", mail);
        }

        [Fact]
        public void SettingsUnlockingForFreeTurnOnReviewsAndTheReviewScreenOnce()
        {
            // A second data service on its own port, serving only these three settings.
            var service = servers.ServiceWithSettings("free", "[{\"SettingID\":\"FTW_Android_FreePercent\",\"Value\":\"100\"},{\"SettingID\":\"FTW_Android_ShowCat\",\"Value\":\"true\"},{\"SettingID\":\"FTW_Android_CollectReviews\",\"Value\":\"true\"}]", out var url);
            try
            {
                using var phone = servers.StartPhone("free", url);
                // One picture, so Select Files gives exactly 1 file.
                phone.PutFile("storage/Pictures/p.jpg", new byte[] { 1 });
                phone.ToHome();
                // Waiting for this log line makes sure the settings are in effect before the
                // free-version checks.
                phone.WaitForLog("[analytics] Settings applied Unlocked=True, CollectReviews=True");
                phone.TapPastWifiConsent("Send Photos", "==== ChooseFiles ====");
                Assert.DoesNotContain("Free Version Limitation", phone.WaitFor("0 Files Selected"));
                phone.Tap("Select Files");
                phone.WaitFor("1 Files Selected");
                phone.Tap("Next");
                // Next leads to the review screen first.
                phone.WaitFor("==== Cat ====", "Rate This App");
                phone.Tap("Previous");
                // Coming back and pressing Next again goes straight to the reference number, so
                // the review screen is shown only once.
                phone.Tap("Next");
                phone.WaitFor("==== ShowRefNo ====");
            }
            finally
            {
                service.Stop();
            }
        }
    }
}
