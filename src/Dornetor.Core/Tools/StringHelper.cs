/*
 * Compresses a string into GZip bytes under a caller-chosen encoding and restores it, with UTF-16
 * (Encoding.Unicode) and UTF-8 wrappers over the general pair. Null and empty values bypass GZip
 * in both directions, so null round-trips to null and "" to an empty array and back. The bytes
 * carry no record of the encoding, so text must be unzipped with the encoding used to zip it.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.IO.Compression;

namespace Dornetor.Tools
{
    public static class StringHelper
    {
        public static byte[] ZipString(string str, Encoding encoding)
        {
            if (str == null)
                return null;

            if (str.Length == 0)
                return new byte[] { };

            byte[] bytes = encoding.GetBytes(str);

            using (var inStream = new MemoryStream())
            {
                // leaveOpen is true so inStream outlives gzStream; disposing gzStream writes the
                // final block and GZip footer, which is why ToArray runs only after this using
                // ends.
                using (var gzStream = new GZipStream(inStream, CompressionMode.Compress, true))
                    gzStream.Write(bytes, 0, bytes.Length);

                return inStream.ToArray();
            }
        }

        public static byte[] ZipStringUnicode(string str)
        {
            return ZipString(str, Encoding.Unicode);
        }

        public static byte[] ZipStringUTF8(string str)
        {
            return ZipString(str, Encoding.UTF8);
        }

        public static string UnzipString(byte[] bytes, Encoding encoding)
        {
            if (bytes == null)
                return null;

            if (bytes.Length == 0)
                return String.Empty;

            using (var outStream = new MemoryStream())
            {
                using (var inStream = new MemoryStream(bytes))
                using (var gzStream = new GZipStream(inStream, CompressionMode.Decompress))
                    gzStream.CopyTo(outStream);

                return encoding.GetString(outStream.ToArray());
            }
        }

        public static string UnzipStringUnicode(byte[] bytes)
        {
            return UnzipString(bytes, Encoding.Unicode);
        }

        public static string UnzipStringUTF8(byte[] bytes)
        {
            return UnzipString(bytes, Encoding.UTF8);
        }
    }
}
