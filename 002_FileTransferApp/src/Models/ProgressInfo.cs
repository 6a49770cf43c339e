/*
 * Progress of one job file: its Size and how much has been Processed.
 */
using CVData.Contracts.Models.S3;

namespace FileTransferApp.Models
{
    public class ProgressInfo
    {
        public S3JobFileData File { get; set; }
        public long Size { get; set; }
        public long Processed { get; set; }
    }
}
