/*
 * Exports the result sets of a SQLite query into an Excel workbook, one worksheet per result set,
 * streaming the rows rather than building each sheet in memory. WriteHeader must run first: it
 * creates the package, the stylesheet and the Sheets collection that later calls append to. For
 * each result set, WriteTableHeader opens a worksheet writer, classifies the columns by type and
 * writes the header row. WriteRecordText then emits one row per record through that writer, and
 * WriteTableFooter closes it. WriteFooter saves and disposes the package, and the cell helpers
 * pick styles by position in the stylesheet GenerateStylesheet builds.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

using AlreLor.ApplicationBuildingBlocksCS;
using System.Data.SQLite;

namespace AlreLor.PortableLogParser.Common.Outputers
{
    /// <summary>
    /// Class for output log parser results to Microsoft Excel.
    /// </summary>

    public class ExcelOutoputer : CommonOutputer
    {
        /// <summary>
        /// Whether to skip NULL database fields or write them as empty cells.
        /// </summary>

        public bool IgnoreNullFields { get; set; } = true;

        /// <summary>
        /// Output file path.
        /// </summary>

        public string ExcelFile { get; set; } = "";

        /// <summary>
        /// Package opened in WriteHeader and disposed in WriteFooter; every other member reaches
        /// the workbook through it.
        /// </summary>
        private SpreadsheetDocument spreadsheet;
        /// <summary>
        /// The workbook's Sheets element; GetUniqueSheetName scans it for names already taken, so
        /// it must exist before any table is started.
        /// </summary>
        private Sheets sheets;
        private Sheet sheet;
        /// <summary>
        /// Streaming writer for the current worksheet, created per table in WriteTableHeader and
        /// closed in WriteTableFooter; row writes go through it.
        /// </summary>
        private OpenXmlWriter writer;
        /// <summary>
        /// Type flags indexed by the reader's column ordinal, rebuilt for every table;
        /// WriteRecordText uses them to choose the cell kind for each value.
        /// </summary>
        private bool[] IsIntegerColumn;
        private bool[] IsDecimalColumn;
        private bool[] IsDateTimeColumn;
        private bool[] IsBooleanColumn;
        /// <summary>
        /// Column letters by ordinal, for example index 0 is "A" and index 27 is "AB", joined with
        /// the row number to form cell references.
        /// </summary>
        private string[] excelColumnNames;

        /// <summary>
        /// Start exporting to Microsoft Excel spreadsheet.
        /// </summary>

        protected override void WriteHeader(SQLiteDataReader reader)
        {
            // create spreadsheet
            spreadsheet = SpreadsheetDocument.Create(ExcelFile, SpreadsheetDocumentType.Workbook);

            // add empty workbook
            spreadsheet.AddWorkbookPart();
            // BookViews is appended before the Sheets element, matching the element order the
            // workbook schema expects.
            spreadsheet.WorkbookPart.Workbook = new DocumentFormat.OpenXml.Spreadsheet.Workbook();
            spreadsheet.WorkbookPart.Workbook.Append(new OpenXmlElement[] { new BookViews(new OpenXmlElement[] { new WorkbookView() }) });

            // add stylesheet
            var stylesheetPart = spreadsheet.WorkbookPart.AddNewPart<WorkbookStylesPart>("rIdStyles");
            // The cell helpers set StyleIndex values 1 to 7, which point into this stylesheet's
            // cell formats, so it has to be attached before any cell is written.
            var stylesheet = GenerateStylesheet();
            stylesheetPart.Stylesheet = stylesheet;

            // create worksheet collection
            sheets = spreadsheet.WorkbookPart.Workbook.AppendChild(new Sheets());
        }

        /// <summary>
        /// Save spreadsheet on to disk.
        /// </summary>

        protected override void WriteFooter(SQLiteDataReader reader)
        {
            // The workbook element is saved before the package itself, and Dispose then releases
            // the file; a further export needs a fresh WriteHeader call.
            spreadsheet.WorkbookPart.Workbook.Save();
            spreadsheet.Save();
            spreadsheet.Dispose();
        }

        /// <summary>
        /// Sheet for one output table.
        /// </summary>

        protected override void WriteTableHeader(SQLiteDataReader reader, int resultIndex)
        {
            // The sheet is named after the source table of the first column; with no columns, or
            // when the reader returns a blank name, it falls back to "Table N", so resultIndex 0
            // gives "Table 1".
            string tableName = reader.FieldCount > 0 ? reader.GetTableName(0) : null;
            if (string.IsNullOrWhiteSpace(tableName)) tableName = $"Table {resultIndex + 1}";
            // The raw table name may contain characters Excel rejects, or may repeat an earlier
            // table's name, so it is cleaned and made unique here.
            tableName = GetUniqueSheetName(tableName, resultIndex);

            // make sure that the sheet is present in the workbook
            WorksheetPart worksheetPart = spreadsheet.WorkbookPart.AddNewPart<WorksheetPart>();
            // Id holds the relationship id that ties the Sheet entry to its worksheet part;
            // SheetId is resultIndex + 1, so sheet ids follow the result order.
            sheet = new Sheet()
            {
                Id = spreadsheet.WorkbookPart.GetIdOfPart(worksheetPart),
                SheetId = (uint)resultIndex + 1,
                Name = tableName
            };
            // Appending now means a later table's GetUniqueSheetName call sees this name as taken.
            sheets.Append(new OpenXmlElement[] { sheet });

            // create worksheet
            writer = OpenXmlWriter.Create(worksheetPart, Encoding.UTF8);
            // The writer streams XML in order, so the worksheet's children must be written in
            // schema order, Columns before SheetData.
            writer.WriteStartElement(new DocumentFormat.OpenXml.Spreadsheet.Worksheet());

            // process columns
            int numColumns = reader.FieldCount;

            // detect value columns
            IsIntegerColumn = new bool[numColumns + 1];
            // Each array has one slot more than the column count, and names are computed for
            // ordinals 0 to numColumns inclusive; with 3 columns that gives "A" to "D".
            IsDecimalColumn = new bool[numColumns + 1];
            IsDateTimeColumn = new bool[numColumns + 1];
            IsBooleanColumn = new bool[numColumns + 1];
            excelColumnNames = new string[numColumns + 1];

            // calculate Excel columns
            for (int j = 0; j <= numColumns; j++)
                excelColumnNames[j] = GetExcelColumnName(j + 1);

            // detect value column types
            for (int j = 0; j < numColumns; j++)
            {
                // The flags are set from the reader's reported field type once per table, not from
                // each value, so every row of a column is treated alike.
                Type columnType = reader.GetFieldType(j);
                IsIntegerColumn[j] = false;
                IsDecimalColumn[j] = false;
                IsDateTimeColumn[j] = false;
                IsBooleanColumn[j] = false;

                // Nullable<T> is unwrapped first so a nullable int still counts as Int32; types
                // not listed here, such as string or byte arrays, leave all four flags false and
                // become text cells.
                switch (Type.GetTypeCode(columnType.IsGenericType && columnType.GetGenericTypeDefinition() == typeof(Nullable<>) ? Nullable.GetUnderlyingType(columnType) : columnType))
                {
                    case TypeCode.DateTime:
                        IsDateTimeColumn[j] = true;
                        break;
                    case TypeCode.Single:
                    case TypeCode.Double:
                    case TypeCode.Decimal:
                        IsDecimalColumn[j] = true;
                        break;
                    case TypeCode.Byte:
                    case TypeCode.SByte:
                    case TypeCode.Int16:
                    case TypeCode.UInt16:
                    case TypeCode.Int32:
                    case TypeCode.UInt32:
                    case TypeCode.Int64:
                    case TypeCode.UInt64:
                        IsIntegerColumn[j] = true;
                        break;
                    case TypeCode.Boolean:
                        IsBooleanColumn[j] = true;
                        break;
                }
            }

            // add columns
            Columns columns = new Columns();
            for (uint j = 0; j < numColumns; j++)
            {
                // Widths are in Excel character units; text columns get 40, and since the switch
                // sets at most one flag per column, only one override applies.
                double width = 40;
                if (IsIntegerColumn[j]) width = 10;
                if (IsDecimalColumn[j]) width = 18;
                if (IsDateTimeColumn[j]) width = 25;
                if (IsBooleanColumn[j]) width = 8;

                // The zero-based ordinal j is turned into a one-based column number inside
                // CustomColumnWidth.
                Column column = CustomColumnWidth(j, width);
                columns.Append(new OpenXmlElement[] { column });
            }
            // Columns is written as a whole element before SheetData is opened, as the worksheet
            // schema orders them.
            writer.WriteElement(columns);

            // include worksheet data
            writer.WriteStartElement(new SheetData());

            // first row for header text
            uint rowIndex = 1;
            // Row 1 holds the column names; WriteRecordText numbers data rows as recordIndex + 1,
            // so recordIndex 1 lands on row 2.
            writer.WriteStartElement(new Row { RowIndex = rowIndex });

            for (int j = 0; j < numColumns; j++)
            {
                string cellValue = reader.GetName(j);
                // The reference for the header row is the column letters plus "1", for example
                // "C1".
                AppendHeaderTextCell(excelColumnNames[j] + "1", cellValue, writer);
            }

            // Only the Row is closed here; SheetData stays open so WriteRecordText can add rows,
            // and WriteTableFooter closes it.
            writer.WriteEndElement(); // heading row
        }

        /// <summary>
        /// Finalize sheet before starting a new one.
        /// </summary>

        protected override void WriteTableFooter(SQLiteDataReader reader, int resultIndex)
        {
            // Closes the SheetData opened in WriteTableHeader; closing the writer then finishes
            // this worksheet part, and the next table creates its own writer.
            writer.WriteEndElement(); // sheetdata
            writer.Close();  // stop worksheet writer
        }

        /// <summary>
        /// Each row is opened and closed inside WriteRecordText, so nothing is needed around a
        /// record.
        /// </summary>
        protected override void WriteRecordHeader(SQLiteDataReader reader, long recordIndex) { }

        protected override void WriteRecordFooter(SQLiteDataReader reader, long recordIndex) { }

        /// <summary>
        /// Write single row inside output sheet.
        /// </summary>

        protected override void WriteRecordText(SQLiteDataReader reader, long recordIndex)
        {
            // determine number of columnns
            int numRowColumns = reader.FieldCount;

            // start the row
            uint rowIndex = (uint)recordIndex + 1;
            // The streaming writer cannot go back, so rows must arrive in increasing row order.
            writer.WriteStartElement(new Row { RowIndex = rowIndex });

            // write each value
            for (int j = 0; j < numRowColumns; j++)
            {
                // A SQL NULL comes back as DBNull.Value, so it is tested alongside null.
                object cellValue = reader.GetValue(j);

                // NULL values become empty text cells whatever the column's type. Other values are
                // routed by the flags computed in WriteTableHeader, in the order boolean, date,
                // integer, decimal, then text. A value that Convert cannot turn into the flagged
                // type throws, for example a non-numeric string in an integer column.
                if (cellValue == null || cellValue == DBNull.Value)
                    AppendTextCell($"{excelColumnNames[j]}{rowIndex}", null, writer);
                else if (IsBooleanColumn[j])
                    AppendBooleanCell($"{excelColumnNames[j]}{rowIndex}"
                                     , cellValue != null && Convert.ToBoolean(cellValue)
                                     , writer);
                else if (IsDateTimeColumn[j])
                    AppendDateTimeCell($"{excelColumnNames[j]}{rowIndex}"
                                     , cellValue != null ? Convert.ToDateTime(cellValue) : default(DateTime)
                                     , writer);
                else if (IsIntegerColumn[j])
                    AppendIntegerCell($"{excelColumnNames[j]}{rowIndex}"
                                     , cellValue == null ? 0 : Convert.ToInt64(cellValue)
                                     , writer);
                else if (IsDecimalColumn[j])
                    AppendDecimalCell($"{excelColumnNames[j]}{rowIndex}"
                                   , cellValue == null ? 0 : Convert.ToDouble(cellValue)
                                     , writer);
                else
                    AppendTextCell($"{excelColumnNames[j]}{rowIndex}"
                                  , cellValue != null ? cellValue.ToString() : null
                                  , writer);
            }

            writer.WriteEndElement(); // data row
        }

        #region Excel and OpenXml helpers

        /// <summary>
        /// Create ExcelStyle sheet.
        /// </summary>

        private static Stylesheet GenerateStylesheet()
        {
            // Builds a fixed stylesheet whose cell format positions are the StyleIndex values the
            // cell helpers use: 0 default, 1 time, 2 time with milliseconds, 3 date, 4 date-time,
            // 5 date-time with milliseconds, 6 integer, 7 decimal, 8 four decimals, 9 text.
            Stylesheet ss = new Stylesheet();

            Fonts fts = new Fonts();
            // Index 0 - The default font.
            Font ft = new Font();
            FontName ftn = new FontName();
            ftn.Val = "Calibri";
            FontSize ftsz = new FontSize();
            ftsz.Val = 11;
            ft.FontName = ftn;
            ft.FontSize = ftsz;
            fts.Append(ft);
            // Each collection's Count attribute is set from its actual number of children so the
            // two stay consistent.
            fts.Count = (UInt32)Convert.ToUInt32(fts.ChildElements.Count);

            Fills fills = new Fills();
            // Index 0 - The default fill.  
            Fill fill;
            PatternFill patternFill;
            fill = new Fill();
            patternFill = new PatternFill();
            // Fill 0 has no pattern and fill 1 is Gray125; these are the two fills every Excel
            // stylesheet starts with.
            patternFill.PatternType = (PatternValues)PatternValues.None;
            fill.PatternFill = patternFill;
            fills.Append(fill);
            // Index 1 - The default fill of gray 125 (required)  
            fill = new Fill();
            patternFill = new PatternFill();
            patternFill.PatternType = (PatternValues)PatternValues.Gray125;
            fill.PatternFill = patternFill;
            fills.Append(fill);
            fills.Count = (UInt32)Convert.ToUInt32(fills.ChildElements.Count);

            Borders borders = new Borders();
            // Index 0 - The default border.  
            Border border = new Border();
            // A border with all sides present and empty acts as "no border" and is the default at
            // index 0.
            border.LeftBorder = new LeftBorder();
            border.RightBorder = new RightBorder();
            border.TopBorder = new TopBorder();
            border.BottomBorder = new BottomBorder();
            border.DiagonalBorder = new DiagonalBorder();
            borders.Append(border);
            borders.Count = (UInt32)Convert.ToUInt32(borders.ChildElements.Count);

            // Cell style formats.  
            CellStyleFormats csfs = new CellStyleFormats();
            // The single cell style format that the Normal cell style and every cell format refer
            // to through FormatId 0.
            CellFormat cf = new CellFormat();
            cf.NumberFormatId = 0;
            cf.FontId = 0;
            cf.FillId = 0;
            cf.BorderId = 0;
            csfs.Append(cf);
            csfs.Count = (UInt32)Convert.ToUInt32(csfs.ChildElements.Count);

            // Cell formats.
            uint iExcelIndex = 164;
            // Custom number format ids are numbered up from 164, the first id available for custom
            // formats, because the lower ids are reserved for Excel's built-in formats.
            NumberingFormats nfs = new NumberingFormats();
            CellFormats cfs = new CellFormats();

            // Index 0 - The default cell format.  
            cf = new CellFormat();
            // Cell format 0 uses built-in number format 0 and is what cells with no StyleIndex
            // get, such as text and boolean cells.
            cf.NumberFormatId = 0;
            cf.FontId = 0;
            cf.FillId = 0;
            cf.BorderId = 0;
            cf.FormatId = 0;
            cfs.Append(cf);

            NumberingFormat nfTimeOfDay = new NumberingFormat();
            nfTimeOfDay.NumberFormatId = (UInt32)(iExcelIndex++);
            nfTimeOfDay.FormatCode = StringValue.FromString("hh:mm:ss");
            nfs.Append(nfTimeOfDay);

            // The order of the cfs.Append calls fixes each format's index; adding or reordering
            // entries shifts the StyleIndex values used by AppendDateTimeCell, AppendIntegerCell
            // and AppendDecimalCell.
            cf = new CellFormat();
            cf.NumberFormatId = nfTimeOfDay.NumberFormatId;
            cf.FontId = 0;
            cf.FillId = 0;
            cf.BorderId = 0;
            cf.FormatId = 0;
            // ApplyNumberFormat makes Excel honour the custom format instead of the one inherited
            // from the cell style.
            cf.ApplyNumberFormat = BooleanValue.FromBoolean(true);
            cfs.Append(cf);

            NumberingFormat nfTimeOfDayMS = new NumberingFormat();
            nfTimeOfDayMS.NumberFormatId = (UInt32)(iExcelIndex++);
            nfTimeOfDayMS.FormatCode = StringValue.FromString("hh:mm:ss.000");
            nfs.Append(nfTimeOfDayMS);

            cf = new CellFormat();
            cf.NumberFormatId = nfTimeOfDayMS.NumberFormatId;
            cf.FontId = 0;
            cf.FillId = 0;
            cf.BorderId = 0;
            cf.FormatId = 0;
            cf.ApplyNumberFormat = BooleanValue.FromBoolean(true);
            cfs.Append(cf);

            NumberingFormat nfDate = new NumberingFormat();
            nfDate.NumberFormatId = (UInt32)(iExcelIndex++);
            nfDate.FormatCode = StringValue.FromString("dd/mm/yyyy");
            nfs.Append(nfDate);

            cf = new CellFormat();
            cf.NumberFormatId = nfDate.NumberFormatId;
            cf.FontId = 0;
            cf.FillId = 0;
            cf.BorderId = 0;
            cf.FormatId = 0;
            cf.ApplyNumberFormat = BooleanValue.FromBoolean(true);
            cfs.Append(cf);

            NumberingFormat nfDateTime = new NumberingFormat();
            nfDateTime.NumberFormatId = (UInt32)(iExcelIndex++);
            nfDateTime.FormatCode = StringValue.FromString("dd/mm/yyyy hh:mm:ss");
            nfs.Append(nfDateTime);

            cf = new CellFormat();
            cf.NumberFormatId = nfDateTime.NumberFormatId;
            cf.FontId = 0;
            cf.FillId = 0;
            cf.BorderId = 0;
            cf.FormatId = 0;
            cf.ApplyNumberFormat = BooleanValue.FromBoolean(true);
            cfs.Append(cf);

            NumberingFormat nfDateTimeMS = new NumberingFormat();
            nfDateTimeMS.NumberFormatId = (UInt32)(iExcelIndex++);
            nfDateTimeMS.FormatCode = StringValue.FromString("dd/mm/yyyy hh:mm:ss.000");
            nfs.Append(nfDateTimeMS);

            cf = new CellFormat();
            cf.NumberFormatId = nfDateTimeMS.NumberFormatId;
            cf.FontId = 0;
            cf.FillId = 0;
            cf.BorderId = 0;
            cf.FormatId = 0;
            cf.ApplyNumberFormat = BooleanValue.FromBoolean(true);
            cfs.Append(cf);

            NumberingFormat nfInteger = new NumberingFormat();
            nfInteger.NumberFormatId = (UInt32)(iExcelIndex++);
            nfInteger.FormatCode = StringValue.FromString("#,##0");
            nfs.Append(nfInteger);

            cf = new CellFormat();
            cf.NumberFormatId = nfInteger.NumberFormatId;
            cf.FontId = 0;
            cf.FillId = 0;
            cf.BorderId = 0;
            cf.FormatId = 0;
            cf.ApplyNumberFormat = BooleanValue.FromBoolean(true);
            cfs.Append(cf);

            NumberingFormat nfDecimal = new NumberingFormat();
            nfDecimal.NumberFormatId = (UInt32)(iExcelIndex++);
            // Shows at least two and at most seven decimals with thousands grouping, so 1234.5
            // displays as "1,234.50".
            nfDecimal.FormatCode = StringValue.FromString("#,##0.00#####");
            nfs.Append(nfDecimal);

            cf = new CellFormat();
            cf.NumberFormatId = nfDecimal.NumberFormatId;
            cf.FontId = 0;
            cf.FillId = 0;
            cf.BorderId = 0;
            cf.FormatId = 0;
            cf.ApplyNumberFormat = BooleanValue.FromBoolean(true);
            cfs.Append(cf);

            NumberingFormat nfDecimal4 = new NumberingFormat();
            nfDecimal4.NumberFormatId = (UInt32)(iExcelIndex++);
            nfDecimal4.FormatCode = StringValue.FromString("#,##0.0000");
            nfs.Append(nfDecimal4);

            cf = new CellFormat();
            cf.NumberFormatId = nfDecimal4.NumberFormatId;
            cf.FontId = 0;
            cf.FillId = 0;
            cf.BorderId = 0;
            cf.FormatId = 0;
            cf.ApplyNumberFormat = BooleanValue.FromBoolean(true);
            cfs.Append(cf);

            NumberingFormat nfText = new NumberingFormat();
            nfText.NumberFormatId = (UInt32)(iExcelIndex++);
            // "@" is the text format code.
            nfText.FormatCode = StringValue.FromString("@");
            nfs.Append(nfText);

            cf = new CellFormat();
            cf.NumberFormatId = nfText.NumberFormatId;
            cf.FontId = 0;
            cf.FillId = 0;
            cf.BorderId = 0;
            cf.FormatId = 0;
            cf.ApplyNumberFormat = BooleanValue.FromBoolean(true);
            cfs.Append(cf);

            nfs.Count = (UInt32Value)Convert.ToUInt32(nfs.ChildElements.Count);
            cfs.Count = (UInt32Value)Convert.ToUInt32(cfs.ChildElements.Count);

            // Append this part as a child to the stylesheet document.  
            ss.Append(nfs);
            // Number formats were appended first, and the remaining parts follow in the order the
            // stylesheet schema requires: fonts, fills, borders, cell style formats, cell formats,
            // cell styles, differential formats, table styles.
            ss.Append(fts);
            ss.Append(fills);
            ss.Append(borders);
            ss.Append(csfs);
            ss.Append(cfs);

            CellStyles css = new CellStyles();
            CellStyle cs = new CellStyle();
            // BuiltinId 0 marks this as Excel's built-in Normal style, tied to cell style format
            // 0.
            cs.Name = "Normal";
            cs.FormatId = 0;
            cs.BuiltinId = 0;
            css.Append(cs);
            css.Count = (UInt32Value)Convert.ToUInt32(css.ChildElements.Count);

            ss.Append(css);

            DifferentialFormats dfs = new DifferentialFormats();
            // Empty differential formats and table styles are written with Count 0; the table
            // style defaults name Excel's built-in styles.
            dfs.Count = 0;
            ss.Append(dfs);

            TableStyles tss = new TableStyles();
            tss.Count = 0;
            tss.DefaultTableStyle = "TableStyleMedium9";
            tss.DefaultPivotStyle = "PivotStyleLight16";
            ss.Append(tss);

            return ss;
        }

        /// <summary>
        /// Create Excel column with given width.
        /// </summary>

        private static Column CustomColumnWidth(uint columnIndex, double columnWidth)
        {
            // Min and Max are one-based and equal, so the width covers exactly one column;
            // columnIndex 0 sets column A.
            Column column = new Column()
            {
                Min = columnIndex + 1,
                Max = columnIndex + 1,
                Width = columnWidth,
                CustomWidth = true
            };

            return column;
        }

        /// <summary>
        /// Add Excel header cell to a sheet.
        /// </summary>

        public static void AppendHeaderTextCell(string cellReference, string cellStringValue, OpenXmlWriter writer)
        {
            Cell cell = new Cell();
            cell.CellReference = cellReference;

            // Text is stored directly in the cell with the "str" type instead of through a shared
            // string table, so the package needs no shared strings part.
            cell.DataType = CellValues.String;
            CellValue cellValue = new CellValue();
            cellValue.Text = cellStringValue;
            cell.CellValue = cellValue;

            writer.WriteElement(cell);
        }

        /// <summary>
        /// Write some text to Excel cell.
        /// </summary>

        public static void AppendTextCell(string cellReference, string cellStringValue, OpenXmlWriter writer)
        {
            Cell cell = new Cell();
            cell.CellReference = cellReference;

            cell.DataType = CellValues.String;
            CellValue cellValue = new CellValue();
            // A null string leaves the value element empty, which is how NULL fields appear in the
            // sheet.
            cellValue.Text = cellStringValue;
            cell.CellValue = cellValue;

            writer.WriteElement(cell);
        }

        /// <summary>
        /// Write some boolean to Excel cell.
        /// </summary>

        public static void AppendBooleanCell(string cellReference, bool? cellVal, OpenXmlWriter writer)
        {
            Cell cell = new Cell();
            cell.CellReference = cellReference;

            cell.DataType = CellValues.Boolean;

            CellValue cellValue = new CellValue();
            // Excel stores booleans as "1" or "0"; a null value leaves the cell empty.
            cellValue.Text = cellVal.HasValue ? (cellVal.Value ? "1" : "0") : null;
            cell.Append(cellValue);

            writer.WriteElement(cell);
        }

        /// <summary>
        /// Write some datetime to Excel cell.
        /// </summary>

        public static void AppendDateTimeCell(string cellReference, DateTime? cellV, OpenXmlWriter writer)
        {
            Cell cell = new Cell();
            cell.CellReference = cellReference;

            cell.DataType = CellValues.Number;

            String cellValue = null;

            if (cellV.HasValue)
            {
                var cellVal = cellV.Value;
                // ToOADate returns days as a double with the time of day as the fraction, so noon
                // adds 0.5 to the day number; invariant culture keeps '.' as the decimal
                // separator.
                cellValue = cellVal.ToOADate().ToString(CultureInfo.InvariantCulture);

                // values on the first day of a base year are treated as time of day
                if (cellVal.Day == 1 && cellVal.Month == 1 && (cellVal.Year == 1900 || cellVal.Year == 1970 || cellVal.Year == 1))
                    cell.StyleIndex = (uint)(cellVal.Millisecond == 0 ? 1 : 2);
                else if (cellVal.TimeOfDay.Ticks == 0)
                    cell.StyleIndex = (uint)3;
                else
                    cell.StyleIndex = (uint)(cellVal.Millisecond == 0 ? 4 : 5);
            }

            CellValue cellValueObject = new CellValue();
            cellValueObject.Text = cellValue;
            cell.CellValue = cellValueObject;

            writer.WriteElement(cell);
        }

        /// <summary>
        /// Write some integer to Excel cell.
        /// </summary>

        public static void AppendIntegerCell(string cellReference, long? cellVal, OpenXmlWriter writer)
        {
            Cell cell = new Cell();
            cell.CellReference = cellReference;

            cell.DataType = CellValues.Number;
            // Style 6 is the "#,##0" integer format, so 12345 displays as "12,345" while the
            // stored value stays 12345.
            cell.StyleIndex = (uint)6;

            CellValue cellValue = new CellValue();
            cellValue.Text = cellVal.HasValue ? cellVal.Value.ToString() : null;
            cell.CellValue = cellValue;

            writer.WriteElement(cell);
        }

        /// <summary>
        /// Write some decimal number to Excel cell.
        /// </summary>

        public static void AppendDecimalCell(string cellReference, double? cellVal,
                                             OpenXmlWriter writer)
        {
            Cell cell = new Cell();
            cell.CellReference = cellReference;

            cell.DataType = CellValues.Number;
            // Style 7 is the decimal format; InvariantCulture on the next line keeps the stored
            // number in the '.' form the file format needs in any locale.
            cell.StyleIndex = (uint)7;

            CellValue cellValue = new CellValue();
            cellValue.Text = cellVal.HasValue ? cellVal.Value.ToString(CultureInfo.InvariantCulture) : null;
            cell.CellValue = cellValue;

            writer.WriteElement(cell);
        }

        /// <summary>
        /// Make a valid sheet name that is not yet used in the workbook.
        /// </summary>

        private string GetUniqueSheetName(string name, int resultIndex)
        {
            // Characters Excel forbids in sheet names are replaced with underscores before the
            // length limit is applied.
            foreach (char c in new[] { '[', ']', ':', '*', '?', '/', '\\' })
                name = name.Replace(c, '_');
            // Excel limits sheet names to 31 characters, and a name may not start or end with an
            // apostrophe; if trimming leaves nothing, the "Table N" fallback is used.
            if (name.Length > 31) name = name.Substring(0, 31);
            name = name.Trim('\'');
            if (string.IsNullOrWhiteSpace(name)) name = $"Table {resultIndex + 1}";
            string baseName = name;
            int n = 2;
            // Excel treats sheet names without regard to case, so "Log" and "LOG" collide. Each
            // collision tries the next suffix " (2)", " (3)" and so on, cutting the base so the
            // total stays at 31. A 31-character base with " (2)" keeps its first 27 characters.
            while (sheets.Elements<Sheet>().Any(s => string.Equals(s.Name?.Value, name, StringComparison.OrdinalIgnoreCase)))
            {
                string suffix = $" ({n++})";
                name = baseName.Substring(0, Math.Min(baseName.Length, 31 - suffix.Length)) + suffix;
            }
            return name;
        }

        /// <summary>
        /// Convert column number to Excel column name.
        /// </summary>

        private string GetExcelColumnName(int columnNumber)
        {
            string s = "";
            while (columnNumber > 0)
            {
                // Bijective base 26 with no zero digit, where 65 is 'A'. For 28, mod 1 gives 'B'
                // and the number becomes 1, then mod 0 gives 'A', producing "AB"; an input of 0 or
                // less returns an empty string.
                int mod = (columnNumber - 1) % 26;
                s = Convert.ToChar(65 + mod).ToString() + s;
                columnNumber = (columnNumber - mod) / 26;
            }
            return s;
        }

        #endregion

    }
}
