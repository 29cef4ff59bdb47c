/*
 * Converts objects to bytes or text and back in three pairs: marshalled struct bytes,
 * BinaryFormatter bytes and XmlSerializer text. Each reader only undoes its own writer. Raw bytes
 * carry no type, so RawDeserialize must be given the same struct type that RawSerialize was given.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.Serialization.Formatters.Binary;
using System.Xml.Serialization;

namespace Transact.Utilities.Serialize
{
    /// <summary>
    /// Turns objects into bytes and text and back: raw marshalled structs for the wire, binary
    /// and XML serialization for collections.
    /// </summary>
    public static class Serializers
    {
        /// <summary>
        /// The exact marshalled bytes of a sequential struct.
        /// </summary>
        public static byte[] RawSerialize(object anything)
        {
            // Marshal.SizeOf gives the unmanaged size of the struct's layout, which may differ
            // from its managed size. That size is the length of the returned array.
            int rawSize = Marshal.SizeOf(anything);
            byte[] rawData = new byte[rawSize];
            IntPtr buffer = Marshal.AllocHGlobal(rawSize);
            try
            {
                // Passing false skips freeing any old contents, since the freshly allocated block
                // holds nothing to free.
                Marshal.StructureToPtr(anything, buffer, false);
                Marshal.Copy(buffer, rawData, 0, rawSize);
            }
            finally
            {
                // The unmanaged block is freed even when StructureToPtr or Copy throws.
                Marshal.FreeHGlobal(buffer);
            }
            return rawData;
        }

        /// <summary>
        /// Rebuilds a struct of the given type from its marshalled bytes.
        /// </summary>
        public static object RawDeserialize(byte[] rawData, Type anyType)
        {
            int rawSize = Marshal.SizeOf(anyType);
            IntPtr buffer = Marshal.AllocHGlobal(rawSize);
            try
            {
                // Exactly the type's size is copied, so rawData must hold at least that many bytes
                // or Marshal.Copy throws. Any trailing bytes are ignored.
                Marshal.Copy(rawData, 0, buffer, rawSize);
                return Marshal.PtrToStructure(buffer, anyType);
            }
            finally
            {
                Marshal.FreeHGlobal(buffer);
            }
        }

        public static byte[] Serialize(object anything)
        {
            using (MemoryStream stream = new MemoryStream())
            {
                new BinaryFormatter().Serialize(stream, anything);
                return stream.ToArray();
            }
        }

        public static object DeSerialize(byte[] source)
        {
            using (MemoryStream stream = new MemoryStream(source))
            {
                return new BinaryFormatter().Deserialize(stream);
            }
        }

        public static string SerializeToXML(object anything)
        {
            using (StringWriter writer = new StringWriter())
            {
                // The serializer is built for the runtime type, so DeSerializeXML must be given
                // that same type to read the text back.
                new XmlSerializer(anything.GetType()).Serialize(writer, anything);
                return writer.ToString();
            }
        }

        public static object DeSerializeXML(Type anyType, string xml)
        {
            using (StringReader reader = new StringReader(xml))
            {
                return new XmlSerializer(anyType).Deserialize(reader);
            }
        }
    }
}
