using AlreLor.LogParser.InputFormats;
using System;
using System.Data.Common;
using System.Data.SQLite; // nuget
using System.Linq;

namespace AlreLor.PortableLogParser.Common
{
    /// <summary>
    /// Represents a virtual, read-only, forward-only table
    /// containing parsed log records.
    /// </summary>
    public class ParsingModuleVirtualTable : SQLiteVirtualTable
    {
        public ILogParserInputContext Reader = null;
        private readonly string m_inputParam;
        private readonly string m_inputPath;
        private bool m_readerTaken = false;

        public ParsingModuleVirtualTable(string[] arguments) : base(arguments)
        {
            // Module arguments:
            //  0: module name (e.g. ParsingModule)
            //  1: calling database name (e.g. main or other)
            //  2: table name (e.g. logs)
            //  3: string from create virtual table statment (location of the
            //     input data file to parse)
            //  4: optional input format options

            if (arguments.Length < 4)
                throw new ArgumentNullException("You must specify arguments in ParsingModule initialization: ParsingModule('from', 'options'). Ex. ParsingModule('c:\\logs\\text.log','-i:W3C'). Find out more in the documentation.");

            string input_param = "-i:EVT";
            string inputPath = arguments[3].Replace("''", "'"); // SQLite passes the quotes of a module argument as written
            if (arguments.Length > 4) // if there are some cmd line args
                input_param = arguments[4].Trim();

            // Dequote
            if (input_param.StartsWith("'"))
                input_param = input_param.Trim('\'').Replace("''", "'");
            if (input_param.StartsWith("\""))
                input_param = input_param.Trim('"');

            // parse the arguments of the virtual table to create the LogParser parser
            Reader = ParsingReaderFactory.CreateReader(input_param);
            Reader.OpenInput(inputPath);
            m_inputParam = input_param;
            m_inputPath = inputPath;
        }

        /// <summary>
        /// Gives each cursor a reader of its own: the first one gets the reader opened above, the
        /// next ones a new reader over the same input, so self-joins and repeated SELECTs read all rows.
        /// </summary>
        public ILogParserInputContext OpenReader()
        {
            if (!m_readerTaken)
            {
                m_readerTaken = true;
                return Reader;
            }
            var reader = ParsingReaderFactory.CreateReader(m_inputParam);
            reader.OpenInput(m_inputPath);
            return reader;
        }

        /// <summary>
        /// Opens the file and re-runs the searching. Specific for Parsing module.
        /// </summary>
        public void Reset()
        {
            IResetReader reset = Reader as IResetReader; // instead of this we could create new instance of Reader but that can cause reading problems if the original file is still openned somewhere
            if (reset != null && !m_readerTaken)
                reset.Reset();
        }
    }
}
