/*
 * Extension helpers for converting integers and strings to enums, checking for XML attributes and
 * child elements, and joining or splitting separated text.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace VelsaLia.FormMaster
{
    public static class Extensions
    {
        public static T ToEnum<T>(this int value) where T : struct
        {
            return (T)Enum.ToObject(typeof(T), value);
        }

        // Takes a member's name or its number.
        public static T ToEnum<T>(this string value) where T : struct
        {
            // Matching ignores case, and text that names no member makes Enum.Parse throw.
            return (T)Enum.Parse(typeof(T), value, true);
        }

        public static int EnumToInt<T>(this T value) where T : struct
        {
            return Convert.ToInt32(value);
        }

        public static bool AttributeExists(this XElement element, string name)
        {
            return element.Attribute(name) != null;
        }

        public static bool ElementExists(this XElement element, string name)
        {
            return element.Element(name) != null;
        }

        public static string ToCsv(this IEnumerable<string> values)
        {
            return string.Join(",", values);
        }

        public static string[] FromCSV(this string value, char separator)
        {
            // Null or empty input gives an empty array rather than one empty element, so callers
            // can loop over the result without checking it. For example, "a,b" split on ',' gives
            // two items.
            return string.IsNullOrEmpty(value) ? new string[0] : value.Split(separator);
        }
    }
}
