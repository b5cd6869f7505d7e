// Part of the stand-ins for the closed MC3062xDRV drivers (stubs/SecurityAccessThermoProject and
// stubs/AccessProject), compiled into both: reads a Motorola S-record (.MOT) firmware file into the
// 256-byte pages that the drivers write, unwritten bytes left at 0xFF.
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace M16CBoot
{
    internal static class MotFile
    {
        internal static SortedDictionary<int, byte[]> ReadPages(string motPath)
        {
            var pages = new SortedDictionary<int, byte[]>();
            foreach (string line in File.ReadAllLines(motPath))
            {
                if (line.Length < 4 || line[0] != 'S' || line[1] < '1' || line[1] > '3')
                    continue;
                int addressBytes = line[1] - '0' + 1;
                int count = int.Parse(line.Substring(2, 2), NumberStyles.HexNumber);
                int address = int.Parse(line.Substring(4, addressBytes * 2), NumberStyles.HexNumber);
                for (int i = 0; i < count - addressBytes - 1; i++)
                {
                    int at = address + i;
                    byte[] page;
                    if (!pages.TryGetValue(at & ~0xFF, out page))
                        pages[at & ~0xFF] = page = Enumerable.Repeat((byte)0xFF, 256).ToArray();
                    page[at & 0xFF] = byte.Parse(line.Substring(4 + addressBytes * 2 + i * 2, 2), NumberStyles.HexNumber);
                }
            }
            return pages;
        }
    }
}
