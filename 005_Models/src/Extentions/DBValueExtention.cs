using System;
using System.Data;

namespace Models.Extentions
{
    /// <summary>
    /// Reads DataRow columns, turning database NULL into a default value.
    /// </summary>
    public static class DBValueExtention
    {
        /// <summary>
        /// The cast is an unboxing cast, so T must match the stored type exactly; for example an
        /// Int64 column read as int throws.
        /// </summary>
        public static T DBValue<T>(this DataRow value, string columnNamer, T defaultValue = default(T))
        {
            if (!Convert.IsDBNull(value[columnNamer]))
            {
                return (T)value[columnNamer];
            }
            return defaultValue;
        }
        /// <summary>
        /// With fromGeneric set, the value is unboxed as K and then converted to T, for example a
        /// long 5 becomes the int 5.
        /// </summary>
        public static T DBValue<T, K>(this DataRow value, string columnNamer, bool fromGeneric, T defaultValue = default(T))
        {
            if (!Convert.IsDBNull(value[columnNamer]))
            {
                if (fromGeneric == false)
                {
                    return (T)value[columnNamer];
                }
                else
                {
                    return (T)Convert.ChangeType((K)value[columnNamer], typeof(T));
                }
            }
            return defaultValue;
        }
    }
}
