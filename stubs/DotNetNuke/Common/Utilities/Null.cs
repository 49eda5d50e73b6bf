// Stand-in for the CMS host's API: Null, the host's "no value" for the simple types the module's objects hold, and its DBNull mapping.
using System;

namespace DotNetNuke.Common.Utilities
{
    public class Null
    {
        public static int NullInteger { get { return -1; } }
        public static byte NullByte { get { return 255; } }
        public static DateTime NullDate { get { return DateTime.MinValue; } }
        public static string NullString { get { return ""; } }
        public static bool NullBoolean { get { return false; } }

        /// <summary>The host's null value for a property type (what a DBNull column becomes).</summary>
        public static object SetNull(Type type)
        {
            if (type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Nullable<>)) return null;
            if (type.IsEnum) return Enum.ToObject(type, 0);
            if (type == typeof(string)) return NullString;
            if (type == typeof(int)) return NullInteger;
            if (type == typeof(byte)) return NullByte;
            if (type == typeof(DateTime)) return NullDate;
            if (type == typeof(bool)) return NullBoolean;
            return null;
        }

        /// <summary>Returns dbNull when the field holds the host's null value for its type, else the field.</summary>
        public static object GetNull(object objField, object objDBNull)
        {
            return IsNull(objField) ? objDBNull : objField;
        }

        public static bool IsNull(object objField)
        {
            if (objField == null || objField == DBNull.Value) return true;
            if (objField is int) return (int)objField == NullInteger;
            if (objField is byte) return (byte)objField == NullByte;
            if (objField is DateTime) return ((DateTime)objField).Date == NullDate.Date;
            if (objField is string) return (string)objField == NullString;
            if (objField is bool) return (bool)objField == NullBoolean;
            return false;
        }
    }
}
