using System.Collections.Generic;
using FileTransferApp.Models;

namespace FileTransferApp.DepService
{
    public interface IContactService
    {
        /// <summary>
        /// Gets all contacts from the device.
        /// </summary>
        /// <returns>List of contacts</returns>
        List<Contact> GetPlatformContacts();

        /// <summary>
        /// Takes an int flag choosing between write and read access.
        /// </summary>
        bool CheckPermissions(int writeOrRead);

        bool GetContactsPermission();

        /// <summary>
        /// Writes the given contacts to the device contact store.
        /// </summary>
        void SaveContacts(List<Contact> contacts);
    }
}
