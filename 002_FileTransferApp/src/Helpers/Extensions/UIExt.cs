/*
 * Converts a Forms Color with 0–1 channels into an #AARRGGBB hex string, alpha first; opaque red
 * gives #FFFF0000.
 */
using Xamarin.Forms;

namespace FileTransferApp.Helpers.Extensions
{
    public static class UIExt
    {
        public static string GetHexString(this Color color)
        {
            int red = (int)(color.R * 255);
            int green = (int)(color.G * 255);
            int blue = (int)(color.B * 255);
            int alpha = (int)(color.A * 255);
            string hex = $"#{alpha:X2}{red:X2}{green:X2}{blue:X2}";

            return hex;
        }
    }
}
