/*
 * Small conversion helpers: taking the last item of a slash path, building platform-specific
 * setting keys, lenient integer parsing, tri-state labels and an email shape check.
 */
using System;
using System.Text.RegularExpressions;
using Xamarin.Forms;

namespace FileTransferApp.Helpers.Extensions
{
    public static class StringExt
    {

        public static string GetLastPathItem(this string path)
        {
            int index = path.LastIndexOf("/");

            if (index < 0)
                return path;


            // For "a/b/c.txt" the index is 3, so item is "/c.txt" and the leading slash is
            // dropped. A path ending in a slash gives an empty string.
            var item = path.Substring(index);

            if (item.Length > 0)
                return item.Substring(1);

            else return "";

        }

        public static string AsSetting(this Constants.Settings setting)
        {
            // Replaces "XXX" in the enum name with the platform, so FTW_XXX_ShowAds becomes
            // FTW_Android_ShowAds on Android.
            return setting.ToString().Replace("XXX", Device.RuntimePlatform);
        }


        public static int AsInteger(this string val)
        {
            if (val == null)
                return 0;

            // Null or non-numeric input gives 0, so a stored 0 looks the same as a failure.
            if (!Int32.TryParse(val, out int valInt))
                return 0;

            return valInt;
        }

        public static string AsYesNoUnknown(this bool? val)
        {
            if (!val.HasValue) return "Unknown";
            if ((!val.Value)) return "No";

            return "Yes";
        }

        public static bool IsValidEmail(this string emailStr)
        {

            if (string.IsNullOrEmpty(emailStr)) return false;
            var re = new Regex("^([\\w\\.\\-]+)@([\\w\\-]+)((\\.(\\w){2,})+)$");
            return re.Match(emailStr).Success;

        }



    }
}
