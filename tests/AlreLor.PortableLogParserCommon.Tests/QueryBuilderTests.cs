/*
 * Builds queries with QueryBuilder and runs them through ParsingModule. The event log test writes
 * a real .evtx file with EvtxWriter. It points the EVT input at that folder through the factory's
 * shared defaults, and resets them in finally so later tests get the usual defaults.
 */
using System;
using System.IO;
using System.Linq;
using AlreLor.PortableLogParser.Common;
using TestsShared;
using Xunit;

namespace AlreLor.PortableLogParserCommon.Tests
{
    public class QueryBuilderTests
    {
        [Fact]
        public void EventLogQuery_FiltersByLevelAndDate()
        {
            var dir = Db.TempDir();
            // Windows event levels are 2 Error, 3 Warning and 4 Information. Only 2 and 4 are
            // expected, so event 1 must fail the level filter and event 3, three days old, the
            // date filter.
            EvtxWriter.Write(Path.Combine(dir, "Application.evtx"), new[]
            {
                new EvtxEvent { EventId = 1, Level = 4 },
                new EvtxEvent { EventId = 2, Level = 3 },
                new EvtxEvent { EventId = 3, Level = 2, TimeCreated = DateTime.UtcNow.AddDays(-3) },
                new EvtxEvent { EventId = 4, Level = 2 },
            });
            // The program's start sets the EVT defaults from its options, as here the log folder.
            ParsingReaderFactory.SetInputFormatDefaultProperties("EVT", new AlreLor.LogParser.InputFormats.WindowsEventLogEx { LogsFolder = dir });
            var query = new QueryBuilder
            {
                InputType = "EVT",
                DataSourcePath = "Application",
                FilterLevel = QueryBuilder.FilterLevelEnum.Warning | QueryBuilder.FilterLevelEnum.Error,
                FilterDate = QueryBuilder.FilterByDateEnum.Last24Hours,
            }.GetQuery();
            System.Collections.Generic.IEnumerable<System.Data.DataRow> rows;
            try
            {
                // Db.Query loads the rows into a DataTable inside the try, so they are read before
                // the defaults are reset.
                rows = Db.Query(query).Rows.Cast<System.Data.DataRow>();
            }
            finally
            {
                ParsingReaderFactory.ResetInputFormatDefaultProperties("EVT");
            }
            Assert.Equal(new object[] { 2L, 4L }, rows.Select(r => r["EventId"]).ToArray());
        }

        [Fact]
        public void OffsetWithoutLimitSkipsTheFirstRows()
        {
            // Numbers 1..5 minus the first two leaves 3 rows, with Limit 0 applying no cap.
            var query = new QueryBuilder { DataSourcePath = "1,5", InputType = "Numbers", Limit = 0, Offset = 2 }.GetQuery();
            Assert.Equal(3, Db.Query(query).Rows.Count);
        }
    }
}
