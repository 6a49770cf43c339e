/*
 * Reads and writes device contacts through Android's contacts provider. GetPlatformContacts loads
 * every phone row and every structured-name row into memory first. It then walks the contacts
 * table and joins both lists to each contact by ID. SaveContacts goes the other way, inserting
 * each contact as a new raw contact with a name row and phone rows in one batch per contact.
 * CheckPermissions and GetContactsPermission check or request the contacts permissions on
 * MainActivity.Current. Provider failures are reported through Crashes.TrackError and swallowed
 * rather than rethrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Database;
using Android.OS;
using Android.Provider;
using Android.Views;
using FileTransferApp.DepService;
using FileTransferApp.Helpers;
using FileTransferApp.Helpers.Utils;
using FileTransferApp.Models;
using Google.Android.Material.Snackbar;
using Java.Lang;
using AndroidX.Core.App;
using AndroidX.Core.Content;
using Microsoft.AppCenter.Crashes;
using Exception = System.Exception;

namespace FileTransferApp.Droid.Services
{
    public class ContactService : IContactService
    {
        /// <summary>
        /// Returns only contacts whose has_phone_number is "1". A row that throws is reported and
        /// skipped. Any other failure returns an empty list. The contacts cursor is closed either way.
        /// </summary>
        public List<Contact> GetPlatformContacts()
        {
            ICursor cursor = null;
            try
            {
                // Both lookups run once up front, so each contact is matched in memory instead of
                // with a query per contact.
                var rawPhones = GetAllPhones();
                var rawNames = GetAllNames();

                Activity activity = MainActivity.Current;

                Android.Net.Uri uri = ContactsContract.Contacts.ContentUri;
                string[] projection = {
                            ContactsContract.Contacts.InterfaceConsts.Id, // "_id",
                            ContactsContract.Contacts.InterfaceConsts.DisplayName, // "display_name",
							"has_phone_number"
                        };

                // LoadInBackground is called directly, so the query runs on the calling thread.
                // With no selection or sort, every contact row comes back.
                var loader = new CursorLoader(activity, uri, projection, null, null, null);

                cursor = (ICursor)loader.LoadInBackground();

                var contacts = new List<Contact>();

                int i = 0;
                bool stop = false;
                // An empty contacts table skips the loop and returns an empty list.
                if (cursor.Count > 0 && cursor.MoveToPosition(0))
                {
                    do
                    {
                        try
                        {
                            // IDs are compared as strings, like the ContactId strings read by
                            // GetAllPhones and GetAllNames; for example, _id 42 becomes "42".
                            var ID = cursor.GetLong(cursor.GetColumnIndex(projection[0])).ToString();
                            var contact = new Contact();

                            string hasPhoneNumber = cursor.GetString(cursor.GetColumnIndex(projection[2]));
                            // Contacts without a phone number are dropped entirely, not added with
                            // empty fields.
                            if (hasPhoneNumber == "1")
                            {
                                // Every phone row with this ID is copied, so a contact with a
                                // mobile and a work number gets two ContactItem entries.
                                contact.PhoneNumbers = rawPhones.Where(x => x.ID == ID).Select(x => new ContactItem
                                { Phone = x.Phone, Type = x.Type }).ToList();

                                // Only the first name row per contact is used. A missing one falls
                                // back to empty strings, so the length check below never meets
                                // null.
                                var names = rawNames.FirstOrDefault(x => x.ID == ID);

                                contact.First = names?.First ?? "";
                                contact.Last = names?.Last ?? "";
                                contact.Middle = names?.Middle ?? "";

                                string dispName = cursor.GetString(cursor.GetColumnIndex(projection[1]))
                                                  ?? "";

                                // Fewer than two characters across all name parts counts as no
                                // usable structured name. For example, First "J" with empty Middle
                                // and Last sums to 1, so the display name goes into First and the
                                // other parts are cleared.
                                if (contact.First.Length + contact.Middle.Length + contact.Last.Length < 2)
                                {
                                    contact.First = dispName;
                                    contact.Middle = "";
                                    contact.Last = "";
                                }

                                contacts.Add(contact);
                            }
                        }
                        catch (Exception e)
                        {
                            // A row that throws is reported and skipped, and the loop moves on to
                            // the next row.
                            Crashes.TrackError(e, Utilities.ErrorInfo());
                        }

                        i++;

                    } while (!stop && cursor.MoveToNext());
                }

                return contacts;
            }
            catch (Exception e)
            {
                Crashes.TrackError(e);
                return new List<Contact>();
            }
            finally
            {
                // Runs on both success and failure. The null check covers failures that happen
                // before the loader returns a cursor.
                cursor?.Close();
            }
        }
     
        /// <summary>
        /// writeOrRead indexes the array: 0 checks ReadContacts and 1 checks WriteContacts. Any
        /// other value throws IndexOutOfRangeException.
        /// </summary>
        public bool CheckPermissions(int writeOrRead)
        {
            string[] permissions = { Android.Manifest.Permission.ReadContacts, Android.Manifest.Permission.WriteContacts };

            Activity activity = MainActivity.Current;

            if (ContextCompat.CheckSelfPermission(activity, permissions[writeOrRead]) == Android.Content.PM.Permission.Granted)
            {
                return true;
            }

             return false;
        }

        public bool GetContactsPermission()
        {
            // Below Android 6.0, permissions are granted at install time, so no runtime request is
            // needed.
            if (Build.VERSION.SdkInt < BuildVersionCodes.M)
            {
                //permission already granted
                return true;
            }

            string[] permissions = { Android.Manifest.Permission.ReadContacts, Android.Manifest.Permission.WriteContacts };

            Activity activity = MainActivity.Current;

            View view = activity.FindViewById(Android.Resource.Id.Content);

            // If the user has denied either permission before, a Snackbar explains the need first.
            // Both branches request both permissions with the same request code, so the answer
            // arrives through the activity's permission-result callback.
            if (ActivityCompat.ShouldShowRequestPermissionRationale(activity, Android.Manifest.Permission.ReadContacts)
                || (ActivityCompat.ShouldShowRequestPermissionRationale(activity, Android.Manifest.Permission.WriteContacts)))
            {
                Snackbar.Make(view, "Contacts permission is needed to continue.", Snackbar.LengthLong).Show();
                ActivityCompat.RequestPermissions(activity, permissions, Constants.ANDROID_PERM_CONTACTS_REQCODE);
            }
            else
            {
                ActivityCompat.RequestPermissions(activity, permissions, Constants.ANDROID_PERM_CONTACTS_REQCODE);
            }

            // True only means the request was issued, not that it was granted; CheckPermissions
            // tells whether it was.
            return true;
        }

        /// <summary>
        /// On failure the error is reported and null is returned instead of a list.
        /// </summary>
        private List<RawPhoneItem> GetAllPhones()
        {
            try
            {
                string[] projectionPhones = {
                                   ContactsContract.CommonDataKinds.Phone.InterfaceConsts.ContactId,
                                   ContactsContract.CommonDataKinds.Phone.Number,
								   ContactsContract.CommonDataKinds.Phone.InterfaceConsts.Type
                                };

                var phones = new List<RawPhoneItem>();

                ICursor cursor = Application.Context.ContentResolver.Query(
                    ContactsContract.CommonDataKinds.Phone.ContentUri, projectionPhones,
                    null, null, null);

                // Columns are read by position in projectionPhones order: contact ID, number,
                // type. The type is kept as the provider's string value.
                while (cursor.MoveToNext())
                {
                    string ID = cursor.GetString(0);
                    string PhoneNumber = cursor.GetString(1);
                    string Type = cursor.GetString(2);

                    phones.Add(new RawPhoneItem { ID = ID, Phone = PhoneNumber, Type = Type });
                }

                cursor.Close();

                return phones;
            }
            catch (Exception e)
            {
                Crashes.TrackError(e, Utilities.ErrorInfo());
                return null;
            }
        }

        private List<ContactName> GetAllNames()
        {
            try
            {
                string[] projectionNames =
                {
                                    ContactsContract.Data.InterfaceConsts.ContactId,
                                    ContactsContract.CommonDataKinds.StructuredName.GivenName,
                                    ContactsContract.CommonDataKinds.StructuredName.FamilyName,
                                    ContactsContract.CommonDataKinds.StructuredName.MiddleName
                                };

                var names = new List<ContactName>();

                // The Data table holds many kinds of rows per contact. The mimetype filter keeps
                // only structured-name rows.
                ICursor cursor = Application.Context.ContentResolver.Query(
                    ContactsContract.Data.ContentUri, projectionNames,
                    ContactsContract.Data.InterfaceConsts.Mimetype + " = ?",
                    new[] { ContactsContract.CommonDataKinds.StructuredName.ContentItemType }, null);

                while (cursor.MoveToNext())
                {
                    string ID = cursor.GetString(0);
                    string First = cursor.GetString(1);
                    // Index 3 is MiddleName and 2 is FamilyName, following projectionNames order
                    // rather than the order of these variables.
                    string Middle = cursor.GetString(3);
                    string Last = cursor.GetString(2);

                    names.Add(new ContactName { ID = ID, First = First, Middle = Middle, Last = Last });
                }

                cursor.Close();

                return names;
            }
            catch (Exception e)
            {
                Crashes.TrackError(e, Utilities.ErrorInfo());
                return null;
            }
        }

        /// <summary>
        /// Each contact becomes a new raw contact, and nothing here looks for existing matches. The
        /// display name is First, a space, then Last; for example "Ann" and "Lee" give "Ann Lee".
        /// Middle is not written.
        /// </summary>
        public void SaveContacts(List<Contact> contacts)
        {
            foreach (var contact in contacts)
            {
                AddContact(contact.First + " " + contact.Last, contact.PhoneNumbers);
            }
        }

        private void AddContact(string dispName, List<ContactItem> phoneNumbers)
        {
            var ops = new List<ContentProviderOperation>();

            // The raw-contact insert sits at index 0. Later operations back-reference it so they
            // attach to the ID the batch creates.
            int rawContactInsertIndex = ops.Count;

            // Null account type and name leave the raw contact not tied to any account.
            ops.Add(ContentProviderOperation.NewInsert(ContactsContract.RawContacts.ContentUri)
                .WithValue(ContactsContract.RawContacts.InterfaceConsts.AccountType, null)
                .WithValue(ContactsContract.RawContacts.InterfaceConsts.AccountName, null)
                .Build());

            ops.Add(ContentProviderOperation.NewInsert(ContactsContract.Data.ContentUri)
                .WithValueBackReference(ContactsContract.Data.InterfaceConsts.RawContactId, rawContactInsertIndex)
                .WithValue(ContactsContract.Data.InterfaceConsts.Mimetype,
                    ContactsContract.CommonDataKinds.StructuredName.ContentItemType)
                .WithValue(ContactsContract.CommonDataKinds.StructuredName.InterfaceConsts.DisplayName, dispName)
                .Build());


            foreach (var phoneNumber in phoneNumbers)
            {
                ops.Add(ContentProviderOperation.NewInsert(ContactsContract.Data.ContentUri)
                    .WithValueBackReference(ContactsContract.Data.InterfaceConsts.RawContactId, rawContactInsertIndex)
                    .WithValue(ContactsContract.Data.InterfaceConsts.Mimetype,
                        ContactsContract.CommonDataKinds.Phone.ContentItemType)
                    .WithValue(ContactsContract.CommonDataKinds.Phone.InterfaceConsts.Number, phoneNumber.Phone)
                    .WithValue(ContactsContract.CommonDataKinds.Phone.InterfaceConsts.Type, phoneNumber.Type)
                    .Build());
            }

            try
            {
                // A failing batch is reported, and SaveContacts goes on with the next contact.
                Application.Context.ContentResolver.ApplyBatch(ContactsContract.Authority, ops);
            }
            catch (Exception e)
            {
                Crashes.TrackError(e, Utilities.ErrorInfo());
            }
        }
    }
}
