using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using CVData.Client;
using CVData.Contracts.Models;
using CVData.Contracts.Models.S3;
using FileTransferApp.ViewModels.ViewPages;
using Microsoft.AppCenter.Crashes;
using Newtonsoft.Json;

namespace FileTransferApp.Helpers.Utils
{
    /// <summary>The app's calls to the data service. A failure gives null, which the callers check.</summary>
    public static class CVDataClient
    {
        static async Task<T> Try<T>(Func<Task<T>> call) where T : class
        {
            try
            {
                return await call();
            }
            catch (Exception ex)
            {
                Crashes.TrackError(ex);
                return null;
            }
        }

        public static Task<List<SettingData>> GetSettingsStartingWith(string prefix) =>
            Try(() => CVDataServiceClient.GetAsync<List<SettingData>>("/settings?prefix=" + Uri.EscapeDataString(prefix)));

        public static Task<S3JobData> InserBinaryS3JobAsync(S3JobData job) =>
            Try(() => CVDataServiceClient.PostAsync<S3JobData>("/jobs", job));

        /// <summary>Finds the job by its reference number and records this phone as its receiver.</summary>
        public static Task<S3JobData> ReceiveJobBinary(string refId, string pushToken, string deviceType) =>
            Try(() => CVDataServiceClient.GetAsync<S3JobData>("/jobs/" + Uri.EscapeDataString(refId) + "?pushToken=" + Uri.EscapeDataString(pushToken ?? "") + "&deviceType=" + Uri.EscapeDataString(deviceType)));

        /// <summary>Stores the file and returns the code it is received by.</summary>
        public static Task<string> InsertBinaryFileAsync(BinaryFiletransferData data) =>
            Try(() => CVDataServiceClient.PostAsync<string>("/files", data));

        /// <summary>The contacts sent under the code: zipped JSON of the selected ContactVMs, as ShowRefNoVM sends them.</summary>
        public static Task<List<ContactVM>> ReceiveBinary(string code) => Try(async () =>
        {
            var data = await CVDataServiceClient.GetAsync<BinaryFiletransferData>("/files/" + Uri.EscapeDataString(code));
            return data == null ? null : JsonConvert.DeserializeObject<List<ContactVM>>(Zipper.Unzip(data.File));
        });

        public static Task<string> SendEmailAsync(SendEmailData email) =>
            Try(() => CVDataServiceClient.PostAsync<string>("/emails", email));
    }
}
