// Stand-in for the CMS host's API: CBO fills objects from a data reader by column name (case ignored),
// converting each value to the property's type and DBNull to the host's null value; the reader is closed.
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;

namespace DotNetNuke.Common.Utilities
{
    /// <summary>
    /// Unlike the host's CBO, which lets an object that implements IHydratable fill itself, this
    /// stub never calls Fill and always sets public writable properties by reflection.
    /// </summary>
    public class CBO
    {
        public static T FillObject<T>(IDataReader dr)
        {
            return (T)FillObject(dr, typeof(T));
        }

        public static object FillObject(IDataReader dr, Type objType)
        {
            try
            {
                return dr.Read() ? CreateObject(dr, objType) : null;
            }
            finally
            {
                dr.Close();
            }
        }

        public static List<T> FillCollection<T>(IDataReader dr)
        {
            var list = new List<T>();
            try
            {
                while (dr.Read())
                {
                    list.Add((T)CreateObject(dr, typeof(T)));
                }
            }
            finally
            {
                dr.Close();
            }
            return list;
        }

        private static object CreateObject(IDataReader dr, Type objType)
        {
            object obj = Activator.CreateInstance(objType);
            for (int i = 0; i < dr.FieldCount; i++)
            {
                PropertyInfo prop = objType.GetProperty(dr.GetName(i),
                    BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                if (prop == null || !prop.CanWrite) continue;
                prop.SetValue(obj, ChangeType(dr.GetValue(i), prop.PropertyType), null);
            }
            return obj;
        }

        internal static object ChangeType(object value, Type type)
        {
            if (value == null || value == DBNull.Value) return Null.SetNull(type);
            Type target = Nullable.GetUnderlyingType(type) ?? type;
            if (target.IsInstanceOfType(value)) return value;
            if (target.IsEnum)
            {
                return value is string ? Enum.Parse(target, (string)value, true) : Enum.ToObject(target, Convert.ToInt64(value));
            }
            if (target == typeof(Guid)) return value is byte[] ? new Guid((byte[])value) : new Guid(value.ToString());
            if (target == typeof(bool) && value is string)
            {
                string s = ((string)value).Trim();
                return s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase);
            }
            return Convert.ChangeType(value, target, System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
