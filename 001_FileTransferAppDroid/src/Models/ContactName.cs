namespace FileTransferApp.Models
{
    /// <summary>A structured name row of the contacts provider: the contact it belongs to and the name parts.</summary>
    public class ContactName
    {
        public string ID { get; set; }
        public string First { get; set; }
        public string Middle { get; set; }
        public string Last { get; set; }
    }
}
