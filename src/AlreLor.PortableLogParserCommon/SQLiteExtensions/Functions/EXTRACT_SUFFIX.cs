using System;
using System.Data.SQLite;

namespace AlreLor.PortableLogParser.Common.SQLiteExtensions.Functions
{
    /// <summary>
    /// Represents an SQLite function that extracts a suffix from a string.
    /// The `EXTRACT_SUFFIX` class extends `SQLiteFunction` and is registered as a custom function with SQLite.
    /// It takes 3 arguments: the main string, the occurrence index, and the delimiter string.
    /// Upon invocation, it processes the input parameters to determine the part of the string that follows a specified occurrence of the delimiter.
    /// </summary>
    [SQLiteFunction(Name = "EXTRACT_SUFFIX", Arguments = 3, FuncType = FunctionType.Scalar)]
    public class EXTRACT_SUFFIX : SQLiteFunction
    {
        /// <summary>
        /// Invokes the EXTRACT_SUFFIX function to extract a suffix from a string.
        /// </summary>
        /// <param name="args">
        /// The arguments passed to the function. The first argument is the string to extract from, the second argument is the occurrence index, and the third argument is the delimiter string.
        /// </param>
        /// <returns>
        /// The extracted suffix as a string, or null if no suffix is found.
        /// </returns>
        public override object Invoke(object[] args)
        {
            // Process the input parameters
            if (args == null || args.Length == 0)
            {
                return null;
            }
            var mainStr = Convert.ToString(args[0]);
            if (string.IsNullOrEmpty(mainStr))
            {
                return null;
            }
            if (args[1] == null || args[1] is DBNull)
            {
                return null;
            }
            var occurenceIndex = Convert.ToInt32(args[1]);
            if (occurenceIndex == 0)
            {
                return mainStr;
            }
            var delimiterStr = args.Length < 3 ? "," : Convert.ToString(args[2]);
            if (string.IsNullOrEmpty(delimiterStr))
            {
                return mainStr;
            }

            // Find the occurrences of the delimiter string
            var currentOccurrenceIndex = 0;
            var delimiterStrLength = delimiterStr.Length;
            var startPosList = new System.Collections.Generic.List<int>();
            startPosList.Add(0);
            for (var i = 0; i < mainStr.Length; i++)
            {
                if (mainStr[i] == delimiterStr[0] && delimiterStrLength <= mainStr.Length - i)
                {
                    if (delimiterStrLength == 1 || string.CompareOrdinal(mainStr, i, delimiterStr, 0, delimiterStrLength) == 0)
                    {
                        // Return the requested occurrence if found
                        if (occurenceIndex >= 0 && occurenceIndex == currentOccurrenceIndex)
                        {
                            var result = mainStr.Substring(startPosList[currentOccurrenceIndex]);
                            if (string.IsNullOrEmpty(result))
                            {
                                return null;
                            }
                            return result;
                        }

                        // Store the start position
                        currentOccurrenceIndex++;
                        startPosList.Add(i + delimiterStrLength);

                        // Skip to the end of the found delimiter string
                        i += delimiterStrLength - 1;
                    }
                }
            }

            // If specified delimiter string occurrence is not found
            if (currentOccurrenceIndex == 0 && occurenceIndex > 0)
            {
                return null;
            }

            // Calculate the actual index
            var actualIndex = occurenceIndex < 0 ? (currentOccurrenceIndex + occurenceIndex + 1) : occurenceIndex;
            if (actualIndex < 0)
            {
                return mainStr;
            }
            if (actualIndex > currentOccurrenceIndex)
            {
                return null;
            }

            // Return the suffix
            var startPos = startPosList[actualIndex];
            if (startPos == 0)
            {
                return mainStr;
            }
            else
            {
                var result = mainStr.Substring(startPos);
                if (string.IsNullOrEmpty(result))
                {
                    return null;
                }
                return result;
            }
        }
    }

    [SQLiteFunction(Name = "EXTRACT_SUFFIX", Arguments = 2, FuncType = FunctionType.Scalar)]
    public class EXTRACT_SUFFIX2 : EXTRACT_SUFFIX
    {
    }
}
