using AlreLor.LogParser.InputFormats;
using AlreLor.PortableLogParser.Common.Outputers;
using AlreLor.RunningApplication;
using System;
using System.Collections.Generic;
using System.Data.SQLite; // nuget package
using System.Linq;
using System.Text;

namespace AlreLor.PortableLogParser.Common
{
    /// <summary>
    /// Maintain new instance of this class for every LPL command execution.
    /// This class is a facade which helps build query for the LogParser internal language
    /// </summary>
    public class QueryBuilder
    {

        /// <summary>
        /// Log filtering levels
        /// </summary>
        [Flags]
        public enum FilterLevelEnum
        {
            NoFilter = 0x00,
            Information = 0x01,
            Warning = 0x02,
            Error = 0x04,
            Critical = 0x08,
            Verbose = 0x10,
            LogAlways = 0x20,
        }

        public enum FilterByDateEnum
        {
            NoFilter,
            Today,
            ThisMonth,
            ThisYear,
            Last24Hours,
            Last7Days,
            Last10Days,
            Last20Days,
            Last30Days,
            Last60Days,
            Last100Days,
            Last365Days,
            Last3Months,
            Last6Months,
            Last12Months,
            Last24Months,
            LastYear,
            Last2Years,
        }

        /// <summary>
        /// Number of records to load
        /// </summary>
        public enum RecordsCountEnum
        {
            Load100 = 100,
            Load1000 = 1000,
            Load10000 = 10000,
            Load100000 = 100000,
            LoadAll = 0,
        }

        /// <summary>
        /// Input format you wish to use
        /// </summary>
        public string InputType { get; set; } = "";

        /// <summary>
        /// Desired name of the "event type" field. This will be field name, where messages like Warning, Error, Information, ... will be placed. This field is used with FilterLevel filters.
        /// </summary>
        public string EventTypeFieldName { get; set; } = "EventTypeName";

        /// <summary>
        /// Filter LOG levels. To filter more levels, simply use plus sign to combine them.
        /// </summary>
        public FilterLevelEnum FilterLevel { get; set; } = FilterLevelEnum.NoFilter;

        public FilterByDateEnum FilterDate { get; set; } = FilterByDateEnum.NoFilter;

        /// <summary>
        /// Limit number of return records. 0 returns all records
        /// </summary>
        public int? Limit { get; set; } = (int)RecordsCountEnum.Load100;

        /// <summary>
        /// Enables you to start selecting records from given offset
        /// </summary>
        public int? Offset { get; set; } = null;

        /// <summary>
        /// Source data of the log like input, where to read logs from.
        /// Leave blank to read from standart input.
        /// </summary>
        public string DataSourcePath { get; set; } = "";

        /// <summary>
        /// Log input format specific options
        /// </summary>
        public string DataSourceOptions { get; set; } = "";

        /// <summary>
        /// The temporary and hardcoded table name.
        /// </summary>
        public string TableName = "logs"; // hardcoded tablename

        /// <summary>
        /// Returns the query string necessary to initialize a SELECT command
        /// </summary>
        /// <returns>SQLite initialization string</returns>
        public string GetCreateVirtualTableStatement()
        {
            return "DROP TABLE IF EXISTS [" + TableName + "];" +
                Environment.NewLine +
                "CREATE VIRTUAL TABLE [" + TableName + "] USING ParsingModule('" + DataSourcePath?.Replace("'", "''") + "', '-i:" + InputType?.Replace("'", "''") + " " + DataSourceOptions?.Replace("'", "''").TrimStart() + "');";
        }

        public string GetSelectStatement()
        {
            StringBuilder sbl = new StringBuilder();
            sbl.AppendLine("SELECT * FROM " + TableName + " ");

            StringBuilder sblw = new StringBuilder();
            if (FilterLevel != FilterLevelEnum.NoFilter)
            {
                sblw.Append(EventTypeFieldName + " IN (");
                if ((FilterLevel & FilterLevelEnum.Information) != 0)
                    sblw.Append("'Information', 'Info',");
                if ((FilterLevel & FilterLevelEnum.Warning) != 0)
                    sblw.Append("'Warning',");
                if ((FilterLevel & FilterLevelEnum.Error) != 0)
                    sblw.Append("'Error',");
                if ((FilterLevel & FilterLevelEnum.Verbose) != 0)
                    sblw.Append("'Verbose',");
                if ((FilterLevel & FilterLevelEnum.LogAlways) != 0)
                    sblw.Append("'LogAlways',");
                if ((FilterLevel & FilterLevelEnum.Critical) != 0)
                    sblw.Append("'Critical',");
                sblw.Remove(sblw.Length - 1, 1); // remove comma
                sblw.AppendLine(")");
            }

            DateTime dateFrom = DateTime.MinValue;
            switch (FilterDate)
            {
                case FilterByDateEnum.Today:
                    dateFrom = DateTime.Today;
                    break;
                case FilterByDateEnum.ThisMonth:
                    dateFrom = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
                    break;
                case FilterByDateEnum.ThisYear:
                    dateFrom = new DateTime(DateTime.Today.Year, 1, 1);
                    break;
                case FilterByDateEnum.Last24Hours:
                    dateFrom = DateTime.Now.AddHours(-24);
                    break;
                case FilterByDateEnum.Last7Days:
                    dateFrom = DateTime.Now.AddDays(-7);
                    break;
                case FilterByDateEnum.Last10Days:
                    dateFrom = DateTime.Now.AddDays(-10);
                    break;
                case FilterByDateEnum.Last20Days:
                    dateFrom = DateTime.Now.AddDays(-20);
                    break;
                case FilterByDateEnum.Last30Days:
                    dateFrom = DateTime.Now.AddDays(-30);
                    break;
                case FilterByDateEnum.Last60Days:
                    dateFrom = DateTime.Now.AddDays(-60);
                    break;
                case FilterByDateEnum.Last100Days:
                    dateFrom = DateTime.Now.AddDays(-100);
                    break;
                case FilterByDateEnum.Last365Days:
                    dateFrom = DateTime.Now.AddDays(-365);
                    break;
                case FilterByDateEnum.Last3Months:
                    dateFrom = DateTime.Now.AddMonths(-3);
                    break;
                case FilterByDateEnum.Last6Months:
                    dateFrom = DateTime.Now.AddMonths(-6);
                    break;
                case FilterByDateEnum.Last12Months:
                    dateFrom = DateTime.Now.AddMonths(-12);
                    break;
                case FilterByDateEnum.Last24Months:
                    dateFrom = DateTime.Now.AddMonths(-24);
                    break;
                case FilterByDateEnum.LastYear:
                    dateFrom = DateTime.Now.AddYears(-1);
                    break;
                case FilterByDateEnum.Last2Years:
                    dateFrom = DateTime.Now.AddYears(-2);
                    break;
            }

            if(dateFrom > DateTime.MinValue)
            {
                if (sblw.Length > 0)
                    sblw.AppendLine("AND");
                sblw.AppendLine($"(TimeCreated >= '{dateFrom:o}')");
            }

            if (sblw.Length > 0)
            {
                sbl.AppendLine("WHERE ");
                sbl.Append(sblw.ToString());
            }

            if ((Limit??0) > 0)
                sbl.AppendLine($"LIMIT {Limit} ");
            else if ((Offset ?? 0) > 0)
                sbl.AppendLine("LIMIT -1 ");
            if ((Offset ?? 0) > 0)
                sbl.AppendLine($"OFFSET {Offset} ");

            return sbl.ToString();
        }

        /// <summary>
        /// Returns complete query, which consist of initialization header and query statement
        /// </summary>
        /// <returns>LogParser query string</returns>
        public string GetQuery()
        {
            StringBuilder sbq = new StringBuilder();

            sbq.AppendLine("-- Initialize");
			sbq.AppendLine(GetCreateVirtualTableStatement());
			sbq.AppendLine();

			sbq.AppendLine("-- Select data");
			sbq.AppendLine(GetSelectStatement());

			return sbq.ToString();
        }

        /// <summary>
        /// Create an instance of LogParser.LogParserInputContext based on Input Type in InputFormat enumerator
        /// </summary>
        /// <returns></returns>
        public object CreateReader()
        {
            return ParsingReaderFactory.CreateReader("-i:" + InputType + " " + DataSourceOptions?.Replace("'", "''").Replace("\"", "\"\""));
        }

    }
}
