/*
 * Reads SQLite function arguments safely and registers SQLiteFunction classes on a connection. The
 * Get*Argument readers turn an out-of-range index into null, so functions bound with fewer
 * arguments can share one Invoke. BindAllFunction scans loaded assemblies by name prefix and binds
 * every type that carries SQLiteFunctionAttribute.
 */
using System;
using System.Data.SQLite;
using System.Linq;

namespace AlreLor.PortableLogParser.Common.SQLiteExtensions
{
    public static class Helpers
    {
        /// <summary>
        /// Null only when the index is out of range; Convert.ToString turns DBNull into an empty
        /// string, so SQL NULL arrives as "".
        /// </summary>
        public static string GetStringArgument(object[] args, int index)
        {
            if (args == null || index < 0 || index >= args.Length)
                return null;
            
            return Convert.ToString(args[index]);
        }

        public static int? GetIntegerArgument(object[] args, int index)
        {
            if (args == null || index < 0 || index >= args.Length)
                return null;

            // DBNull maps to null here, unlike the string reader; other values go through Convert,
            // which throws on text it cannot convert.
            return args[index] is DBNull ? (int?)null : Convert.ToInt32(args[index]);
        }

        public static DateTime? GetDateTimeArgument(object[] args, int index)
        {
            if (args == null || index < 0 || index >= args.Length)
                return null;

            return args[index] is DBNull ? (DateTime?)null : Convert.ToDateTime(args[index]);
        }

        /// <summary>
        /// Binds one instance using the first attribute found on its type and throws when the type
        /// has none.
        /// </summary>
        public static void BindFunction(SQLiteConnection connection, SQLiteFunction function) 
        {
            var functionAttribute = ((object)function).GetType().GetCustomAttributes(typeof(SQLiteFunctionAttribute), true).Cast<SQLiteFunctionAttribute>().ToArray();
            if (functionAttribute.Length == 0)
            {
                throw new InvalidOperationException("SQLiteFunction doesn't have SQLiteFunctionAttribute");
            }

            connection.BindFunction(functionAttribute[0], function);
        }

        public static void BindAllFunction(SQLiteConnection connection)
        {
            foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                // Only assemblies already loaded into the current AppDomain are searched, and
                // their names are compared in lower case against the prefix.
                if (assembly.FullName.ToLower().StartsWith("alrelor.portablelogparsercommon"))
                {
                    foreach (var type in assembly.GetTypes())
                    {
                        var functionAttribute = type.GetCustomAttributes(typeof(SQLiteFunctionAttribute), true).Cast<SQLiteFunctionAttribute>().ToArray();
                        if (functionAttribute.Length > 0)
                        {
                            // Each attributed type is created with its parameterless constructor,
                            // so every bound function needs one.
                            var function = (SQLiteFunction)Activator.CreateInstance(type);
                            connection.BindFunction(functionAttribute[0], function);
                        }

                    }
                }
            }
        }
    }
}
