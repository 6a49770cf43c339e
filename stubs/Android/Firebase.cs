// Stand-in for Firebase messaging (Firebase.Iid, Firebase.Messaging): the push token, kept in the
// phone folder's pushtoken.txt, and the delivery of the pushes sent to it. The push server is the
// data service that the setting CVDATA_URL names; each push goes to the app's messaging service,
// the manifest's service for com.google.firebase.MESSAGING_EVENT.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Threading;
using Android.App;
using Newtonsoft.Json;

namespace Firebase.Iid
{
    public class FirebaseInstanceId : Java.Lang.Object
    {
        public static FirebaseInstanceId Instance { get; } = new FirebaseInstanceId();

        public string Token
        {
            get
            {
                var file = Path.Combine(ActivityThread.Device.Folder, "pushtoken.txt");
                if (!File.Exists(file)) File.WriteAllText(file, Guid.NewGuid().ToString("N"));
                return File.ReadAllText(file).Trim();
            }
        }
    }
}

namespace Firebase.Messaging
{
    public class RemoteMessage : Java.Lang.Object
    {
        readonly Notification notification;

        internal RemoteMessage(string body) => notification = new Notification { Body = body };

        public Notification GetNotification() => notification;

        public class Notification : Java.Lang.Object
        {
            public string Body { get; internal set; }
        }
    }

    public class FirebaseMessagingService : Service
    {
        /// <summary>Called on a worker thread for each push.</summary>
        public virtual void OnMessageReceived(RemoteMessage message) { }

        /// <summary>Polls the push server each second for this phone's pushes.</summary>
        internal static void StartDelivery()
        {
            var type = ActivityThread.Component("service", "com.google.firebase.MESSAGING_EVENT");
            if (type == null) return;
            var service = (FirebaseMessagingService)Activator.CreateInstance(type);
            var url = (Environment.GetEnvironmentVariable("CVDATA_URL") ?? "").TrimEnd('/') + "/push/" + Iid.FirebaseInstanceId.Instance.Token;
            var http = new HttpClient();
            new Thread(() =>
            {
                while (true)
                {
                    Thread.Sleep(1000);
                    try
                    {
                        foreach (var body in JsonConvert.DeserializeObject<List<string>>(http.GetStringAsync(url).Result))
                            service.OnMessageReceived(new RemoteMessage(body));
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
