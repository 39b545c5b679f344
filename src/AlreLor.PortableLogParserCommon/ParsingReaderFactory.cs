/*
 * Builds the options object for a log input format, either from a format name or from a whole
 * argument string, and keeps a per-format table of caller-set defaults. Format names map to
 * members of the private InputTypes enum, and each member maps to a concrete reader type that
 * implements ILogParserInputContext. CreateReader takes the full path: it reads an optional config
 * file, picks the format, gets a base object (cached defaults applied unless factory defaults are
 * asked for), then overlays config-file arguments and then the incoming arguments, so the incoming
 * arguments are applied last.
 */
using AlreLor.InputOutput;
using AlreLor.RunningApplication;
using AlreLor.Utilities;
using AlreLor.LogParser.InputFormats;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace AlreLor.PortableLogParser.Common
{
    public class ParsingReaderFactory
    {
        #region Factory

        /// <summary>
        /// Defaults registered per format name; the comparer ignores case, so "csv" and "CSV" read
        /// and write the same entry, and the concurrent dictionary lets threads set and read
        /// defaults at once.
        /// </summary>
        private static ConcurrentDictionary<string,ILogParserInputContext> m_defaultOptions = new ConcurrentDictionary<string, ILogParserInputContext>(StringComparer.InvariantCultureIgnoreCase);

        /// <summary>
        /// Values start at 1 and go up in declaration order, which is also the order Enum.GetValues
        /// reports them; the description attributes supply the display text used by
        /// GetAllInputFormats and GetSampleComment.
        /// </summary>
        private enum InputTypes
        {
            [EnumDescriptionAttribute("Windows event log reader")]
            EVT = 1,
            [EnumDescriptionAttribute("EvtxECmd parser for Windows event logs")]
            EVTXECMD,
            [EnumDescriptionAttribute("Multi-line text parser using regular expressions (also supports Grok syntax)")]
            RegEx,
            [EnumDescriptionAttribute("Comma-separated values")]
            CSV,
            [EnumDescriptionAttribute("Tab-separated values")]
            TSV,
            [EnumDescriptionAttribute("W3C format reader (IIS, FTP, Apache, ISA, Exchange, SMTP, MediaSvc, etc.)")]
            W3C,
            [EnumDescriptionAttribute("Text line input format")]
            TextLine,
            [EnumDescriptionAttribute("Text word input format")]
            TextWord,
            [EnumDescriptionAttribute("Log4j/log4net XML Format")]
            log4jXML,
            [EnumDescriptionAttribute("JSON formated log")]
            JsonLog,
            [EnumDescriptionAttribute("Numbers table")]
            Numbers,
            [EnumDescriptionAttribute("Media files information")]
            MediaFiles,
            [EnumDescriptionAttribute("Delimiter-separated values")]
            Delimiter,
            [EnumDescriptionAttribute("Dates table")]
            Dates,
            [EnumDescriptionAttribute("Custom plugin built with Microsoft .Net")]
            CustomPlugin,
            [EnumDescriptionAttribute("Windows event log reader using legacy Win32 API)")]
            EVTXP,
        }

        public static List<Tuple<string, string>> GetAllInputFormats()
        {
            var inputFormats = new List<Tuple<string, string>> { };
            // Yields one (name, description) pair per enum member, such as ("CSV",
            // "Comma-separated values").
            foreach (InputTypes type in Enum.GetValues(typeof(InputTypes)))
            {
                inputFormats.Add(new Tuple<string, string>(type.ToString(), EnumDescriptionAttribute.GetEnumDescription(type)));
            }
            return inputFormats;
        }

        /// <summary>
        /// A null value means removal rather than storing null, so the cache never holds a null
        /// entry; otherwise AddOrUpdate replaces any existing entry for the name.
        /// </summary>
        public static void SetInputFormatDefaultProperties(string inputType, ILogParserInputContext defaultProperties)
        {
            if (defaultProperties == null)
            {
                ResetInputFormatDefaultProperties(inputType);

                return;
            }
            m_defaultOptions.AddOrUpdate(inputType, defaultProperties, (key, existingVal) =>
            {
                return defaultProperties;
            });
        }
        /// <summary>
        /// Returns the removed defaults object, or null when no entry existed for the name.
        /// </summary>
        public static ILogParserInputContext ResetInputFormatDefaultProperties(string inputType)
        {
            ILogParserInputContext defaultProperties = null;
            m_defaultOptions.TryRemove(inputType, out defaultProperties);
            return defaultProperties;
        }

        // Adding default settings this way causes that options that do not have explicit 
        // setter methods to be preserved during deserialization.
        // This would happen transparently and we only override members with explicit setters 
        // unless the caller explicitly chose to use factory defaults
        public static ILogParserInputContext GetInputFormatPropertiesObject(string inputType, bool bUseDefaultsCache = true)
        {
            try
            {
                ILogParserInputContext inputFormatDefaults;
                // Cached defaults are used only when the caller allows it and an entry exists; in
                // that case a new object for the format is built, the cached object is serialized
                // with DumpObject, and the result is applied onto the new object with SetObject.
                if (bUseDefaultsCache &&
                    m_defaultOptions.TryGetValue(inputType, out inputFormatDefaults))
                {
                    var propsObject = (object)GetInputFormatPropertiesObjectInternal(inputType);
                    SerializationHelpers.SetObject(ref propsObject, SerializationHelpers.DumpObject(inputFormatDefaults));
                    return (ILogParserInputContext)propsObject;
                }
            }
            catch (Exception)
            {
                // Any failure while applying cached defaults is dropped and the plain new object
                // from the line below is returned; under an attached debugger the exception is
                // rethrown instead.
                if (Debugger.IsAttached)
                    throw;
            }

            // Reached when the cache is bypassed, has no entry, or applying it failed; an unknown
            // name still throws ArgumentException here.
            return GetInputFormatPropertiesObjectInternal(inputType);
        }
        private static ILogParserInputContext GetInputFormatPropertiesObjectInternal(string inputType)
        {
            // Matching ignores case and Enum.TryParse also accepts numeric strings, so "3" selects
            // RegEx; a number with no matching case below leaves propsObject null.
            if (!Enum.TryParse<InputTypes>(inputType.ToUpper(), true, out var inputTypes))
                throw new ArgumentException("Unknown input format: " + inputType);

            ILogParserInputContext propsObject = null;
            switch (inputTypes)
            {
                case InputTypes.CSV:
                    // CSV and TSV are both DelimiterInputFormat with preset options; the C#
                    // literals hold the escaped text (backslash followed by t for TSV, two
                    // backslashes for the escape), not a literal tab or a single backslash.
                    propsObject = new DelimiterInputFormat { DelimiterOptions =
                    {
                        DelimiterCharacter = ",",
                        QuoteCharacter = "\"",
                        EscapeCharacter = "\\\\"
                    }
                    };
                    break;
                case InputTypes.TSV:
                    propsObject = new DelimiterInputFormat { DelimiterOptions =
                    {
                        DelimiterCharacter = "\\t",
                        QuoteCharacter = "\"",
                        EscapeCharacter = "\\\\"
                    }
                    };
                    break;
                case InputTypes.Dates:
                    propsObject = new UltimateDatesTable { };
                    break;
                case InputTypes.Numbers:
                    propsObject = new UltimateNumbersTable { };
                    break;
                case InputTypes.log4jXML:
                    propsObject = new Log4jXmlReader { };
                    break;
                case InputTypes.RegEx:
                    propsObject = new GrokRecrodInputFormat { };
                    break;
                case InputTypes.JsonLog:
                    propsObject = new JsonInputReader { };
                    break;
                case InputTypes.CustomPlugin:
                    propsObject = new CustomDotNetPlugin { };
                    break;
                case InputTypes.Delimiter:
                    propsObject = new DelimiterInputFormat { };
                    break;
                case InputTypes.W3C:
                    propsObject = new W3CLogFormatEnhanced { };
                    break;
                case InputTypes.TextLine:
                    propsObject = new TextLineInputFormat { };
                    break;
                case InputTypes.TextWord:
                    propsObject = new TextWordInputFormat { };
                    break;
                case InputTypes.EVT:
                    propsObject = new WindowsEventLogEx { };
                    break;
                case InputTypes.EVTXECMD:
                    propsObject = new EvtxECmdEventLogParser { };
                    break;
                case InputTypes.EVTXP:
                    propsObject = new WindowsEventLogXP { };
                    break;
                case InputTypes.MediaFiles:
                    propsObject = new MediaFilesMetaDataInputFormat { };
                    break;
            }


            // Reached for any parsed value that no case handles, such as a number outside the
            // enum's defined members.
            if (propsObject == null)
                throw new NotImplementedException($"Deprecated input format {inputTypes}");

            return propsObject;
        }

        /// <summary>
        /// Parses the incoming string into arguments and looks up a config file named by "i.config"
        /// or "config", taking the first non-blank value.
        /// </summary>
        public static ILogParserInputContext CreateReader(string lplPropsString)
        {
            List<CommandLineArguments> cmdList = new List<CommandLineArguments> { };

            var incomingArgs = new CommandLineArguments(lplPropsString);
            // If config file is specified, all arguments found therein will be combined 
            // with the ones from command line. On conflict, those from command line will be used.
            string inputConfigFile = new[] { incomingArgs["i.config"], incomingArgs["i.config"], incomingArgs["config"] }
                .Where(x => !string.IsNullOrWhiteSpace(x))
                .FirstOrDefault();

            // The config file is read with lines starting with "#", even after leading spaces,
            // treated as comments, and its text is parsed as one more argument set in cmdList.
            if (inputConfigFile != null)
            {
                using (AdvancedTextReader refStreamReader = new AdvancedTextReader(StreamFactory.GetStream(inputConfigFile),
                    new AdvancedTextReaderOptions { StartOfLineComment = "#", StartOfLineCommentCanStartWithSpaces = true }))
                {
                    string inputConfig = refStreamReader.ReadToEnd();
                    cmdList.Add(new CommandLineArguments(inputConfig));
                }
            }

            // TextLine is used when neither the config file nor the incoming arguments set -i.
            InputTypes inputType = InputTypes.TextLine;

            
            // An -i value from the config file is checked first and, when present, decides the
            // format even if the incoming arguments also set -i; an unparsable name from either
            // source throws.
            var inputTypeConfigArgs = cmdList.FirstOrDefault(x => x["i"] != null);
            if (inputTypeConfigArgs != null)
            {
                if (!Enum.TryParse(inputTypeConfigArgs["i"], true, out inputType))
                {
                    throw new Exception("Unknown input format in configuration file for the argument -i:" + inputTypeConfigArgs["i"]);
                }
            }
            else if (incomingArgs["i"] != null && !Enum.TryParse(incomingArgs["i"], true, out inputType))
            {
                throw new Exception("Unknown input format for the argument -i:" + incomingArgs["i"]);
            }

            bool useDefaultsCache = true;
            // Only a value that Convert.ToBoolean reads as true turns the cache off; text it
            // cannot read throws FormatException.
            if (incomingArgs["usefactorydefaults"] != null && Convert.ToBoolean(incomingArgs["usefactorydefaults"]))
                useDefaultsCache = false;

            // The parsed enum is turned back into its name, so GetInputFormatPropertiesObject
            // receives a name that always parses.
            object inputOptions = GetInputFormatPropertiesObject(inputType.ToString(), useDefaultsCache);

            // Config-file arguments go on first and the incoming arguments last, so a property set
            // in both ends with the incoming value.
            foreach (var args in cmdList)
                SerializationHelpers.SetObjectFromCmdLineString(ref inputOptions, args);

            SerializationHelpers.SetObjectFromCmdLineString(ref inputOptions, incomingArgs);

            return (ILogParserInputContext)inputOptions;
        }

        /// <summary>
        /// Builds a SQL comment line starting with "--" that names the format by its description.
        /// </summary>
        private static string GetSampleComment(InputTypes CurrentLogType)
        {
            string sampleText = "--";
            sampleText = string.Format("{0} This is a sample \"{1}\" query. You can change query type and its properties from the toolbar.", sampleText,
                EnumDescriptionAttribute.GetEnumDescription(CurrentLogType));
            return sampleText;
        }

        private static string GetSampleQuery(InputTypes CurrentLogType)
        {
            string sampleText = @"SELECT * FROM 'c:\LogFiles\*.log' LIMIT 100";
            return sampleText;
        }
        #endregion
    }
}
