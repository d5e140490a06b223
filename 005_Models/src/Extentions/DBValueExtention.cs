/*
 * Reads a DataRow column and returns the caller's default when the column holds DBNull. The second
 * overload can instead unbox the stored value as K and convert it to T.
 */
using System;
using System.Data;

namespace Models.Extentions
{
    public static class DBValueExtention
    {
        public static T DBValue<T>(this DataRow row, string columnName, T defaultValue = default(T))
        {
            if (!Convert.IsDBNull(row[columnName]))
            {
                // A direct cast only unboxes the exact stored type, so a mismatched T throws
                // InvalidCastException.
                return (T)row[columnName];
            }
            return defaultValue;
        }
        public static T DBValue<T, K>(this DataRow row, string columnName, bool fromGeneric, T defaultValue = default(T))
        {
            if (!Convert.IsDBNull(row[columnName]))
            {
                if (fromGeneric == false)
                {
                    return (T)row[columnName];
                }
                else
                {
                    // Example: a column holding a long 5 read with K = long and T = int is unboxed
                    // as long, then converted to the int 5.
                    return (T)Convert.ChangeType((K)row[columnName], typeof(T));
                }
            }
            return defaultValue;
        }
    }
}
