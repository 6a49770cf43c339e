// The phone stand-in: runs the phone app on this machine. It does the platform's part (Forms
// platform services over a main loop), shows a text screen, and gives the app the phone's services
// over a phone folder. It polls the data service (setting CVDATA_URL) for pushes to its own token.
// Usage: Phone PHONE_FOLDER      (the log goes to standard error)
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Threading;
using FileTransferApp;
using FileTransferApp.DepService;
using FileTransferApp.Helpers;
using FileTransferApp.ViewModels;
using Newtonsoft.Json;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace Phone
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            var command = Start(args[0], Console.Out);
            string line;
            while ((line = Console.ReadLine()) != null && command(line)) { }
        }

        /// <summary>Starts the app on a phone over the folder; screens go to output. Returns what
        /// carries out a line typed by the user (false once the user quits).</summary>
        public static Func<string, bool> Start(string phoneFolder, TextWriter output)
        {
            var folder = new PhoneFolder(phoneFolder);
            Environment.SetEnvironmentVariable("PHONE_STORAGE_DIR", folder.Root);
            var loop = new MainLoop();
            var screen = new Screen(output);
            loop.Idle = screen.Refresh;
            loop.Start();
            loop.Send(_ =>
            {
                Device.PlatformServices = new FormsPlatform(loop, Path.Combine(folder.Root, "appstore"));
                DependencyService.RegisterSingleton<ISystemResourcesProvider>(new SystemResources());
                var permissions = new Permissions(folder, screen);
                var files = new FileService(folder, permissions);
                DependencyService.RegisterSingleton<IFileService>(files);
                DependencyService.RegisterSingleton<IContactService>(new ContactService(folder, permissions));
                DependencyService.RegisterSingleton<IAdsService>(new AdsService());
                DependencyService.RegisterSingleton<IGeneralUtils>(new GeneralUtils());
                new App();
                PollPushes(loop, files.GetPushToken());
            }, null);
            return line =>
            {
                var keepGoing = true;
                loop.Send(_ => keepGoing = screen.Command(line), null);
                return keepGoing;
            };
        }

        /// <summary>Each push to this phone's token arrives as the app's message of that name.</summary>
        static void PollPushes(MainLoop loop, string token)
        {
            var http = new HttpClient();
            var url = (Environment.GetEnvironmentVariable("CVDATA_URL") ?? "").TrimEnd('/') + "/push/" + token;
            new Thread(() =>
            {
                while (true)
                {
                    Thread.Sleep(1000);
                    try
                    {
                        foreach (var message in JsonConvert.DeserializeObject<List<string>>(http.GetStringAsync(url).Result))
                            if (message == Constants.MSGS.StartUpload.ToString())
                                loop.Post(() => MessagingCenter.Send(new BaseVM(), Constants.MSGS.StartUpload.ToString()));
                    }
                    catch (Exception ex)
                    {
                        Console.Error.WriteLine("[push] " + ex.Message);
                    }
                }
            }) { IsBackground = true }.Start();
        }
    }
}
