/*
 * Holds a CIE xy chromaticity as two doubles and exposes each one scaled to a 16-bit integer,
 * rounded to the nearest value.
 */
using System;

namespace HSPI_ZigbeePlus.Util
{
    // Represents a color in the CIE xy space.
    public class CieColor
    {
        public double RawX { get; private set; }
        public double RawY { get; private set; }

        public UInt16 X
        {
            // Adding 0.5 before the cast truncates makes this round to nearest: RawX 0.5 gives
            // 32767.5 + 0.5, which becomes 32768.
            get { return (ushort)((RawX * 65535d) + 0.5); }
        }

        public UInt16 Y
        {
            get { return (ushort)((RawY * 65535d) + 0.5); }
        }

        public CieColor(double x, double y)
        {
            RawX = x;
            RawY = y;
        }
    }
}
