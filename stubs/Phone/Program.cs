// The phone stand-in: the device that runs the phone app on this machine. It launches the app's
// Android head on the Android stand-in as Android does, and shows a text screen.
// Usage: Phone PHONE_FOLDER      (the log goes to standard error)
using System;
using System.IO;
using System.Reflection;
using Android.App;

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
            var loop = new MainLoop();
            var screen = new Screen(output);
            var device = new PhoneDevice(phoneFolder, loop, screen);
            Environment.SetEnvironmentVariable("PHONE_STORAGE_DIR", device.Folder);
            loop.Idle = screen.Refresh;
            loop.Start();
            loop.Send(_ => ActivityThread.Main(device, Assembly.Load("FileTransferApp.Droid")), null);
            return line =>
            {
                var keepGoing = true;
                loop.Send(_ => keepGoing = screen.Command(line), null);
                return keepGoing;
            };
        }
    }
}
