/*
 * Runs a two-row Numbers query through writers that OutputerFactory builds from option strings,
 * then reads back what each wrote. Output puts a new temp path in place of {file}. The writer
 * consumes the reader inside the using blocks, before the reader and the connection close. Output
 * then returns the path.
 */
using System.Data.SQLite;
using System.IO;
using System.Linq;
using AlreLor.PortableLogParser.Common;
using DocumentFormat.OpenXml.Packaging;
using Xunit;

namespace AlreLor.PortableLogParserCommon.Tests
{
    public class OutputerTests
    {
        static string Output(string options)
        {
            var file = Path.Combine(Db.TempDir(), "out");
            var writer = OutputerFactory.CreateWriter(options.Replace("{file}", file));
            using (var cnn = Db.Open())
            using (var cmd = new SQLiteCommand("CREATE VIRTUAL TABLE n USING ParsingModule('1,2', '-i:Numbers'); SELECT Number, Words FROM n", cnn))
            using (var reader = cmd.ExecuteReader())
                writer.OutputWriter(reader);
            return file;
        }

        [Fact]
        public void Txt_WritesATable()
        {
            var lines = File.ReadAllLines(Output("-o:TXT -TextFile:\"{file}\""));
            // Three lines come before the header row. Columns are tab-separated, and a leading
            // RowNo. column numbers the rows.
            Assert.Equal("RowNo.\tNumber\tWords", lines[3]);
            Assert.Equal(new[] { "1\t1\tone", "2\t2\ttwo" }, lines.Skip(4).ToArray());
        }

        [Fact]
        public void TxtList_WritesOneBlockPerRecord()
        {
            var text = File.ReadAllText(Output("-o:TXTLIST -TextFile:\"{file}\""));
            Assert.Contains("Record: 2 --->", text);
            Assert.Contains("Words:\ttwo", text);
        }

        [Fact]
        public void Excel_WritesAWorkbook()
        {
            var file = Output("-o:Excel -ExcelFile:\"{file}\"");
            using (var doc = SpreadsheetDocument.Open(file, false))
            {
                var sheet = doc.WorkbookPart.WorksheetParts.Single().Worksheet;
                var cells = sheet.Descendants<DocumentFormat.OpenXml.Spreadsheet.Cell>().Select(c => c.InnerText).ToArray();
                // Cells in document order: the header row first, then each data row, with the
                // numbers read back as text.
                Assert.Equal(new[] { "Number", "Words", "1", "one", "2", "two" }, cells);
            }
        }
    }
}
