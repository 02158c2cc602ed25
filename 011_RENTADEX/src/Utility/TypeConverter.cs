/*
 * Converts a string to a requested type by testing that type against a fixed chain: Color, any
 * enum, then common primitives, string and Guid. A type outside the chain gets the original string
 * back. Any parse failure is caught and turned into null, so a null input always yields null.
 */
using System;
using System.Drawing;

namespace RENTADEX.Utility
{
    public class TypeConverter
    {
        public static object ParseAndConvert(string value, Type convertToType)
        {
            object oReturn;
            try
            {
                if (convertToType.Equals(typeof(Color)))
                {
                    if (value.IndexOf('#') > -1)
                    {
                        // Replacing '#' with "FF" sets full alpha, so "#00FF00" becomes hex
                        // "FF00FF00", opaque green. A value that already has eight hex digits
                        // after '#' becomes ten digits, overflows Int32, and comes back as null.
                        oReturn = Color.FromArgb(Convert.ToInt32(value.Replace("#", "FF"), 16));
                    }
                    else
                    {
                        // Color.FromName does not throw for an unknown name; it returns a color
                        // whose ARGB value is 0.
                        oReturn = Color.FromName(value);
                    }
                }
                else if (convertToType.IsEnum)
                {
                    // Enum.Parse is case-sensitive here and also accepts numeric strings and
                    // comma-separated flag names.
                    oReturn = Enum.Parse(convertToType, value);
                }
                else if (convertToType.Equals(typeof(Boolean)))
                {
                    oReturn = Boolean.Parse(value);
                }
                else if (convertToType.Equals(typeof(Int32)))
                {
                    oReturn = Int32.Parse(value);
                }
                else if (convertToType.Equals(typeof(String)))
                {
                    oReturn = value;
                }
                else if (convertToType.Equals(typeof(Decimal)))
                {
                    // Number parsing follows the current thread culture, so which decimal
                    // separator is accepted depends on that culture.
                    oReturn = Decimal.Parse(value);
                }
                else if (convertToType.Equals(typeof(Int16)))
                {
                    oReturn = Int16.Parse(value);
                }
                else if (convertToType.Equals(typeof(Int64)))
                {
                    oReturn = Int64.Parse(value);
                }
                else if (convertToType.Equals(typeof(Single)))
                {
                    oReturn = Single.Parse(value);
                }
                else if (convertToType.Equals(typeof(Double)))
                {
                    oReturn = Double.Parse(value);
                }
                else if (convertToType.Equals(typeof(Byte)))
                {
                    oReturn = Byte.Parse(value);
                }
                else if (convertToType.Equals(typeof(Char)))
                {
                    oReturn = Char.Parse(value);
                }
                else if (convertToType.Equals(typeof(Guid)))
                {
                    oReturn = new Guid(value);
                }
                else
                {
                    oReturn = value;
                }
            }
            catch
            {
                return null;
            }
            return oReturn;
        }
    }
}
