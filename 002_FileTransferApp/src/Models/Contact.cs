/*
 * Contact data without an id: the three name parts and the phone numbers, each number with its
 * type.
 */
using System.Collections.Generic;

namespace FileTransferApp.Models
{
    public class Contact
    {
        public string First { get; set; }
        public string Middle { get; set; }
        public string Last { get; set; }
        public List<ContactItem> PhoneNumbers { get; set; }
    }

    public class ContactItem
    {
        public string Phone { get; set; }
        public string Type { get; set; }
    }
}
