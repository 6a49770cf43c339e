/*
 * GZip compression helpers for strings and byte arrays, with strings encoded as UTF-8. Zip(string)
 * and Unzip undo each other, as do Zip(byte[]) and UnzipBin.
 */
using System.IO;
using System.Text;
using Newtonsoft.Json;
using System.IO.Compression;

namespace FileTransferApp.Helpers.Utils
{
    public class Zipper
    {
        public static byte[] Zip(string str)
        {
            return Zip(Encoding.UTF8.GetBytes(str));
        }

        public static byte[] Zip(byte[] bytes)
        {

            using (var msi = new MemoryStream(bytes))
            using (var mso = new MemoryStream())
            {
                using (var gs = new GZipStream(mso, CompressionMode.Compress))
                {
                    CopyTo(msi, gs);
                }

                // The GZipStream must be disposed before ToArray so that its final block and
                // footer are flushed into mso; reading inside its using block would give truncated
                // output.
                return mso.ToArray();
            }

        }

        public static byte[] UnzipBin(byte[] bytes)
        {
            using (var msi = new MemoryStream(bytes))
            using (var mso = new MemoryStream())
            {
                using (var gs = new GZipStream(msi, CompressionMode.Decompress))
                {
                    CopyTo(gs, mso);
                }

                return mso.ToArray();
            }
        }

        public static string Unzip(byte[] bytes)
        {
            return Encoding.UTF8.GetString(UnzipBin(bytes));
        }

        /// <summary>
        /// Copies in 16 KB chunks until Read returns 0. Neither stream is disposed or rewound.
        /// </summary>
        public static void CopyTo(Stream src, Stream dest)
        {
            byte[] bytes = new byte[16 * 1024];
            int cnt;
            while ((cnt = src.Read(bytes, 0, bytes.Length)) != 0)
            {
                dest.Write(bytes, 0, cnt);
            }
        }
    }

   
}
