/*
 * Builds output writers from a format name or an argument string. A name maps to a fresh writer.
 * Through GetOutputFormatPropertiesObject, properties stored per format by
 * SetOutputFormatDefaultProperties can be copied onto that fresh writer by serializing.
 * CreateWriter reads an optional config file and chooses the format. It then takes a seeded or
 * plain writer and applies the config-file arguments first and the command-line arguments last, so
 * command-line values are set after them. The defaults store is one static, case-insensitive
 * concurrent dictionary shared by every caller in the process.
 */
using AlreLor.LogParser.InputFormats;
using AlreLor.PortableLogParser.Common.Outputers;
using AlreLor.RunningApplication;
using AlreLor.Utilities;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace AlreLor.PortableLogParser.Common
{
    public class OutputerFactory
    {
        /// <summary>
        /// Values start at 1. GetInputFormatPropertiesObjectInternal needs a case for each member,
        /// or asking for that member throws.
        /// </summary>
        private enum OutputTypes
        {
            [AlreLor.Utilities.EnumDescriptionAttribute("Default output")]
            Default = 1,
            [AlreLor.Utilities.EnumDescriptionAttribute("TXT file as table")]
            TXT = 2,
            [AlreLor.Utilities.EnumDescriptionAttribute("TXT file as list")]
            TXTLIST = 3,
            [AlreLor.Utilities.EnumDescriptionAttribute("Excel file (.xslx)")]
            Excel = 4,
        }

        /// <summary>
        /// Pairs are (enum name, description), in the order Enum.GetValues gives, which is
        /// ascending numeric value.
        /// </summary>
        public static List<Tuple<string, string>> GetAllOutputFormats()
        {
            List<Tuple<string, string>> result = new List<Tuple<string, string>>();

            foreach (OutputTypes inputType in Enum.GetValues(typeof(OutputTypes)))
            {
                result.Add(new Tuple<string, string>(inputType.ToString(), AlreLor.Utilities.EnumDescriptionAttribute.GetEnumDescription(inputType)));
            }

            return result;
        }

        /// <summary>
        /// Some output formats need to be pre-set befor creating so they would miss default values.
        /// Use SetOutputFormatDefaultProperties method to overwrite them.
        /// </summary>
        private static ConcurrentDictionary<string, OutputerBase> m_defaultOptions = new ConcurrentDictionary<string, OutputerBase>(StringComparer.InvariantCultureIgnoreCase);

        /// <summary>
        /// A null defaultProperties removes the entry for inputType instead of storing null. The
        /// object is stored by reference and is only copied when a writer is built.
        /// </summary>
        public static void SetOutputFormatDefaultProperties(string inputType, OutputerBase defaultProperties)
        {
            if (defaultProperties == null)
                ResetInputFormatDefaultProperties(inputType);
            else
                m_defaultOptions.AddOrUpdate(inputType, defaultProperties, (key, existingVal) => defaultProperties);
        }

        /// <summary>
        /// Returns the removed object, or null if nothing was stored under that name.
        /// </summary>
        public static OutputerBase ResetInputFormatDefaultProperties(string inputType)
        {
            OutputerBase outpt;
            m_defaultOptions.TryRemove(inputType, out outpt);
            return outpt;
        }

        /// <summary>
        /// Returns output format options based on the output format name
        /// </summary>
        /// <param name="inputType">Output format</param>
        /// <returns>New instance of given output format</returns>
        public static OutputerBase GetOutputFormatPropertiesObject(string inputType, bool bUseDefaultsCache = true)
        {
            try
            {
                OutputerBase cachedProps;
                // The lookup ignores case, so "txt" finds defaults stored under "TXT". Passing
                // false skips stored defaults entirely.
                if (bUseDefaultsCache && m_defaultOptions.TryGetValue(inputType, out cachedProps))
                {
                    // If there are cached properties, copy them into a new instance
                    object newProps = GetInputFormatPropertiesObjectInternal(inputType);
                    // The stored object is dumped and loaded onto a new instance, so callers never
                    // get the stored object itself.
                    SerializationHelpers.SetObject(ref newProps, SerializationHelpers.DumpObject(cachedProps));
                    return (OutputerBase)newProps;
                }
            }
            catch (Exception)
            {
                // Outside a debugger, any failure while copying is swallowed and a plain writer is
                // returned instead.
                if (System.Diagnostics.Debugger.IsAttached)
                    throw;
            }

            return GetInputFormatPropertiesObjectInternal(inputType);
        }

        private static OutputerBase GetInputFormatPropertiesObjectInternal(string inputType)
        {
            OutputTypes outputType;
            // Enum.TryParse also accepts numeric text. "4" gives Excel, but "9" parses to an
            // undefined value, matches no case and ends in the NotImplementedException below.
            if (!Enum.TryParse(inputType.ToUpper(), true, out outputType))
                throw new ArgumentException("Unknown input format: " + inputType);

            OutputerBase newObject = null;

            switch (outputType)
            {
                case OutputTypes.Default:
                    newObject = new DefaultOutputer();
                    break;
                case OutputTypes.Excel:
                    newObject = new ExcelOutoputer();
                    break;
                case OutputTypes.TXT:
                    newObject = new TableTextOutput();
                    break;
                case OutputTypes.TXTLIST:
                    newObject = new ListTextOutoput();
                    break;
            }

            if (newObject == null)
                throw new NotImplementedException(string.Format("Deprecated input format {0}", outputType));

            return newObject;
        }

        public static OutputerBase CreateWriter(string lplPropsString)
        {
            var args = new List<CommandLineArguments>();
            CommandLineArguments clOptions = new CommandLineArguments(lplPropsString);
            // The config file name is the first non-blank value of o.config or config.
            string configName = (new string[] { clOptions["o.config"], clOptions["o.config"], clOptions["config"] }).FirstOrDefault(x => !string.IsNullOrWhiteSpace(x));

            if (configName != null)
            {
                string configText = null;
                // Lines whose first non-space character is # are dropped as comments before the
                // text is parsed as arguments.
                using (Stream stm = InputOutput.StreamFactory.GetStream(configName))
                    configText = new InputOutput.AdvancedTextReader(stm, new InputOutput.AdvancedTextReaderOptions() { StartOfLineComment = "#", StartOfLineCommentCanStartWithSpaces = true }).ReadToEnd();

                args.Add(new CommandLineArguments(configText));
            }

            OutputTypes inputFormat;
            // Only a config file can fix the format here, and it takes precedence. With -o:TXT in
            // the file and -o:Excel on the command line, a TXT writer is built.
            CommandLineArguments inputFormatArgs = args.FirstOrDefault(x => x["o"] != null); // Is there any configuration file which defines the output format
            if (inputFormatArgs != null)
            {
                if (!Enum.TryParse(inputFormatArgs["o"], true, out inputFormat))
                    throw new Exception("Unknown input format in configuration file for the argument -o:" + inputFormatArgs["o"]);
            }
            else
            {
                // With no -o anywhere, the Default writer is used.
                inputFormat = OutputTypes.Default;
                if (clOptions["o"] != null)
                {
                    if (!Enum.TryParse(clOptions["o"], true, out inputFormat))
                        throw new Exception("Unknown input format for the argument -o:" + clOptions["o"]);
                }
            }

            bool bUseDefaultsCache = true;
            // Convert.ToBoolean accepts only "true" or "false" in any case. Other text, such as
            // "1", throws FormatException.
            if (clOptions["usefactorydefaults"] != null && Convert.ToBoolean(clOptions["usefactorydefaults"]))
                bUseDefaultsCache = false;

            object newObject = GetOutputFormatPropertiesObject(inputFormat.ToString(), bUseDefaultsCache);

            foreach (var arg in args)
                SerializationHelpers.SetObjectFromCmdLineString(ref newObject, arg);

            // Command-line arguments are applied after the config file's, so their values are the
            // ones set last.
            SerializationHelpers.SetObjectFromCmdLineString(ref newObject, clOptions);

            return (OutputerBase)newObject;
        }
    }
}
