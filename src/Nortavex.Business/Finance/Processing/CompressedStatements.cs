/*
 * Detects and unpacks ZIP data held in memory. IsZipArchive reads the first four bytes as one int
 * and compares it with three signature constants. UnZipArchive runs that check first and then
 * returns each entry's full name mapped to its decompressed bytes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;

namespace Nortavex.Business.Finance.Processing
{
    public class CompressedStatements
    {
        // https://en.wikipedia.org/wiki/List_of_file_signatures
        private const int ZIP_LEAD_BYTES1 = 0x04034b50;
        private const int ZIP_LEAD_BYTES2 = 0x05064b50;
        private const int ZIP_LEAD_BYTES3 = 0x07084b50;

        public static bool IsZipArchive(byte[] data)
        {
            // Null input, or fewer than four bytes, cannot hold a signature and counts as not a
            // zip.
            if(data == null || data.Length < 4)
            {
                return false;
            }

            // BitConverter reads bytes 0 to 3 in the machine's byte order, and that int is what
            // the constants are compared against.
            int signature = BitConverter.ToInt32(data, 0);

            switch(signature)
            {
                case ZIP_LEAD_BYTES1:
                case ZIP_LEAD_BYTES2:
                case ZIP_LEAD_BYTES3:
                    return true;

                default:
                    return false;
            }
        }

        public static Dictionary<string, byte[]> UnZipArchive(byte[] data)
        {
            if(!IsZipArchive(data))
            {
                throw new ArgumentException("Not a zip archive");
            }

            var result = new Dictionary<string, byte[]>();

            using(var ms = new MemoryStream(data))
            {
                try
                {
                    using(var archive = new ZipArchive(ms, ZipArchiveMode.Read))
                    {
                        foreach(var entry in archive.Entries)
                        {
                            using(var file = entry.Open())
                            {
                                using(var unzippedMemoryStream = new MemoryStream())
                                {
                                    file.CopyTo(unzippedMemoryStream);
                                    // Add throws if an entry name repeats, and the catch below
                                    // handles that like any other read failure.
                                    result.Add(entry.FullName, unzippedMemoryStream.ToArray());
                                }
                            }
                        }
                    }
                }
                catch(Exception ex)
                {
                    // Every failure while reading, including a repeated name, comes out as an
                    // ArgumentException that carries only the original message, the same exception
                    // type thrown for non-zip input.
                    throw new ArgumentException("Failed to unzip: " + ex.Message);
                }
            }

            return result;
        }
    }
}
