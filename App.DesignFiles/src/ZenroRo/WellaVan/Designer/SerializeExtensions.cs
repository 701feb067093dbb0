/*
 * Converts colours to and from "$" followed by eight hex digits in alpha, red, green, blue order,
 * parsing each channel with the hex helpers.
 */
using System;
using System.Globalization;
using System.Windows.Media;
using Microsoft.FSharp.Core;
namespace ZenroRo.WellaVan.Designer
{
    [AutoOpen]
    internal static class SerializeExtensions
    {
        internal static int hexint(string value)
        {
            return Int32.Parse(value, NumberStyles.AllowHexSpecifier);
        }
        internal static byte hexbyte(string value)
        {
            return Byte.Parse(value, NumberStyles.AllowHexSpecifier);
        }
        internal static Color ColorFromHexString(string value)
        {
            if (!value.StartsWith("$"))
            {
                throw new ArgumentException("Invalid color string", "value");
            }

            Color aCol;
            try
            {
                // Reads pairs at positions 1, 3, 5 and 7, so "$FF102030" gives A=255, R=16, G=32,
                // B=48. A FormatException from a bad pair is rethrown as an ArgumentException.
                aCol = Color.FromArgb(hexbyte(value.Substring(1, 2)), hexbyte(value.Substring(3, 2)), hexbyte(value.Substring(5, 2)), hexbyte(value.Substring(7, 2)));
            }
            catch (FormatException e)
            {
                throw new ArgumentException("Invalid color string", "value", e);
            }
            return aCol;
        }
        internal static string ColorToHexString(Color a)
        {
            // Writes two upper-case hex digits per channel in the order that ColorFromHexString
            // reads.
            return String.Format("${0:X2}{1:X2}{2:X2}{3:X2}", a.A, a.R, a.G, a.B);
        }
    }
}
