/*
 * Encodes and decodes SSH wire types: single bytes, booleans, big-endian 32- and 64-bit integers,
 * length-prefixed byte strings and UTF-8 strings, mpints and comma-separated name-lists. Writers
 * append to a growing List<byte>. Readers take a byte array and a ref offset that each call moves
 * past what it consumed, so a message is parsed by chaining reads in field order. Every
 * variable-length field uses the same layout: a 32-bit big-endian length, then the bytes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Valrador.Numerics;

namespace Valrador.Net.Ssh
{
    public class BufferUtil
    {
        /// <summary>
        /// The private constructor keeps the class from being instantiated; every member is static.
        /// </summary>
        private BufferUtil()
        {
        }//BufferUtil

        public static void WriteByte(List<byte> buf, byte value)
        {
            buf.Add(value);
        }//WriteByte

        public static void WriteBoolean(List<byte> buf, bool value)
        {
            buf.Add(value ? (byte)1 : (byte)0);
        }//WriteBoolean

        public static void WriteUint32(List<byte> buf, uint value)
        {
            // GetBytes returns host byte order, so on little-endian machines the bytes are
            // reversed to put the most significant byte first; 0x01020304 goes out as 01 02 03 04.
            byte[] bytes = BitConverter.GetBytes(value);
            if (BitConverter.IsLittleEndian)
                Array.Reverse(bytes);
            buf.AddRange(bytes);
        }//WriteUint32

        public static void WriteUint64(List<byte> buf, ulong value)
        {
            byte[] bytes = BitConverter.GetBytes(value);
            if (BitConverter.IsLittleEndian)
                Array.Reverse(bytes);
            buf.AddRange(bytes);
        }//WriteUint64

        public static void WriteBytes(List<byte> buf,byte[] value)
        {
            // This is the same layout as WriteString and ReadBytes; an empty array writes only
            // four zero length bytes.
            WriteUint32(buf, (uint)value.Length);
            buf.AddRange(value);
        }//WriteBytes

        public static void WriteString(List<byte> buf, string value)
        {
            byte[] array = Encoding.UTF8.GetBytes(value);
            WriteUint32(buf, (uint)array.Length);
            buf.AddRange(array);
        }//WriteString

        public static void WriteMpint(List<byte> buf, UBigInteger value)
        {
            // The code treats GetBytes as least-significant-first, so after the reverse bin[0] is
            // the most significant byte.
            byte[] bin = value.GetBytes();
            Array.Reverse(bin);
            // A first byte of 128 or more would have its top bit read as a sign, so a zero byte is
            // inserted and counted in the length; 0x80 becomes 00 00 00 02 00 80, while 0x7F stays
            // 00 00 00 01 7F.
            if (bin[0] < 128)
            {
                BufferUtil.WriteUint32(buf, (uint)bin.Length);
            }//if
            else
            {
                BufferUtil.WriteUint32(buf, (uint)bin.Length + 1);
                buf.Add(0);
            }//else
            buf.AddRange(bin);
        }//WriteMpint

        public static void WriteMpint(List<byte> buf, byte[] value)
        {
            // The bytes are written as given, so the caller must already supply big-endian bytes
            // with any needed leading zero.
            WriteUint32(buf, (uint)value.Length);
            buf.AddRange(value);
        }

        public static void WriteNamelist(List<byte> buf, string[] values)
        {
            // The names are joined with commas and sent as one string; an empty array yields a
            // zero-length string.
            string joined = string.Join(",", values);
            BufferUtil.WriteString(buf, joined);
        }//WriteNamelist

        public static byte ReadByte(byte[] buf, ref int offset)
        {
            return buf[offset++];
        }//ReadByte

        public static bool ReadBoolean(byte[] buf, ref int offset)
        {
            // Any nonzero byte reads as true.
            return !(buf[offset++]==0);
        }//ReadBoolean

        public static uint ReadUint32(byte[] buf, ref int offset)
        {
            uint value;
            if (BitConverter.IsLittleEndian)
            {
                // Each byte is shifted into place, most significant first. A byte of 128 or more
                // goes negative in the int shift, but the cast to uint keeps the same bits, so FF
                // FF FF FF reads as 4294967295.
                value = (uint)(buf[offset] << 24) + (uint)(buf[offset + 1] << 16) +
                    (uint)(buf[offset + 2] << 8) + (uint)buf[offset + 3];
            }//if
            else
                value = BitConverter.ToUInt32(buf, offset);

            offset += 4;
            return value;
        }//ReadUint32

        public static ulong ReadUint64(byte[] buf, ref int offset)
        {
            if (BitConverter.IsLittleEndian)
            {
                ulong value = 0;
                // Eight bytes are folded in with shifts from 56 down to 0, so the first byte ends
                // up most significant; this branch advances offset inside the loop.
                for (int i = 56; i >= 0; i -= 8)
                {
                    value += ((ulong)buf[offset++] << i);
                }//for
                return value;
            }//if
            ulong value2= BitConverter.ToUInt64(buf, offset);
            offset += 8;
            return value2;
        }//ReadUint64

        public static long ReadInt64(byte[] buf, ref int offset)
        {
            ulong value = ReadUint64(buf, ref offset);
            // The unsigned bits are reinterpreted as signed through a byte round-trip in host
            // order, so 0xFFFFFFFFFFFFFFFF comes back as -1.
            return BitConverter.ToInt64(BitConverter.GetBytes(value), 0);
        }//ReadInt64

        public static string ReadString(byte[] buf, ref int offset)
        {
            int length =(int) ReadUint32(buf, ref offset);
            // A length that runs past the end of the array makes GetString throw
            // ArgumentOutOfRangeException.
            string value= Encoding.UTF8.GetString(buf, offset, length);
            offset += length;

            return value;
        }//ReadString

        public static byte[] ReadBytes(byte[] buf, ref int offset)
        {
            int length = (int)ReadUint32(buf, ref offset);
            byte[] value=new byte[length];
            Array.Copy(buf, offset, value, 0, length);
            offset += length;
            return value;
        }//ReadBytes

        public static UBigInteger ReadMpint(byte[] buf, ref int offset)
        {
            int length = (int)ReadUint32(buf, ref offset);
            byte[] value = new byte[length];
            Array.Copy(buf, offset, value, 0, length);
            // Wire bytes are big-endian; reversing them gives least-significant-first for
            // UBigInteger, and a leading zero sign byte becomes a trailing zero.
            Array.Reverse(value);
            offset += length;
            return new UBigInteger(value);
        }//ReadMpint


        public static string[] ReadNamelist(byte[] buf, ref int offset)
        {
            string value = ReadString(buf, ref offset);
            // An empty string splits into one empty name, not an empty array.
            return value.Split(new char[] { ',' });
        }//ReadNamelist

        public static byte[] GetBytes(UBigInteger value)
        {
            byte[] bin = value.GetBytes();
            // A trailing zero in the least-significant-first array is a zero top byte. It is
            // dropped before reversing, so [0x80, 0x00] becomes [0x80]; otherwise the whole array
            // is reversed.
            if (bin[bin.Length - 1] == 0)
            {
                byte[] dup = new byte[bin.Length - 1];
                Array.Copy(bin, 0, dup, 0, bin.Length - 1);
                Array.Reverse(dup);
                return dup;
            }//if
            else
            {
                Array.Reverse(bin);
                return bin;
            }//else
        }//GetBytes
    }//BufferUtil
}
