using System.Threading.Tasks;

namespace FileTransferApp.Models
{
    public class WorkerTask
    {
        public Task worker { get; set; }
        /// <summary>false: running, true: finished, null: failed and to be queued again.</summary>
        public bool? Done { get; set; }
        public string Key { get; set; }
    }
}
