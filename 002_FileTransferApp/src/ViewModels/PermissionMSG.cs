namespace FileTransferApp.ViewModels
{
    /// <summary>Sent as PermissionGranted with the request code of the granted permission.</summary>
    public class PermissionMSG
    {
        public int Code { get; set; }
    }
}
