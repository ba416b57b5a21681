/*
 * Turns an IntelHexRecord back into its Intel HEX text line, and turns that line into ASCII bytes.
 * The record's count, address, type, data and checksum are written as uppercase hex after a
 * leading colon.
 */
using IntelHexFormatReader.Model;
using System;
using System.Text;

namespace SELDELIA.Hardware.Common.Extensions
{
    public static class IntelHexRecordExtension
    {
        public static string ToString(this IntelHexRecord record)
        {
            // BitConverter.ToString gives two uppercase hex digits per byte, so 16 becomes "10". A
            // single byte has no dashes, which is why only the multi-byte fields strip them.
            string blength = BitConverter.ToString(new byte[] { (byte)record.ByteCount });
            // Intel HEX expects a big-endian 2-byte address here.
            string bAddress = BitConverter.ToString(new byte[] { (byte)(record.Address >> 8), (byte)record.Address }).Replace("-", "");
            string brectype = BitConverter.ToString(new byte[] { (byte)record.RecordType });
            string bdata = BitConverter.ToString(record.Bytes).Replace("-", "");
            string checksum = BitConverter.ToString(new byte[] { (byte)record.CheckSum });

            return ":" + blength + bAddress + brectype + bdata + checksum;
        }

        public static byte[] ToBytes(this IntelHexRecord record)
        {
            // This is called through the class name because record.ToString() would bind to
            // object.ToString. An instance method always wins over an extension method with the
            // same signature.
            string intelHex = IntelHexRecordExtension.ToString(record);
            ASCIIEncoding asciiEncoding = new System.Text.ASCIIEncoding();
            return asciiEncoding.GetBytes(intelHex);
        }
    }
}
