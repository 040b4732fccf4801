// Stand-in for the Z-Wave library's helpers: the CRC-16 of the Z-Wave CRC-16 encapsulation and
// firmware update (CRC-CCITT, polynomial 0x1021, start value 0x1D0F) and an Intel HEX reader.
using System;
using System.Collections.Generic;
using System.IO;

namespace Zensys.Utils
{
    public static class Util
    {
        public static short CalcCrc16(List<byte> data)
        {
            ushort crc = 0x1D0F;
            foreach (var b in data)
            {
                crc ^= (ushort)(b << 8);
                for (int i = 0; i < 8; i++)
                    crc = (crc & 0x8000) != 0 ? (ushort)((crc << 1) ^ 0x1021) : (ushort)(crc << 1);
            }
            return unchecked((short)crc);
        }

        public static SortedList<short, List<byte>> ReadIntelHexFile(string path, byte fill) => ReadIntelHexData(File.ReadAllText(path), fill);

        /// <summary>Data records of an Intel HEX text, one list per 64 KB page (the key), gaps filled with fill.</summary>
        public static SortedList<short, List<byte>> ReadIntelHexData(string text, byte fill)
        {
            var pages = new SortedList<short, List<byte>>();
            int upper = 0;
            foreach (var raw in text.Split('\n'))
            {
                var line = raw.Trim();
                if (line.Length < 11 || line[0] != ':') continue;
                var rec = new byte[(line.Length - 1) / 2];
                for (int i = 0; i < rec.Length; i++) rec[i] = Convert.ToByte(line.Substring(1 + i * 2, 2), 16);
                byte sum = 0;
                foreach (var b in rec) sum += b;
                if (sum != 0) throw new InvalidDataException("Intel HEX checksum error: " + line);
                int count = rec[0], addr = (rec[1] << 8) | rec[2], type = rec[3];
                if (type == 1) break;
                if (type == 2) upper = ((rec[4] << 8) | rec[5]) << 4;
                else if (type == 4) upper = ((rec[4] << 8) | rec[5]) << 16;
                else if (type == 0)
                {
                    for (int i = 0; i < count; i++)
                    {
                        int a = upper + addr + i;
                        short page = (short)(a >> 16);
                        if (!pages.TryGetValue(page, out var l)) pages[page] = l = new List<byte>();
                        int off = a & 0xFFFF;
                        while (l.Count <= off) l.Add(fill);
                        l[off] = rec[4 + i];
                    }
                }
            }
            return pages;
        }

        /// <summary>The pages one after another, each page but the last filled to 64 KB.</summary>
        public static byte[] GetBytes(SortedList<short, List<byte>> pages, byte fill)
        {
            var all = new List<byte>();
            for (int i = 0; i < pages.Count; i++)
            {
                int start = pages.Keys[i] << 16;
                while (all.Count < start) all.Add(fill);
                all.AddRange(pages.Values[i]);
            }
            return all.ToArray();
        }
    }
}

namespace Zensys.ZWave
{
    public static class Tools
    {
        /// <summary>The CRC-16 of the first headerLength bytes of header followed by the first payloadLength bytes of payload.</summary>
        public static ushort ZW_CreateCrc16(byte[] header, byte headerLength, byte[] payload, byte payloadLength)
        {
            var data = new List<byte>();
            if (header != null) data.AddRange(new ArraySegment<byte>(header, 0, headerLength));
            if (payload != null) data.AddRange(new ArraySegment<byte>(payload, 0, payloadLength));
            return unchecked((ushort)Zensys.Utils.Util.CalcCrc16(data));
        }
    }
}

namespace Zensys.ZWave.Xml.Application
{
    public static class XmlConfigData
    {
        public static class cConfigDataIndex
        {
            /// <summary>The status of a sent frame before its callback arrives (no transmit status uses 0xFF).</summary>
            public enum zStatusTypes : byte { WAIT = 0xFF }
        }
    }
}
