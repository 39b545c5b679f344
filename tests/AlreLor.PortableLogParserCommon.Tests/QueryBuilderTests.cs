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
            EvtxWriter.Write(Path.Combine(dir, "Application.evtx"), new[]
            {
                new EvtxEvent { EventId = 1, Level = 4 },
                new EvtxEvent { EventId = 2, Level = 3 },
                new EvtxEvent { EventId = 3, Level = 2, TimeCreated = DateTime.UtcNow.AddDays(-3) },
                new EvtxEvent { EventId = 4, Level = 2 },
            });
            var query = new QueryBuilder
            {
                InputType = "EVT",
                DataSourcePath = "Application",
                DataSourceOptions = $"-LogsFolder:\"{dir}\"",
                FilterLevel = QueryBuilder.FilterLevelEnum.Warning | QueryBuilder.FilterLevelEnum.Error,
                FilterDate = QueryBuilder.FilterByDateEnum.Last24Hours,
            }.GetQuery();
            var rows = Db.Query(query).Rows.Cast<System.Data.DataRow>();
            Assert.Equal(new object[] { 2L, 4L }, rows.Select(r => r["EventId"]).ToArray());
        }
    }
}
