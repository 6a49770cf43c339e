namespace FileTransferApp.Models
{
    /// <summary>A phone number row of the contacts provider: the contact it belongs to, the number and its type.</summary>
    public class RawPhoneItem
    {
        public string ID { get; set; }
        public string Phone { get; set; }
        public string Type { get; set; }
    }
}
