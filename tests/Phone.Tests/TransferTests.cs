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
            var pictures = Path.Combine(a.Folder, "storage", "Pictures");
            Directory.CreateDirectory(pictures);
            var random = new System.Random(5);
            foreach (var name in new[] { "one.jpg", "two.jpg" })
            {
                var bytes = new byte[20000 + random.Next(5000)];
                random.NextBytes(bytes);
                File.WriteAllBytes(Path.Combine(pictures, name), bytes);
            }
            a.ToHome();
            b.ToHome();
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
            a.WaitFor(System.TimeSpan.FromSeconds(90), "Sending 2 files finished");
            b.WaitFor(System.TimeSpan.FromSeconds(90), "Successfully received 2 files");
            foreach (var name in new[] { "one.jpg", "two.jpg" })
                Assert.Equal(File.ReadAllBytes(Path.Combine(pictures, name)), File.ReadAllBytes(Path.Combine(b.Folder, "storage", "Pictures", name)));
        }
    }
}
