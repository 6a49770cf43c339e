// Stand-in for the Android platform's contacts provider (ContactsContract, ContentResolver,
// CursorLoader, ContentProviderOperation, ICursor) over the phone folder's contacts.json: a list of
// raw contacts in the provider's own form, each its "_id", the columns inserted with it and "data",
// its data rows, each {"_id", "mimetype", and its columns: "data1", "data2", ... or
// "display_name"}. Each raw contact is one contact, so its _id is its rows' contact_id.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Android.Database;
using Android.Provider;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Uri = Android.Net.Uri;

namespace Android.Provider
{
    public static class ContactsContract
    {
        public const string Authority = "com.android.contacts";

        public static class Contacts
        {
            public static Uri ContentUri => Uri.Parse("content://com.android.contacts/contacts");

            public static class InterfaceConsts
            {
                public const string Id = "_id";
                public const string DisplayName = "display_name";
            }
        }

        public static class RawContacts
        {
            public static Uri ContentUri => Uri.Parse("content://com.android.contacts/raw_contacts");

            public static class InterfaceConsts
            {
                public const string AccountType = "account_type";
                public const string AccountName = "account_name";
            }
        }

        public static class Data
        {
            public static Uri ContentUri => Uri.Parse("content://com.android.contacts/data");

            public static class InterfaceConsts
            {
                public const string ContactId = "contact_id";
                public const string RawContactId = "raw_contact_id";
                public const string Mimetype = "mimetype";
            }
        }

        public static class CommonDataKinds
        {
            public static class Phone
            {
                public static Uri ContentUri => Uri.Parse("content://com.android.contacts/data/phones");
                public const string ContentItemType = "vnd.android.cursor.item/phone_v2";
                public const string Number = "data1";

                public static class InterfaceConsts
                {
                    public const string ContactId = "contact_id";
                    public const string Number = "data1";
                    public const string Type = "data2";
                }
            }

            public static class StructuredName
            {
                public const string ContentItemType = "vnd.android.cursor.item/name";
                public const string GivenName = "data2";
                public const string FamilyName = "data3";
                public const string MiddleName = "data5";

                public static class InterfaceConsts
                {
                    public const string DisplayName = "display_name";
                }
            }
        }
    }
}

namespace Android.Database
{
    public interface ICursor
    {
        int Count { get; }
        bool MoveToPosition(int position);
        bool MoveToNext();
        int GetColumnIndex(string columnName);
        string GetString(int columnIndex);
        long GetLong(int columnIndex);
        void Close();
    }
}

namespace Android.Content
{
    public class ContentResolver : Java.Lang.Object
    {
        /// <summary>
        /// The sort order is ignored in this stub, so rows come back in the store's order, whereas
        /// the Android content resolver passes the sort order on to the provider.
        /// </summary>
        public ICursor Query(Uri uri, string[] projection, string selection, string[] selectionArgs, string sortOrder) =>
            ContactsProvider.Query(uri, projection, selection, selectionArgs);

        /// <summary>
        /// The authority is ignored here and every batch goes to the contacts store, while Android
        /// hands the batch to the provider that the authority names.
        /// </summary>
        public ContentProviderResult[] ApplyBatch(string authority, IList<ContentProviderOperation> operations) =>
            ContactsProvider.ApplyBatch(operations);
    }

    public class CursorLoader : Java.Lang.Object
    {
        readonly Context context;
        readonly Uri uri;
        readonly string[] projection, selectionArgs;
        readonly string selection, sortOrder;

        public CursorLoader(Context context, Uri uri, string[] projection, string selection, string[] selectionArgs, string sortOrder)
        {
            this.context = context;
            this.uri = uri;
            this.projection = projection;
            this.selection = selection;
            this.selectionArgs = selectionArgs;
            this.sortOrder = sortOrder;
        }

        public Java.Lang.Object LoadInBackground() => (Java.Lang.Object)context.ContentResolver.Query(uri, projection, selection, selectionArgs, sortOrder);
    }

    public class ContentProviderResult : Java.Lang.Object
    {
        internal readonly long Id;

        internal ContentProviderResult(Uri table, long id)
        {
            Id = id;
            Uri = Uri.Parse(table + "/" + id);
        }

        public Uri Uri { get; }
    }

    public class ContentProviderOperation : Java.Lang.Object
    {
        internal Uri Table;
        internal readonly Dictionary<string, object> Values = new Dictionary<string, object>();
        internal readonly Dictionary<string, int> BackReferences = new Dictionary<string, int>();

        public static Builder NewInsert(Uri uri) => new Builder(new ContentProviderOperation { Table = uri });

        public class Builder : Java.Lang.Object
        {
            readonly ContentProviderOperation operation;

            internal Builder(ContentProviderOperation operation) => this.operation = operation;

            public Builder WithValue(string key, object value)
            {
                operation.Values[key] = value;
                return this;
            }

            /// <summary>The column gets the id that the operation at that index of the batch made.</summary>
            public Builder WithValueBackReference(string key, int previousResult)
            {
                operation.BackReferences[key] = previousResult;
                return this;
            }

            public ContentProviderOperation Build() => operation;
        }
    }

    internal static class ContactsProvider
    {
        static readonly object gate = new object();

        static string StoreFile => Path.Combine(App.ActivityThread.Device.Folder, "contacts.json");

        static List<JObject> Load() => File.Exists(StoreFile) ? JArray.Parse(File.ReadAllText(StoreFile)).Cast<JObject>().ToList() : new List<JObject>();

        static IEnumerable<JObject> DataOf(JObject rawContact) => (rawContact["data"] as JArray ?? new JArray()).Cast<JObject>();

        static bool Is(JObject row, string mimetype) => (string)row[ContactsContract.Data.InterfaceConsts.Mimetype] == mimetype;

        /// <summary>Every data row, with the contact_id and raw_contact_id of its raw contact.</summary>
        static IEnumerable<JObject> DataRows(List<JObject> rawContacts) => rawContacts.SelectMany(raw => DataOf(raw).Select(row =>
        {
            var joined = (JObject)row.DeepClone();
            joined[ContactsContract.Data.InterfaceConsts.ContactId] = raw["_id"];
            joined[ContactsContract.Data.InterfaceConsts.RawContactId] = raw["_id"];
            return joined;
        }));

        /// <summary>Rows of the table, narrowed by a selection of the form "column = ?".</summary>
        internal static ICursor Query(Uri uri, string[] projection, string selection, string[] selectionArgs)
        {
            List<JObject> rawContacts;
            lock (gate) rawContacts = Load();
            IEnumerable<JObject> rows;
            var table = uri.ToString();
            // In this stub the contacts table has only _id, display_name and has_phone_number,
            // while Android's contacts table has many more columns. Here display_name comes only
            // from the raw contact's first name row and is null when it has none.
            if (table == ContactsContract.Contacts.ContentUri.ToString())
                rows = rawContacts.Select(raw => new JObject
                {
                    ["_id"] = raw["_id"],
                    ["display_name"] = DataOf(raw).FirstOrDefault(r => Is(r, ContactsContract.CommonDataKinds.StructuredName.ContentItemType))?["display_name"],
                    ["has_phone_number"] = DataOf(raw).Any(r => Is(r, ContactsContract.CommonDataKinds.Phone.ContentItemType)) ? 1 : 0
                });
            else if (table == ContactsContract.Data.ContentUri.ToString())
                rows = DataRows(rawContacts);
            else if (table == ContactsContract.CommonDataKinds.Phone.ContentUri.ToString())
                rows = DataRows(rawContacts).Where(r => Is(r, ContactsContract.CommonDataKinds.Phone.ContentItemType));
            else
                throw new ArgumentException("Unknown URI " + uri);
            // Only a selection of the form "column = ?" is understood here, compared as text
            // against the first argument, whereas Android's provider takes any SQL WHERE clause
            // with its arguments.
            if (selection != null)
            {
                var column = selection.Substring(0, selection.IndexOf('=')).Trim();
                rows = rows.Where(r => (string)r[column] == selectionArgs[0]);
            }
            return new RowsCursor(rows.ToList(), projection);
        }

        /// <summary>Carries out the inserts in order, each back reference taking the id that an
        /// earlier insert of the batch made; the store is written once all succeeded.</summary>
        internal static ContentProviderResult[] ApplyBatch(IList<ContentProviderOperation> operations)
        {
            lock (gate)
            {
                var rawContacts = Load();
                var results = new List<ContentProviderResult>();
                foreach (var operation in operations)
                {
                    var row = new JObject();
                    foreach (var value in operation.Values)
                        row[value.Key] = value.Value == null ? JValue.CreateNull() : JToken.FromObject(value.Value);
                    foreach (var reference in operation.BackReferences)
                        row[reference.Key] = results[reference.Value].Id;
                    long id;
                    if (operation.Table.ToString() == ContactsContract.RawContacts.ContentUri.ToString())
                    {
                        id = rawContacts.Select(r => (long)r["_id"]).DefaultIfEmpty(0).Max() + 1;
                        row["_id"] = id;
                        row["data"] = new JArray();
                        rawContacts.Add(row);
                    }
                    else if (operation.Table.ToString() == ContactsContract.Data.ContentUri.ToString())
                    {
                        var owner = rawContacts.Single(r => (long)r["_id"] == (long)row[ContactsContract.Data.InterfaceConsts.RawContactId]);
                        row.Remove(ContactsContract.Data.InterfaceConsts.RawContactId);
                        id = rawContacts.SelectMany(DataOf).Select(r => (long)r["_id"]).DefaultIfEmpty(0).Max() + 1;
                        row.AddFirst(new JProperty("_id", id));
                        ((JArray)owner["data"]).Add(row);
                    }
                    else
                        throw new ArgumentException("Unknown URI " + operation.Table);
                    results.Add(new ContentProviderResult(operation.Table, id));
                }
                File.WriteAllText(StoreFile, JsonConvert.SerializeObject(rawContacts, Formatting.Indented));
                return results.ToArray();
            }
        }
    }

    internal class RowsCursor : Java.Lang.Object, ICursor
    {
        readonly List<JObject> rows;
        readonly string[] projection;
        int position = -1;

        internal RowsCursor(List<JObject> rows, string[] projection)
        {
            this.rows = rows;
            this.projection = projection;
        }

        public int Count => rows.Count;

        public bool MoveToPosition(int position)
        {
            this.position = Math.Max(-1, Math.Min(position, rows.Count));
            return this.position >= 0 && this.position < rows.Count;
        }

        public bool MoveToNext() => MoveToPosition(position + 1);

        /// <summary>
        /// A null projection makes this lookup throw in this stub, while on Android a null
        /// projection gives every column of the table.
        /// </summary>
        public int GetColumnIndex(string columnName) => Array.IndexOf(projection, columnName);

        public string GetString(int columnIndex) => (string)rows[position][projection[columnIndex]];

        public long GetLong(int columnIndex) => (long)rows[position][projection[columnIndex]];

        /// <summary>
        /// Close does nothing in this stub, so the cursor can still be read afterwards, whereas an
        /// Android cursor releases its data when closed.
        /// </summary>
        public void Close() { }
    }
}
