/*
 * Inflates deflate-compressed data into a buffer sized by the caller, reading until that size is
 * reached or the data runs out.
 */
using System.IO;
using System.IO.Compression;

namespace Transact.Utilities.Compression
{
    public static class TACompression
    {
        /// <summary>
        /// Inflates deflate-compressed data; the result holds at most uncompressedSize bytes.
        /// </summary>
        public static byte[] UnCompressData(byte[] data, int uncompressedSize)
        {
            byte[] result = new byte[uncompressedSize];
            int total = 0;
            using (DeflateStream stream = new DeflateStream(new MemoryStream(data), CompressionMode.Decompress))
            {
                int read;
                // DeflateStream.Read may return fewer bytes than asked for, so reading loops until
                // the buffer is full or Read returns 0 at the end of the data.
                while (total < uncompressedSize && (read = stream.Read(result, total, uncompressedSize - total)) > 0)
                    total += read;
            }
            // When the data inflates to fewer bytes than expected, the buffer is cut to the count
            // actually read. Inflated bytes past uncompressedSize are never read.
            if (total < uncompressedSize)
                System.Array.Resize(ref result, total);
            return result;
        }
    }
}
