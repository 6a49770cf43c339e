// Stand-in for CVData.Contracts, the data service's shared models: the members the app uses.
using System;
using System.Collections.Generic;

namespace CVData.Contracts.Enums
{
    /// <summary>Read (0) and write (1) indexes, passed where the permission checks take an int.</summary>
    public static class PermissionStatus
    {
        public const int Granted = 0;
        public const int Limited = 1;
    }
}

namespace CVData.Contracts.Models
{
    public class SettingData
    {
        public string SettingID { get; set; }
        public string Value { get; set; }
    }

    public class BinaryFiletransferData
    {
        public string Code { get; set; }
        public byte[] File { get; set; }
        public string FileName { get; set; }
        public DateTime TimeAdded { get; set; }
    }

    public class AttachmentData
    {
        public string FileName { get; set; }
        public byte[] Data { get; set; }
    }

    public class SendEmailData
    {
        public AttachmentData[] Attachments { get; set; }
        public string Body { get; set; }
        public string ToEmail { get; set; }
        public string ToDisplayName { get; set; }
        public string Subject { get; set; }
        public string FromEmail { get; set; }
        public string FromDisplayName { get; set; }
    }
}

namespace CVData.Contracts.Models.S3
{
    public class S3JobFileData
    {
        public string UID { get; set; }
        public string DeviceFullPath { get; set; }
        public string ServerFulldPath { get; set; }
        public bool Done { get; set; }
        public long? Size { get; set; }
    }

    public class S3JobData
    {
        public long JobID { get; set; }
        public string JobRefID { get; set; }
        public DateTime CreationTime { get; set; }
        public long TotalSize { get; set; }
        public string SenderPushToken { get; set; }
        public string SenderDeviceType { get; set; }
        public string ReceiverPushToken { get; set; }
        public string ReceiverDeviceType { get; set; }
        public string Folder { get; set; }
        public List<S3JobFileData> Files { get; set; }
        public int? FileType { get; set; }
        public int Finished { get; set; }
        public int FilesNumber { get; set; }
        public string Meta { get; set; }
    }
}
