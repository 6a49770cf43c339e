// Part of the phone stand-in: the device under the Android stand-in. It keeps its storage and state
// in the phone folder given on the command line, runs the main loop, shows questions and notes on
// the text screen and puts in the Xamarin.Forms platform services.
//   storage/            the shared storage that the file picker browses
//   storage/Pictures    the gallery's photos; storage/Movies its videos; storage/Documents documents
//   cache/              the app's cache, where received files land before they go to the gallery
//   contacts.json       the contacts provider's raw contacts; permissions.txt the granted permissions
//   installer.txt       the app's installer (the app store's without it); pushtoken.txt the push token
using System;
using System.IO;
using Android.App;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace Phone
{
    public class PhoneDevice : IDevice
    {
        readonly MainLoop loop;
        readonly Screen screen;

        public string Folder { get; }

        public PhoneDevice(string folder, MainLoop loop, Screen screen)
        {
            Folder = Path.GetFullPath(folder);
            this.loop = loop;
            this.screen = screen;
            foreach (var dir in new[] { "storage/Pictures", "storage/Movies", "storage/Documents", "cache" })
                Directory.CreateDirectory(Path.Combine(Folder, dir));
        }

        public void Post(Action action) => loop.Post(action);

        public void Ask(string text, string[] options, Action<int> answer) => screen.Ask(text, options, answer);

        public void Show(string text) => screen.Note(text);

        public void InitForms()
        {
            Device.PlatformServices = new FormsPlatform(loop, Path.Combine(Folder, "appstore"));
            DependencyService.RegisterSingleton<ISystemResourcesProvider>(new SystemResources());
        }
    }
}
