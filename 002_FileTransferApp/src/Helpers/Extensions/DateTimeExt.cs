/*
 * Formats a DateTime as a minute-precision yyyyMMddHHmm stamp. If formatting throws, it falls back
 * to the tick count, and then to an empty string.
 */
using System;

namespace FileTransferApp.Helpers.Extensions
{

    public static class DateTimeExt
    {
        public static string GetDTTM(this DateTime dt)
        {
            try
            {
                return dt.ToString("yyyyMMddHHmm");
            }
            catch
            {
                try
                {
                    return dt.Ticks.ToString();
                }
                catch
                {
                    return "";
                }
            }
        }
    }
}
