// Stand-in for DevExpress.DashboardWin: a dashboard viewer and designer that show each item's data in plain WinForms controls.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DevExpress.DashboardCommon;
using DevExpress.DashboardCommon.Native;
using DevExpress.DashboardCommon.ViewerData;

namespace DevExpress.DashboardWin
{
    public enum DashboardArea { Dashboard, DashboardTitle, DashboardItem, DashboardItemCaption }
    public enum DashboardSaveCommand { Save, SaveAs }

    [Flags]
    public enum DashboardDesignerDataSourceType { None = 0, Sql = 1, Olap = 2, Excel = 4, EF = 8, Object = 16, Extract = 32, Federation = 64, Json = 128, XPO = 256 }

    public class DashboardClosingEventArgs : EventArgs
    {
        public bool IsDashboardModified { get; internal set; }
        public bool Cancel { get; set; }
    }

    public class DashboardOpeningEventArgs : EventArgs
    {
        public bool Handled { get; set; }
    }

    public class DashboardSavingEventArgs : EventArgs
    {
        public DashboardSavingEventArgs(DashboardSaveCommand command) { Command = command; }
        public DashboardSaveCommand Command { get; }
        public bool Handled { get; set; }
        public bool Saved { get; set; }
    }

    public class DashboardItemControlEventArgs : EventArgs
    {
        internal DashboardItemControlEventArgs(string itemName, Control control) { DashboardItemName = itemName; Control = control; ChartControl = control as XtraCharts.ChartControl; }
        public string DashboardItemName { get; }
        /// <summary>The plain control that shows the item.</summary>
        public Control Control { get; }
        /// <summary>Items are shown in plain grids, so there is no XtraGrid control behind them.</summary>
        public DevExpress.XtraGrid.GridControl GridControl => null;
        public XtraCharts.ChartControl ChartControl { get; }
    }

    /// <summary>A point of a dashboard item: its data, the clicked axis points and the rows under them.</summary>
    public class DashboardItemMouseHitTestEventArgs : EventArgs
    {
        readonly Dictionary<string, AxisPoint> m_Points;
        internal DashboardItemMouseHitTestEventArgs(string itemName, MultiDimensionalData data, IEnumerable<AxisPoint> points)
        {
            DashboardItemName = itemName; Data = data;
            m_Points = (points ?? Enumerable.Empty<AxisPoint>()).ToDictionary(p => p.AxisName);
        }
        public string DashboardItemName { get; }
        public MultiDimensionalData Data { get; }
        public AxisPoint GetAxisPoint(string axisName) => m_Points.TryGetValue(axisName ?? "", out var p) ? p : null;
        public AxisPoint GetAxisPoint() => m_Points.Values.FirstOrDefault();

        /// <summary>The source rows under the point (all the item's rows when no point was hit).</summary>
        public DashboardUnderlyingDataSet GetUnderlyingData()
        {
            if (Data == null) return new DashboardUnderlyingDataSet();
            var slice = Data;
            foreach (var p in m_Points.Values) slice = slice.GetSlice(p);
            return new DashboardUnderlyingDataSet(Data.Table, slice.Rows);
        }
    }

    public class DashboardItemMouseActionEventArgs : DashboardItemMouseHitTestEventArgs
    {
        internal DashboardItemMouseActionEventArgs(string itemName, MultiDimensionalData data, IEnumerable<AxisPoint> points) : base(itemName, data, points) { }
    }

    public class DashboardItemMouseEventArgs : DashboardItemMouseActionEventArgs
    {
        internal DashboardItemMouseEventArgs(string itemName, MultiDimensionalData data, IEnumerable<AxisPoint> points, MouseEventArgs mouse)
            : base(itemName, data, points) { Button = mouse.Button; X = mouse.X; Y = mouse.Y; }
        public MouseButtons Button { get; }
        public int X { get; }
        public int Y { get; }
    }

    /// <summary>The menu shown over a dashboard item; the items added are shown in a context menu.</summary>
    public class DashboardPopupMenu : DevExpress.XtraBars.PopupMenu { }

    public class DashboardPopupMenuShowingEventArgs : DashboardItemMouseHitTestEventArgs
    {
        internal DashboardPopupMenuShowingEventArgs(DashboardArea area, string itemName, MultiDimensionalData data, IEnumerable<AxisPoint> points, DashboardPopupMenu menu)
            : base(itemName, data, points) { DashboardArea = area; Menu = menu; }
        public DashboardArea DashboardArea { get; }
        public DashboardPopupMenu Menu { get; }
        public bool Allow { get; set; } = true;
    }

    public class DashboardDataSourceOptions
    {
        public DevExpress.DataAccess.DocumentLoadingBehavior ObjectDataSourceLoadingBehavior { get; set; }
    }

    /// <summary>Shows a dashboard: its title and one plain control per item, filled from the item's data source.</summary>
    public class DashboardViewer : UserControl, ISupportInitialize
    {
        readonly Label m_Title = new Label { Dock = DockStyle.Top, Height = 30, Font = new Font(SystemFonts.DefaultFont.FontFamily, 12f, FontStyle.Bold), TextAlign = ContentAlignment.MiddleLeft };
        readonly TableLayoutPanel m_Body = new TableLayoutPanel { Dock = DockStyle.Fill };
        readonly Dictionary<string, MultiDimensionalData> m_ItemData = new Dictionary<string, MultiDimensionalData>();
        Dashboard m_Dashboard;

        public DashboardViewer()
        {
            Controls.Add(m_Body);
            Controls.Add(m_Title);
        }

        public DashboardViewer(IContainer container) : this() { container?.Add(this); }

        public event EventHandler<DataLoadingEventArgs> DataLoading;
        public event EventHandler<DashboardConfigureDataConnectionEventArgs> ConfigureDataConnection;
        public event EventHandler<DashboardConnectionErrorEventArgs> ConnectionError;
        public event EventHandler<DashboardItemControlEventArgs> DashboardItemControlCreated;
        public event EventHandler<DashboardItemMouseActionEventArgs> DashboardItemClick;
        public event EventHandler<DashboardItemMouseActionEventArgs> DashboardItemDoubleClick;
        public event EventHandler<DashboardItemMouseEventArgs> DashboardItemMouseUp;
        public event EventHandler<DashboardItemMouseEventArgs> DashboardItemMouseDown;
        public event EventHandler<DashboardPopupMenuShowingEventArgs> PopupMenuShowing;

        public DashboardDataSourceOptions DataSourceOptions { get; } = new DashboardDataSourceOptions();
        /// <summary>
        /// Only stored in this stub, where item boxes get no print or export buttons; in
        /// DevExpress, setting it shows print and export buttons in the item captions.
        /// </summary>
        public bool AllowPrintDashboardItems { get; set; }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Dashboard Dashboard
        {
            get => m_Dashboard;
            set
            {
                if (m_Dashboard != null) { m_Dashboard.Changed -= Dashboard_Changed; m_Dashboard.LayoutLoaded -= Dashboard_LayoutLoaded; }
                m_Dashboard = value;
                if (m_Dashboard != null) { m_Dashboard.Changed += Dashboard_Changed; m_Dashboard.LayoutLoaded += Dashboard_LayoutLoaded; }
                ReloadData();
            }
        }

        void Dashboard_Changed(object sender, EventArgs e) => RenderDashboard();
        void Dashboard_LayoutLoaded(object sender, EventArgs e) { if (!IsDisposed) ReloadData(); LayoutLoaded?.Invoke(this, e); }
        internal event EventHandler LayoutLoaded;

        protected override void Dispose(bool disposing)
        {
            if (disposing && m_Dashboard != null) { m_Dashboard.Changed -= Dashboard_Changed; m_Dashboard.LayoutLoaded -= Dashboard_LayoutLoaded; }
            base.Dispose(disposing);
        }

        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>Loads every data source again (object sources through DataLoading, SQL and file sources by filling them) and redraws.</summary>
        public void ReloadData()
        {
            if (m_Dashboard != null)
                foreach (var ds in m_Dashboard.DataSources.ToList()) LoadDataSource(ds);
            RenderDashboard();
        }

        void LoadDataSource(IDashboardDataSource ds)
        {
            if (ds is DashboardObjectDataSource)
            {
                var e = new DataLoadingEventArgs(ds.Name, ds.ComponentName);
                DataLoading?.Invoke(this, e);
                if (e.Data != null) ds.Data = e.Data;
            }
            else if (ds is DashboardSqlDataSource sql)
            {
                var e = new DashboardConfigureDataConnectionEventArgs(sql.ConnectionName, sql.ConnectionParameters) { DataSourceName = sql.Name };
                ConfigureDataConnection?.Invoke(this, e);
                try { sql.Fill(e.ConnectionParameters); }
                catch (Exception ex) { ReportConnectionError(sql.ConnectionName, ex); }
            }
            else if (ds is DashboardExcelDataSource xls && !string.IsNullOrEmpty(xls.FileName))
            {
                try { xls.Fill(); }
                catch (Exception ex) { ReportConnectionError(xls.FileName, ex); }
            }
        }

        void ReportConnectionError(string name, Exception ex)
        {
            var e = new DashboardConnectionErrorEventArgs(name, ex);
            ConnectionError?.Invoke(this, e);
        }

        internal void RenderDashboard()
        {
            if (IsDisposed || Disposing) return;
            SuspendLayout();
            foreach (Control c in m_Body.Controls.Cast<Control>().ToList()) c.Dispose();
            m_Body.Controls.Clear();
            m_Body.RowStyles.Clear();
            m_Body.ColumnStyles.Clear();
            m_ItemData.Clear();
            m_Title.Visible = m_Dashboard?.Title.Visible ?? false;
            m_Title.Text = m_Dashboard?.Title.Text ?? "";
            var items = m_Dashboard?.Items.ToList() ?? new List<DashboardItem>();
            int cols = Math.Max(1, (int)Math.Ceiling(Math.Sqrt(items.Count))), rows = Math.Max(1, (int)Math.Ceiling(items.Count / (double)cols));
            m_Body.ColumnCount = cols; m_Body.RowCount = rows;
            for (int i = 0; i < cols; i++) m_Body.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f / cols));
            for (int i = 0; i < rows; i++) m_Body.RowStyles.Add(new RowStyle(SizeType.Percent, 100f / rows));
            foreach (var item in items)
            {
                var box = new GroupBox { Text = item.Name, Dock = DockStyle.Fill };
                Control content;
                try { content = CreateItemControl(item); }
                catch (Exception ex) { content = new Label { Text = ex.Message, ForeColor = Color.DarkRed }; }
                content.Dock = DockStyle.Fill;
                box.Controls.Add(content);
                m_Body.Controls.Add(box);
                DashboardItemControlCreated?.Invoke(this, new DashboardItemControlEventArgs(item.ComponentName, content));
            }
            ResumeLayout(true);
        }

        /// <summary>The item's rows as axes: a grid has one axis of its columns, other items group their rows by their dimensions.</summary>
        internal static MultiDimensionalData ItemData(DataDashboardItem item, out List<string> fields)
        {
            fields = new List<string>();
            var table = DataSourceHelper.GetRows(item.DataSource, item.DataMember);
            if (table == null) return null;
            var names = item is GridDashboardItem grid
                ? grid.Columns.OfType<GridDimensionColumn>().Select(c => c.Dimension?.DataMember)
                : item.AllDimensions().Select(d => d.DataMember);
            fields = names.Where(n => !string.IsNullOrEmpty(n) && table.Columns.Contains(n)).Distinct().ToList();
            var dims = fields.Select(f => new DimensionDescriptor(f, f)).ToList();
            var measures = item is GridDashboardItem ? new List<MeasureDescriptor>() : new List<MeasureDescriptor> { new MeasureDescriptor("Count", "Count", null) };
            var axes = new Dictionary<string, List<DimensionDescriptor>> { { item is GridDashboardItem ? "Default" : "Argument", dims } };
            return new MultiDimensionalData(table, table.Rows.Cast<DataRow>(), axes, measures);
        }

        Control CreateItemControl(DashboardItem item)
        {
            if (!(item is DataDashboardItem dataItem))
                return new Label { Text = item.Name, TextAlign = ContentAlignment.MiddleCenter };
            var data = ItemData(dataItem, out var fields);
            m_ItemData[item.ComponentName ?? ""] = data;
            if (data == null) return new Label { Text = "No data", TextAlign = ContentAlignment.MiddleCenter };
            string axis = data.GetAxisNames()[0];

            if (item is GridDashboardItem grid)
            {
                var dgv = new DataGridView
                {
                    ReadOnly = true, AllowUserToAddRows = false, AllowUserToDeleteRows = false, RowHeadersVisible = false,
                    SelectionMode = DataGridViewSelectionMode.FullRowSelect, BackgroundColor = SystemColors.Window,
                    ColumnHeadersVisible = grid.GridOptions.ShowColumnHeaders,
                    AutoSizeColumnsMode = grid.GridOptions.ColumnWidthMode == GridColumnWidthMode.AutoFitToGrid ? DataGridViewAutoSizeColumnsMode.Fill : DataGridViewAutoSizeColumnsMode.None,
                    CellBorderStyle = grid.GridOptions.ShowHorizontalLines && grid.GridOptions.ShowVerticalLines ? DataGridViewCellBorderStyle.Single
                        : grid.GridOptions.ShowHorizontalLines ? DataGridViewCellBorderStyle.SingleHorizontal
                        : grid.GridOptions.ShowVerticalLines ? DataGridViewCellBorderStyle.SingleVertical : DataGridViewCellBorderStyle.None
                };
                if (grid.GridOptions.WordWrap) dgv.DefaultCellStyle.WrapMode = DataGridViewTriState.True;
                // The grid shows the source rows through the item's columns, in the item's order.
                dgv.AutoGenerateColumns = false;
                foreach (var f in fields)
                {
                    var caption = grid.Columns.OfType<GridDimensionColumn>().FirstOrDefault(c => c.Dimension?.DataMember == f)?.Dimension.DisplayName ?? f;
                    dgv.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = f, HeaderText = caption, Name = f });
                }
                // Its own binding context: items over the same table keep their own current row, and a redraw starts at the top.
                dgv.BindingContext = new BindingContext();
                dgv.DataSource = data.Table;
                AxisPoint[] PointAt(int x, int y)
                {
                    var hit = dgv.HitTest(x, y);
                    if (hit.RowIndex < 0 || hit.RowIndex >= dgv.Rows.Count || !(dgv.Rows[hit.RowIndex].DataBoundItem is DataRowView rv)) return new AxisPoint[0];
                    return new[] { new AxisPoint(axis, fields.ToDictionary(f => f, f => rv.Row[f] is DBNull ? null : rv.Row[f])) };
                }
                HookMouse(dgv, item.ComponentName, data, PointAt);
                return dgv;
            }

            // Other data items: one line per group of their dimensions, with the row count.
            var groups = data.Rows.GroupBy(r => string.Join("\u0001", fields.Select(f => Convert.ToString(r[f])))).ToList();
            var points = groups.Select(g => new AxisPoint(axis, fields.ToDictionary(f => f, f => g.First()[f] is DBNull ? null : g.First()[f]))).ToList();
            var labels = groups.Select(g => fields.Count == 0 ? item.Name : string.Join(", ", fields.Select(f => Convert.ToString(g.First()[f])))).ToList();
            var counts = groups.Select(g => g.Count()).ToList();
            if (item is ChartDashboardItemBase)
            {
                var chart = new XtraCharts.ChartControl();
                chart.SetPoints(labels, counts.Select(c => (double)c).ToList());
                HookMouse(chart, item.ComponentName, data, (x, y) => { int i = chart.PointIndexAt(x, y); return i < 0 ? new AxisPoint[0] : new[] { points[i] }; });
                return chart;
            }
            var list = new ListView { View = View.Details, FullRowSelect = true, GridLines = true, HideSelection = false };
            list.Columns.Add(fields.Count == 0 ? "Item" : string.Join(", ", fields), 240);
            list.Columns.Add("Count", 80);
            for (int i = 0; i < groups.Count; i++) list.Items.Add(new ListViewItem(new[] { labels[i], counts[i].ToString() }) { Tag = points[i] });
            HookMouse(list, item.ComponentName, data, (x, y) => { var it = list.GetItemAt(x, y); return it == null ? new AxisPoint[0] : new[] { (AxisPoint)it.Tag }; });
            return list;
        }

        void HookMouse(Control control, string itemName, MultiDimensionalData data, Func<int, int, AxisPoint[]> pointAt)
        {
            Point last = Point.Empty;
            control.MouseDown += (s, e) => { last = e.Location; DashboardItemMouseDown?.Invoke(this, new DashboardItemMouseEventArgs(itemName, data, pointAt(e.X, e.Y), e)); };
            control.MouseClick += (s, e) => DashboardItemClick?.Invoke(this, new DashboardItemMouseActionEventArgs(itemName, data, pointAt(e.X, e.Y)));
            control.DoubleClick += (s, e) => DashboardItemDoubleClick?.Invoke(this, new DashboardItemMouseActionEventArgs(itemName, data, pointAt(last.X, last.Y)));
            control.MouseUp += (s, e) =>
            {
                var points = pointAt(e.X, e.Y);
                DashboardItemMouseUp?.Invoke(this, new DashboardItemMouseEventArgs(itemName, data, points, e));
                if (e.Button == MouseButtons.Right) ShowItemMenu(control, e.Location, itemName, data, points);
            };
        }

        void ShowItemMenu(Control control, Point location, string itemName, MultiDimensionalData data, AxisPoint[] points)
        {
            var menu = new DashboardPopupMenu();
            // This stub raises PopupMenuShowing only when a data item is right-clicked, so the
            // area is always DashboardItem. DevExpress also raises it for the dashboard, its title
            // and the item captions, each with its own area value.
            var e = new DashboardPopupMenuShowingEventArgs(DashboardArea.DashboardItem, itemName, data, points, menu);
            PopupMenuShowing?.Invoke(this, e);
            if (!e.Allow || menu.ItemLinks.Count == 0) return;
            menu.ShowPopup(control.PointToScreen(location));
        }

        /// <summary>All rows of the named item's data.</summary>
        public DashboardUnderlyingDataSet GetUnderlyingData(string dashboardItemName)
        {
            if (!m_ItemData.TryGetValue(dashboardItemName ?? "", out var data))
            {
                var item = m_Dashboard?.Items[dashboardItemName] as DataDashboardItem;
                data = item == null ? null : ItemData(item, out _);
            }
            return data == null ? new DashboardUnderlyingDataSet() : new DashboardUnderlyingDataSet(data.Table, data.Rows);
        }

        /// <summary>The dashboard drawn at the control's size (1440 x 900 while it has no size): title, then each item's box with its data.</summary>
        internal Bitmap RenderBitmap()
        {
            if (Width <= 0 || Height <= 0) Size = new Size(1440, 900);
            var bmp = new Bitmap(Width, Height);
            using (var g = Graphics.FromImage(bmp)) Paint(g, new Rectangle(0, 0, Width, Height));
            return bmp;
        }

        void Paint(Graphics g, Rectangle bounds)
        {
            g.Clear(Color.White);
            var font = SystemFonts.DefaultFont;
            using (var bold = new Font(font, FontStyle.Bold)) Paint(g, bounds, font, bold);
        }

        void Paint(Graphics g, Rectangle bounds, Font font, Font bold)
        {
            int top = bounds.Top;
            if (m_Dashboard != null && m_Dashboard.Title.Visible)
            {
                g.DrawString(m_Dashboard.Title.Text ?? "", m_Title.Font, Brushes.Black, new RectangleF(bounds.Left + 4, top + 4, bounds.Width - 8, 26));
                top += 32;
            }
            var items = m_Dashboard?.Items.ToList() ?? new List<DashboardItem>();
            if (items.Count == 0) return;
            int cols = (int)Math.Ceiling(Math.Sqrt(items.Count)), rows = (int)Math.Ceiling(items.Count / (double)cols);
            int w = bounds.Width / cols, h = (bounds.Bottom - top) / rows, lineHeight = font.Height + 2;
            for (int i = 0; i < items.Count; i++)
            {
                var box = new Rectangle(bounds.Left + (i % cols) * w + 3, top + (i / cols) * h + 3, w - 6, h - 6);
                g.DrawRectangle(Pens.Gray, box);
                g.DrawString(items[i].Name ?? "", font, Brushes.Black, new RectangleF(box.Left + 4, box.Top + 2, box.Width - 8, lineHeight));
                var area = new Rectangle(box.Left + 4, box.Top + lineHeight + 4, box.Width - 8, box.Height - lineHeight - 8);
                var lines = new List<string[]>();
                List<double> bars = null;
                if (items[i] is DataDashboardItem dataItem)
                {
                    var data = ItemData(dataItem, out var fields);
                    if (data == null) lines.Add(new[] { "No data" });
                    else if (dataItem is GridDashboardItem)
                    {
                        lines.Add(fields.ToArray());
                        lines.AddRange(data.Rows.Select(r => fields.Select(f => Convert.ToString(r[f])).ToArray()));
                    }
                    else
                    {
                        var groups = data.Rows.GroupBy(r => string.Join(", ", fields.Select(f => Convert.ToString(r[f])))).ToList();
                        lines.AddRange(groups.Select(gr => new[] { fields.Count == 0 ? dataItem.Name : gr.Key, gr.Count().ToString() }));
                        if (dataItem is ChartDashboardItemBase) bars = groups.Select(gr => (double)gr.Count()).ToList();
                    }
                }
                var state = g.Save();
                g.SetClip(area);
                double max = bars == null || bars.Count == 0 ? 1 : Math.Max(1, bars.Max());
                for (int l = 0; l < lines.Count && l * lineHeight < area.Height; l++)
                {
                    int y = area.Top + l * lineHeight, cw = Math.Max(1, area.Width / Math.Max(1, lines[l].Length));
                    if (bars != null)
                    {
                        g.DrawString(lines[l][0], font, Brushes.Black, new RectangleF(area.Left, y, area.Width / 3, lineHeight));
                        int bw = (int)((area.Width * 2 / 3 - 40) * bars[l] / max);
                        g.FillRectangle(Brushes.SteelBlue, area.Left + area.Width / 3, y + 1, Math.Max(1, bw), lineHeight - 3);
                        g.DrawString(lines[l][1], font, Brushes.Black, area.Left + area.Width / 3 + bw + 4, y);
                        continue;
                    }
                    for (int c = 0; c < lines[l].Length; c++)
                        g.DrawString(lines[l][c], l == 0 && items[i] is GridDashboardItem ? bold : font, Brushes.Black,
                            new RectangleF(area.Left + c * cw, y, cw - 2, lineHeight));
                    g.DrawLine(Pens.Gainsboro, area.Left, y + lineHeight - 1, area.Right, y + lineHeight - 1);
                }
                g.Restore(state);
            }
        }

        static ImageFormat Encodable(ImageFormat format) =>
            format == null || format.Guid == ImageFormat.Emf.Guid || format.Guid == ImageFormat.Wmf.Guid ? ImageFormat.Png : format;

        public void ExportToImage(string filePath)
        {
            var ext = Path.GetExtension(filePath ?? "").ToLowerInvariant();
            var format = ext == ".jpg" || ext == ".jpeg" ? ImageFormat.Jpeg : ext == ".bmp" ? ImageFormat.Bmp : ext == ".gif" ? ImageFormat.Gif : ImageFormat.Png;
            using (var bmp = RenderBitmap()) bmp.Save(filePath, format);
        }

        public void ExportToImage(string filePath, DevExpress.XtraPrinting.ImageExportOptions options)
        {
            using (var bmp = RenderBitmap()) bmp.Save(filePath, Encodable(options?.Format));
        }

        public void ExportToImage(Stream stream, DevExpress.XtraPrinting.ImageExportOptions options)
        {
            using (var bmp = RenderBitmap()) bmp.Save(stream, Encodable(options?.Format));
        }

        public void ExportToPdf(string filePath) => ExportToPdf(filePath, null);

        public void ExportToPdf(string filePath, DevExpress.XtraPrinting.PdfExportOptions options)
        {
            using (var fs = File.Create(filePath)) ExportToPdf(fs, options);
        }

        /// <summary>A one-page PDF (through PDFsharp) holding the dashboard picture, with the options' title, author and application.</summary>
        public void ExportToPdf(Stream stream, DevExpress.XtraPrinting.PdfExportOptions options)
        {
            using (var bmp = RenderBitmap())
            using (var png = new MemoryStream())
            {
                bmp.Save(png, ImageFormat.Png);
                png.Position = 0;
                var doc = new PdfSharp.Pdf.PdfDocument();
                doc.Info.Title = options?.DocumentOptions?.Title ?? m_Dashboard?.Title.Text ?? "";
                if (!string.IsNullOrEmpty(options?.DocumentOptions?.Author)) doc.Info.Author = options.DocumentOptions.Author;
                if (!string.IsNullOrEmpty(options?.DocumentOptions?.Application)) doc.Info.Creator = options.DocumentOptions.Application;
                var page = doc.AddPage();
                page.Width = PdfSharp.Drawing.XUnit.FromPoint(bmp.Width);
                page.Height = PdfSharp.Drawing.XUnit.FromPoint(bmp.Height);
                using (var g = PdfSharp.Drawing.XGraphics.FromPdfPage(page))
                using (var img = PdfSharp.Drawing.XImage.FromStream(png))
                    g.DrawImage(img, 0, 0, bmp.Width, bmp.Height);
                doc.Save(stream, false);
            }
        }

        /// <summary>A preview window with the dashboard picture.</summary>
        public void ShowRibbonPrintPreview() => ShowPrintPreview();

        public void ShowPrintPreview()
        {
            var bmp = RenderBitmap();
            var form = new Form { Text = "Print Preview - " + (m_Dashboard?.Title.Text ?? ""), Width = 1000, Height = 700, StartPosition = FormStartPosition.CenterParent };
            form.Controls.Add(new PictureBox { Image = bmp, Dock = DockStyle.Fill, SizeMode = PictureBoxSizeMode.Zoom });
            form.FormClosed += (s, e) => bmp.Dispose();
            form.Show(FindForm());
        }
    }
}

namespace DevExpress.DashboardWin.Native
{
    public class DashboardBarAndDockingController : Component { }

    public class LookAndFeelSettings { public string SkinName { get; set; } }

    public class SqlWizardSettings
    {
        public DevExpress.DataAccess.UI.Wizard.SqlDataProviders AvailableDataProviders { get; set; } = DevExpress.DataAccess.UI.Wizard.SqlDataProviders.All;
        public DevExpress.DataAccess.Wizard.SensitiveInfoSavingBehavior DatabaseCredentialsSavingBehavior { get; set; }
        public bool EnableCustomSql { get; set; }
    }

    public class DataSourceWizardSettings
    {
        public DashboardDesignerDataSourceType AvailableDataSourceTypes { get; set; } = DashboardDesignerDataSourceType.Sql | DashboardDesignerDataSourceType.Object | DashboardDesignerDataSourceType.Excel;
        public bool ShowConnectionsFromAppConfig { get; set; }
        public bool ShowDataSourceNamePage { get; set; }
        public SqlWizardSettings SqlWizardSettings { get; } = new SqlWizardSettings();
    }

    public class LayoutOptionFlags { public bool UseTextOptions { get; set; } }
    public class LayoutTextOptions { public DevExpress.Utils.Trimming Trimming { get; set; } }
    public class LayoutCaptionAppearance
    {
        public LayoutOptionFlags Options { get; } = new LayoutOptionFlags();
        public LayoutTextOptions TextOptions { get; } = new LayoutTextOptions();
    }
    public class LayoutCustomizationOptions { public DevExpress.XtraLayout.ItemDragDropMode AllowDrag { get; set; } }

    /// <summary>A layout group of the dashboard surface; only holds its settings.</summary>
    public class DashboardLayoutControlGroup : Component, ISupportInitialize
    {
        public string Name { get; set; }
        public string Text { get; set; }
        public Size Size { get; set; }
        public DevExpress.XtraLayout.Utils.Padding Padding { get; set; }
        public bool AllowDropGroup { get; set; }
        public bool AllowHtmlStringInCaption { get; set; }
        public bool GroupBordersVisible { get; set; } = true;
        public DevExpress.Utils.DefaultBoolean EnableIndentsWithoutBorders { get; set; }
        public object ItemDesigner { get; set; }
        public object ItemViewer { get; set; }
        public object Type { get; set; }
        public LayoutCaptionAppearance AppearanceItemCaption { get; } = new LayoutCaptionAppearance();
        public LayoutCustomizationOptions OptionsCustomization { get; } = new LayoutCustomizationOptions();
        public void BeginInit() { }
        public void EndInit() { }
    }
}

namespace DevExpress.DashboardWin
{
    using DevExpress.DashboardWin.Native;

    /// <summary>Lets the program pick the file the data source wizard opens.</summary>
    public class CustomizeDataSourceWizardEventArgs : EventArgs
    {
        public string FileName { get; set; }
    }

    /// <summary>A dashboard designer: a tool strip (new, open, save, data source, update, delete item), the data source list and the dashboard.</summary>
    public class DashboardDesigner : UserControl
    {
        readonly DashboardViewer m_Viewer = new DashboardViewer { Dock = DockStyle.Fill };
        readonly ListBox m_Sources = new ListBox { Dock = DockStyle.Left, Width = 200, IntegralHeight = false };
        readonly ToolStrip m_Tools = new ToolStrip { Dock = DockStyle.Top };
        bool m_Listing;

        public DashboardDesigner()
        {
            Controls.Add(m_Viewer);
            Controls.Add(m_Sources);
            Controls.Add(m_Tools);
            m_Tools.Items.Add("New", null, (s, e) => CreateDashboard());
            m_Tools.Items.Add("Open...", null, (s, e) => OpenDashboard());
            m_Tools.Items.Add("Save", null, (s, e) => SaveDashboard(DashboardSaveCommand.Save));
            m_Tools.Items.Add("Save As...", null, (s, e) => SaveDashboard(DashboardSaveCommand.SaveAs));
            m_Tools.Items.Add(new ToolStripSeparator());
            m_Tools.Items.Add("New Data Source...", null, (s, e) => ShowDataSourceWizard());
            m_Tools.Items.Add("Update Data", null, (s, e) => ReloadData());
            m_Tools.Items.Add("Delete Selected Item", null, (s, e) => DeleteSelectedItem());
            m_Sources.SelectedIndexChanged += (s, e) =>
            {
                if (m_Listing || !(m_Sources.SelectedItem is SourceEntry entry)) return;
                SelectedDataSource = entry.Source; SelectedDataMember = entry.Member;
            };
            m_Viewer.DataLoading += (s, e) => DataLoading?.Invoke(this, e);
            m_Viewer.ConfigureDataConnection += (s, e) => ConfigureDataConnection?.Invoke(this, e);
            m_Viewer.ConnectionError += (s, e) => ConnectionError?.Invoke(this, e);
            m_Viewer.DashboardItemControlCreated += (s, e) => DashboardItemControlCreated?.Invoke(this, e);
            m_Viewer.DashboardItemClick += (s, e) => SelectedItemName = e.DashboardItemName;
            m_Viewer.LayoutLoaded += (s, e) => { if (!IsDisposed) ListSources(); };
            Dashboard = new Dashboard();
        }

        public event EventHandler<DashboardClosingEventArgs> DashboardClosing;
        public event EventHandler<DashboardOpeningEventArgs> DashboardOpening;
        public event EventHandler<DashboardSavingEventArgs> DashboardSaving;
        public event EventHandler<DataLoadingEventArgs> DataLoading;
        public event EventHandler<DashboardConfigureDataConnectionEventArgs> ConfigureDataConnection;
        public event EventHandler<DashboardConnectionErrorEventArgs> ConnectionError;
        public event EventHandler<DashboardItemControlEventArgs> DashboardItemControlCreated;
        public event EventHandler<CustomizeDataSourceWizardEventArgs> CustomizeDataSourceWizard;

        /// <summary>
        /// The skin name is only stored in this stub and changes nothing on screen; DevExpress
        /// paints the designer with the named skin.
        /// </summary>
        public LookAndFeelSettings LookAndFeel { get; } = new LookAndFeelSettings();
        /// <summary>
        /// The wizard here offers a file or a custom SQL query whatever these settings say, and the
        /// SQL settings and the connections-from-app-config flag change nothing. DevExpress's
        /// wizard lists only the allowed source types and applies the SQL and credential settings.
        /// </summary>
        public DataSourceWizardSettings DataSourceWizard { get; } = new DataSourceWizardSettings();
        public DashboardDataSourceOptions DataSourceOptions => m_Viewer.DataSourceOptions;
        /// <summary>
        /// Only stored in this stub, which never shows a wait form while data loads, unlike
        /// DevExpress, where this turns on a wait form during long operations.
        /// </summary>
        public bool EnableWaitForm { get; set; }
        public ServiceContainer ServiceContainer { get; } = new ServiceContainer();
        public IDashboardDataSource SelectedDataSource { get; set; }
        public string SelectedDataMember { get; set; }
        /// <summary>Component name of the item last clicked.</summary>
        public string SelectedItemName { get; set; }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Dashboard Dashboard
        {
            get => m_Viewer.Dashboard;
            set
            {
                if (m_Viewer.Dashboard != null) m_Viewer.Dashboard.Changed -= Dashboard_Changed;
                SelectedDataSource = null; SelectedDataMember = null;
                m_Viewer.Dashboard = value;
                if (value != null) value.Changed += Dashboard_Changed;
                ListSources();
            }
        }

        void Dashboard_Changed(object sender, EventArgs e) { if (!IsDisposed) ListSources(); }

        protected override void Dispose(bool disposing)
        {
            if (disposing && m_Viewer.Dashboard != null) m_Viewer.Dashboard.Changed -= Dashboard_Changed;
            base.Dispose(disposing);
        }

        sealed class SourceEntry
        {
            public IDashboardDataSource Source; public string Member;
            public override string ToString() => Member == null ? Source.Name : "    " + Member;
        }

        void ListSources()
        {
            m_Listing = true;
            try
            {
                m_Sources.Items.Clear();
                var sources = Dashboard?.DataSources.ToList() ?? new List<IDashboardDataSource>();
                if (SelectedDataSource != null && !sources.Contains(SelectedDataSource)) { SelectedDataSource = null; SelectedDataMember = null; }
                foreach (var ds in sources)
                {
                    m_Sources.Items.Add(new SourceEntry { Source = ds });
                    if (ds is DevExpress.DataAccess.Sql.SqlDataSource sql)
                        foreach (var q in sql.Queries) m_Sources.Items.Add(new SourceEntry { Source = ds, Member = q.Name });
                }
                if (SelectedDataSource == null && sources.Count > 0)
                {
                    SelectedDataSource = sources[0];
                    SelectedDataMember = (sources[0] as DevExpress.DataAccess.Sql.SqlDataSource)?.Queries.FirstOrDefault()?.Name;
                }
                m_Sources.SelectedItem = m_Sources.Items.Cast<SourceEntry>().FirstOrDefault(x => x.Source == SelectedDataSource && x.Member == SelectedDataMember);
            }
            finally { m_Listing = false; }
        }

        public void ReloadData() { m_Viewer.ReloadData(); ListSources(); }

        /// <summary>New dashboard, after DashboardClosing lets it.</summary>
        public void CreateDashboard()
        {
            // IsDashboardModified keeps its default false in this stub, because the designer keeps
            // no changed state; DevExpress sets it when the current dashboard has unsaved changes,
            // so handlers there can offer to save.
            var e = new DashboardClosingEventArgs();
            DashboardClosing?.Invoke(this, e);
            if (!e.Cancel) Dashboard = new Dashboard();
        }

        /// <summary>Raises DashboardOpening; unless handled, asks for a layout file and loads it.</summary>
        public void OpenDashboard()
        {
            var e = new DashboardOpeningEventArgs();
            DashboardOpening?.Invoke(this, e);
            if (e.Handled) return;
            using (var dlg = new OpenFileDialog { Filter = "Dashboard XML Layout (*.xml)|*.xml|All files (*.*)|*.*" })
                if (dlg.ShowDialog(FindForm()) == DialogResult.OK)
                {
                    var d = new Dashboard();
                    d.LoadFromXml(dlg.FileName);
                    Dashboard = d;
                }
        }

        /// <summary>Raises DashboardSaving; unless handled, asks for a file and writes the layout XML.</summary>
        public bool SaveDashboard(DashboardSaveCommand command)
        {
            var e = new DashboardSavingEventArgs(command);
            DashboardSaving?.Invoke(this, e);
            if (e.Handled) return e.Saved;
            using (var dlg = new SaveFileDialog { Filter = "Dashboard XML Layout (*.xml)|*.xml", DefaultExt = "xml" })
            {
                if (dlg.ShowDialog(FindForm()) != DialogResult.OK) return false;
                Dashboard.SaveToXml(dlg.FileName);
                return true;
            }
        }

        void DeleteSelectedItem()
        {
            var item = Dashboard?.Items[SelectedItemName ?? ""] ?? Dashboard?.Items.LastOrDefault();
            if (item != null) Dashboard.Items.Remove(item);
        }

        /// <summary>Adds a data source: a spreadsheet/text file, or a custom SQL query over a stored connection.</summary>
        public void ShowDataSourceWizard()
        {
            var custom = new CustomizeDataSourceWizardEventArgs();
            CustomizeDataSourceWizard?.Invoke(this, custom);
            if (!string.IsNullOrEmpty(custom.FileName)) { AddFileDataSource(custom.FileName); return; }

            var storage = ServiceContainer.GetService(typeof(DevExpress.DataAccess.Wizard.Services.IConnectionStorageService)) as DevExpress.DataAccess.Wizard.Services.IConnectionStorageService;
            var connections = storage?.GetConnections()?.ToList() ?? new List<DevExpress.DataAccess.Sql.SqlDataConnection>();
            using (var form = new Form { Text = "New Data Source", Width = 560, Height = 360, StartPosition = FormStartPosition.CenterParent })
            {
                var name = new TextBox { Dock = DockStyle.Top, Text = "Data Source " + ((Dashboard?.DataSources.Count ?? 0) + 1) };
                var file = new RadioButton { Text = "Spreadsheet or text file (xlsx, xls, csv, tsv)", Dock = DockStyle.Top, Checked = true };
                var sql = new RadioButton { Text = "SQL query over a stored connection", Dock = DockStyle.Top, Enabled = connections.Count > 0 };
                var conn = new ComboBox { Dock = DockStyle.Top, DropDownStyle = ComboBoxStyle.DropDownList };
                foreach (var c in connections) conn.Items.Add(c.Name);
                if (conn.Items.Count > 0) conn.SelectedIndex = 0;
                var query = new TextBox { Dock = DockStyle.Fill, Multiline = true, Text = "SELECT * FROM " };
                var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 34 };
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
                var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
                buttons.Controls.AddRange(new Control[] { cancel, ok });
                form.Controls.AddRange(new Control[] { query, conn, sql, file, name, new Label { Text = "Name:", Dock = DockStyle.Top }, buttons });
                form.AcceptButton = ok; form.CancelButton = cancel;
                if (form.ShowDialog(FindForm()) != DialogResult.OK) return;
                if (file.Checked)
                {
                    using (var dlg = new OpenFileDialog { Filter = "Data files (*.xlsx;*.xls;*.csv;*.tsv)|*.xlsx;*.xls;*.csv;*.tsv|All files (*.*)|*.*" })
                        if (dlg.ShowDialog(FindForm()) == DialogResult.OK) AddFileDataSource(dlg.FileName, name.Text);
                    return;
                }
                var connection = connections.FirstOrDefault(c => c.Name == (string)conn.SelectedItem);
                var ds = new DashboardSqlDataSource(name.Text, connection?.Name) { ConnectionParameters = connection?.CreateDataConnectionParameters() };
                ds.Queries.Add(new DevExpress.DataAccess.Sql.CustomSqlQuery("Query", query.Text));
                Dashboard.DataSources.Add(ds);
                SelectedDataSource = ds; SelectedDataMember = "Query";
                ReloadData();
            }
        }

        void AddFileDataSource(string fileName, string name = null)
        {
            var ds = new DashboardExcelDataSource(string.IsNullOrWhiteSpace(name) ? Path.GetFileNameWithoutExtension(fileName) : name) { FileName = fileName };
            ds.Fill();
            Dashboard.DataSources.Add(ds);
            SelectedDataSource = ds; SelectedDataMember = null;
            ListSources();
        }
    }
}

namespace DevExpress.XtraCharts
{
    /// <summary>A plain bar chart of labelled values; with a DataSource (a pivot grid or a table) one bar per row and value column.</summary>
    public class ChartControl : Control
    {
        List<string> m_Labels = new List<string>();
        List<double> m_Values = new List<double>();
        const int BarHeight = 18;

        public ChartControl() { DoubleBuffered = true; BackColor = Color.White; }
        /// <summary>
        /// Only stored in this stub, which always draws with GDI+; in XtraCharts, setting it
        /// renders the chart through DirectX.
        /// </summary>
        public bool UseDirectXPaint { get; set; }
        /// <summary>
        /// Setting DataSource in this stub draws nothing until RefreshData reads it into bars, and
        /// an empty or unusable source gives an empty chart. An XtraCharts chart bound to a source
        /// shows its data through series bindings without this step.
        /// </summary>
        public object DataSource { get; set; }

        internal void SetPoints(List<string> labels, List<double> values) { m_Labels = labels; m_Values = values; Invalidate(); }
        internal int PointIndexAt(int x, int y) { int i = (y - 4) / (BarHeight + 4); return i >= 0 && i < m_Values.Count ? i : -1; }

        /// <summary>Reads the points again from the DataSource: text columns label a row, each numeric cell is a bar (a pivot's totals left out).</summary>
        public void RefreshData()
        {
            var t = DataSource is XtraPivotGrid.PivotGridControl pg ? pg.ChartTable() : DashboardCommon.DataSourceHelper.GetTable(DataSource, null);
            var labels = new List<string>(); var values = new List<double>();
            if (t != null)
            {
                var textCols = t.Columns.Cast<DataColumn>().Where(c => c.DataType == typeof(string)).ToList();
                var valueCols = t.Columns.Cast<DataColumn>().Where(c => !textCols.Contains(c)).ToList();
                foreach (DataRow r in t.Rows)
                {
                    var label = string.Join(" | ", textCols.Select(c => Convert.ToString(r[c])).Where(x => x != ""));
                    foreach (var c in valueCols)
                    {
                        double d;
                        if (r[c] is DBNull || !double.TryParse(Convert.ToString(r[c], CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, out d)) continue;
                        labels.Add(valueCols.Count > 1 ? (label == "" ? c.ColumnName : label + " - " + c.ColumnName) : label);
                        values.Add(d);
                    }
                }
            }
            SetPoints(labels, values);
        }

        /// <summary>The points as a two-column table (for exports of a layout that holds the chart).</summary>
        internal XtraPrinting.ExportTable ExportTable()
        {
            var t = new XtraPrinting.ExportTable { Title = "Chart" };
            t.Headers.Add("Argument"); t.Headers.Add("Value"); t.Types.Add(typeof(string)); t.Types.Add(typeof(double));
            for (int i = 0; i < m_Values.Count; i++) { t.Values.Add(new object[] { m_Labels[i], m_Values[i] }); t.Texts.Add(new[] { m_Labels[i], m_Values[i].ToString() }); }
            return t;
        }

        /// <summary>Draws the chart at its size (at least 640x480 if it has none yet) and saves it in the format given.</summary>
        public void ExportToImage(string fileName, ImageFormat format)
        {
            int w = Width > 0 ? Width : 640, h = Math.Max(Height > 0 ? Height : 480, 8 + m_Values.Count * (BarHeight + 4));
            using (var bmp = new Bitmap(w, h))
            {
                using (var g = Graphics.FromImage(bmp)) { g.Clear(BackColor); Draw(g, w); }
                bmp.Save(fileName, format ?? ImageFormat.Png);
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Draw(e.Graphics, Width);
        }

        void Draw(Graphics g, int width)
        {
            double max = m_Values.Count == 0 ? 1 : Math.Max(1, m_Values.Max());
            int labelWidth = Math.Min(width / 3, 200);
            for (int i = 0; i < m_Values.Count; i++)
            {
                int y = 4 + i * (BarHeight + 4);
                g.DrawString(m_Labels[i], Font, Brushes.Black, new RectangleF(2, y, labelWidth - 4, BarHeight));
                int w = (int)((width - labelWidth - 60) * m_Values[i] / max);
                g.FillRectangle(Brushes.SteelBlue, labelWidth, y, Math.Max(1, w), BarHeight);
                g.DrawString(m_Values[i].ToString(), Font, Brushes.Black, labelWidth + Math.Max(1, w) + 4, y);
            }
        }
    }
}

namespace DevExpress.XtraReports.Configuration
{
    public class StorageOptions { public string Extension { get; set; } = ".repx"; }
    public class Settings
    {
        public static Settings Default { get; } = new Settings();
        public StorageOptions StorageOptions { get; } = new StorageOptions();
    }
}

namespace DevExpress.XtraReports.Design
{
    /// <summary>A dialog to edit a .NET format string, with a preview of a sample value.</summary>
    public class XRFormatStringEditorForm : Form
    {
        readonly TextBox m_Format = new TextBox { Dock = DockStyle.Top };
        readonly Label m_Preview = new Label { Dock = DockStyle.Top, Height = 24 };

        public XRFormatStringEditorForm(string editValue, IServiceProvider serviceProvider, object owner)
        {
            Text = "Format String Editor"; Width = 420; Height = 160; StartPosition = FormStartPosition.CenterParent;
            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 34 };
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            buttons.Controls.AddRange(new Control[] { cancel, ok });
            Controls.AddRange(new Control[] { m_Preview, m_Format, buttons });
            AcceptButton = ok; CancelButton = cancel;
            m_Format.TextChanged += (s, e) => ShowPreview();
            EditValue = editValue;
        }

        /// <summary>The kind of format chosen: General, DateTime, Currency, Percent, Number or Custom.</summary>
        public string CategoryName { get; set; }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            var f = m_Format.Text;
            CategoryName = f.Trim() == "" ? "General" : f.IndexOfAny("dMyHhmsf".ToCharArray()) >= 0 && f.IndexOfAny("#0".ToCharArray()) < 0 ? "DateTime"
                : f.StartsWith("C") ? "Currency" : f.StartsWith("P") || f.Contains("%") ? "Percent"
                : f.IndexOfAny("#0NnFfEeGgDd".ToCharArray()) >= 0 ? "Number" : "Custom";
            base.OnFormClosing(e);
        }
        public string EditValue { get => m_Format.Text; set { m_Format.Text = value ?? ""; ShowPreview(); } }

        void ShowPreview()
        {
            try { m_Preview.Text = string.Format(m_Format.Text.Contains("{0") ? m_Format.Text : "{0:" + m_Format.Text + "}", 1234.5678m); }
            catch (FormatException) { m_Preview.Text = "(invalid format)"; }
        }
    }
}
