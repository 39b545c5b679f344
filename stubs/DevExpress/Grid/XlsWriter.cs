// Stand-in for the Excel 97-2003 (.xls) export and import of DevExpress.Export / DevExpress.Spreadsheet: BIFF8 records in a compound file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace DevExpress.XtraPrinting
{
    /// <summary>Writes sheets as a BIFF8 workbook (strings in the SST, numbers, dates, booleans) and reads such a workbook back.</summary>
    internal static class XlsBiff
    {
        const int MaxRecord = 8224;

        static void Rec(BinaryWriter w, int id, byte[] data) { w.Write((ushort)id); w.Write((ushort)data.Length); w.Write(data); }
        static byte[] Bytes(Action<BinaryWriter> f) { var ms = new MemoryStream(); using (var w = new BinaryWriter(ms)) { f(w); w.Flush(); return ms.ToArray(); } }
        static byte[] UniStr(string s, bool shortLen) => Bytes(w => { if (shortLen) w.Write((byte)s.Length); else w.Write((ushort)s.Length); w.Write((byte)1); w.Write(Encoding.Unicode.GetBytes(s)); });

        public static void Write(IList<SheetModel> sheets, Stream output)
        {
            if (sheets.Count == 0) sheets = new List<SheetModel> { new SheetModel() };
            var sst = new List<string>(); var sstIndex = new Dictionary<string, int>(); int sstTotal = 0;
            var sheetStreams = new List<byte[]>();
            foreach (var s in sheets)
                sheetStreams.Add(Bytes(w =>
                {
                    Rec(w, 0x0809, Bytes(b => { b.Write((ushort)0x0600); b.Write((ushort)0x0010); b.Write((ushort)0x0DBB); b.Write((ushort)0x07CC); b.Write(0); b.Write(0x0206); }));
                    int cols = s.Rows.Select(r => r.Length).DefaultIfEmpty(0).Max();
                    Rec(w, 0x0200, Bytes(b => { b.Write(0); b.Write(s.Rows.Count); b.Write((ushort)0); b.Write((ushort)cols); b.Write((ushort)0); }));
                    foreach (var kv in s.ColumnWidths)
                        Rec(w, 0x007D, Bytes(b => { b.Write((ushort)kv.Key); b.Write((ushort)kv.Key); b.Write((ushort)Math.Min(65535, kv.Value * 256)); b.Write((ushort)15); b.Write((ushort)0); b.Write((ushort)0); }));
                    for (int r = 0; r < s.Rows.Count && r < 65536; r++)
                        for (int c = 0; c < s.Rows[r].Length && c < 256; c++)
                        {
                            object v = s.Rows[r][c];
                            if (v == null || v is DBNull) continue;
                            int xf = r == 0 && s.BoldFirstRow ? 16 : 15;
                            if (v is DateTime d) { Rec(w, 0x0203, Bytes(b => { b.Write((ushort)r); b.Write((ushort)c); b.Write((ushort)17); b.Write(d.ToOADate()); })); continue; }
                            if (v is bool bo) { Rec(w, 0x0205, Bytes(b => { b.Write((ushort)r); b.Write((ushort)c); b.Write((ushort)xf); b.Write((byte)(bo ? 1 : 0)); b.Write((byte)0); })); continue; }
                            if (v is IConvertible && !(v is string) && !(v is char) && !(v is Enum))
                            {
                                double num; try { num = Convert.ToDouble(v); } catch { num = double.NaN; }
                                if (!double.IsNaN(num) && !double.IsInfinity(num)) { Rec(w, 0x0203, Bytes(b => { b.Write((ushort)r); b.Write((ushort)c); b.Write((ushort)xf); b.Write(num); })); continue; }
                            }
                            string text = Convert.ToString(v) ?? "";
                            if (text.Length > 32767) text = text.Substring(0, 32767);
                            if (!sstIndex.TryGetValue(text, out int idx)) { idx = sst.Count; sst.Add(text); sstIndex[text] = idx; }
                            sstTotal++;
                            Rec(w, 0x00FD, Bytes(b => { b.Write((ushort)r); b.Write((ushort)c); b.Write((ushort)xf); b.Write(idx); }));
                        }
                    Rec(w, 0x000A, new byte[0]);
                }));

            byte[] Globals(int[] offsets) => Bytes(w =>
            {
                Rec(w, 0x0809, Bytes(b => { b.Write((ushort)0x0600); b.Write((ushort)0x0005); b.Write((ushort)0x0DBB); b.Write((ushort)0x07CC); b.Write(0); b.Write(0x0206); }));
                Rec(w, 0x0042, Bytes(b => b.Write((ushort)1200)));
                Rec(w, 0x003D, Bytes(b => { b.Write((ushort)0); b.Write((ushort)0); b.Write((ushort)0x4000); b.Write((ushort)0x3000); b.Write((ushort)0x38); b.Write((ushort)0); b.Write((ushort)0); b.Write((ushort)1); b.Write((ushort)600); }));
                for (int i = 0; i < 5; i++)
                {
                    if (i == 4) continue; // font index 4 does not exist in BIFF
                    bool bold = i == 1;
                    Rec(w, 0x0031, Bytes(b => { b.Write((ushort)200); b.Write((ushort)0); b.Write((ushort)0x7FFF); b.Write((ushort)(bold ? 700 : 400)); b.Write((ushort)0); b.Write((byte)0); b.Write((byte)0); b.Write((byte)0); b.Write((byte)0); b.Write(UniStr("Arial", true)); }));
                }
                Rec(w, 0x0031, Bytes(b => { b.Write((ushort)200); b.Write((ushort)0); b.Write((ushort)0x7FFF); b.Write((ushort)700); b.Write((ushort)0); b.Write((byte)0); b.Write((byte)0); b.Write((byte)0); b.Write((byte)0); b.Write(UniStr("Arial", true)); }));
                Rec(w, 0x041E, Bytes(b => { b.Write((ushort)164); b.Write(UniStr("yyyy-mm-dd hh:mm:ss", false)); }));
                // 15 style XFs, then the cell XFs: 15 general, 16 bold header (font 5), 17 date-time.
                for (int i = 0; i < 18; i++)
                {
                    bool style = i < 15;
                    ushort font = (ushort)(i == 16 ? 5 : 0), fmt = (ushort)(i == 17 ? 164 : 0);
                    Rec(w, 0x00E0, Bytes(b => { b.Write(font); b.Write(fmt); b.Write((ushort)(style ? 0xFFF5 : 0x0001)); b.Write((byte)0x20); b.Write((byte)0); b.Write((byte)0); b.Write((byte)(style ? 0xF4 : 0x04)); b.Write(0); b.Write(0); b.Write((ushort)0x20C0); }));
                }
                Rec(w, 0x0293, Bytes(b => { b.Write((ushort)0x8000); b.Write((byte)0); b.Write((byte)0xFF); }));
                for (int i = 0; i < sheets.Count; i++)
                {
                    string name = sheets[i].Name ?? ("Sheet" + (i + 1));
                    int off = offsets[i];
                    Rec(w, 0x0085, Bytes(b => { b.Write(off); b.Write((byte)0); b.Write((byte)0); b.Write(UniStr(name.Length > 31 ? name.Substring(0, 31) : name, true)); }));
                }
                WriteSst(w, sst, sstTotal);
                Rec(w, 0x000A, new byte[0]);
            });

            var globals = Globals(new int[sheets.Count]);
            var offs = new int[sheets.Count]; int pos = globals.Length;
            for (int i = 0; i < sheets.Count; i++) { offs[i] = pos; pos += sheetStreams[i].Length; }
            globals = Globals(offs);
            var wb = new MemoryStream();
            wb.Write(globals, 0, globals.Length);
            foreach (var s in sheetStreams) wb.Write(s, 0, s.Length);
            while (wb.Length < 4096) wb.WriteByte(0); // stays out of the mini stream; readers stop at the EOF records
            WriteCompoundFile(wb.ToArray(), output);
        }

        /// <summary>SST with CONTINUE records; a string cut by a record boundary repeats its option byte.</summary>
        static void WriteSst(BinaryWriter w, List<string> sst, int total)
        {
            var recs = new List<MemoryStream> { new MemoryStream() };
            var cur = recs[0];
            void Put(byte[] b) { cur.Write(b, 0, b.Length); }
            Put(BitConverter.GetBytes(total)); Put(BitConverter.GetBytes(sst.Count));
            foreach (var s in sst)
            {
                if (cur.Length + 3 + 2 > MaxRecord) { cur = new MemoryStream(); recs.Add(cur); }
                Put(BitConverter.GetBytes((ushort)s.Length)); Put(new byte[] { 1 });
                var chars = Encoding.Unicode.GetBytes(s); int i = 0;
                while (i < chars.Length)
                {
                    int room = (int)(MaxRecord - cur.Length) & ~1;
                    if (room <= 0) { cur = new MemoryStream(); recs.Add(cur); Put(new byte[] { 1 }); continue; }
                    int n = Math.Min(room, chars.Length - i);
                    cur.Write(chars, i, n); i += n;
                }
            }
            for (int i = 0; i < recs.Count; i++) Rec(w, i == 0 ? 0x00FC : 0x003C, recs[i].ToArray());
        }

        static void WriteCompoundFile(byte[] stream, Stream output)
        {
            const uint Free = 0xFFFFFFFF, End = 0xFFFFFFFE, FatSect = 0xFFFFFFFD;
            int dataSectors = (stream.Length + 511) / 512;
            int fatSectors = 1;
            while (fatSectors * 128 < fatSectors + 1 + dataSectors) fatSectors++;
            // Only the 109 FAT entries held in the header are written, so a workbook stream past
            // about 7 MB (109 FAT sectors × 128 entries × 512 bytes) throws here. The compound
            // file format reaches further through DIFAT sectors, which this stub never writes,
            // while DevExpress has no such limit.
            if (fatSectors > 109) throw new InvalidOperationException("The workbook is too large for an .xls file.");
            int dirSector = fatSectors, firstData = fatSectors + 1;
            var w = new BinaryWriter(output);
            w.Write(new byte[] { 0xD0, 0xCF, 0x11, 0xE0, 0xA1, 0xB1, 0x1A, 0xE1 }); w.Write(new byte[16]);
            w.Write((ushort)0x3E); w.Write((ushort)3); w.Write((ushort)0xFFFE); w.Write((ushort)9); w.Write((ushort)6); w.Write(new byte[6]);
            w.Write(0); w.Write(fatSectors); w.Write(dirSector); w.Write(0); w.Write(4096); w.Write(End); w.Write(0); w.Write(End); w.Write(0);
            for (int i = 0; i < 109; i++) w.Write(i < fatSectors ? (uint)i : Free);
            var fat = new uint[fatSectors * 128];
            for (int i = 0; i < fat.Length; i++) fat[i] = Free;
            for (int i = 0; i < fatSectors; i++) fat[i] = FatSect;
            fat[dirSector] = End;
            for (int i = 0; i < dataSectors; i++) fat[firstData + i] = i == dataSectors - 1 ? End : (uint)(firstData + i + 1);
            foreach (var f in fat) w.Write(f);
            DirEntry(w, "Root Entry", 5, 1, End, 0);
            DirEntry(w, "Workbook", 2, Free, (uint)firstData, stream.Length);
            DirEntry(w, "", 0, Free, 0, 0); DirEntry(w, "", 0, Free, 0, 0);
            w.Write(stream);
            int pad = dataSectors * 512 - stream.Length;
            if (pad > 0) w.Write(new byte[pad]);
            w.Flush();
        }

        static void DirEntry(BinaryWriter w, string name, byte type, uint child, uint start, int size)
        {
            var n = new byte[64];
            var nb = Encoding.Unicode.GetBytes(name);
            Array.Copy(nb, n, nb.Length);
            w.Write(n); w.Write((ushort)(name.Length == 0 ? 0 : nb.Length + 2)); w.Write(type); w.Write((byte)1);
            w.Write(0xFFFFFFFF); w.Write(0xFFFFFFFF); w.Write(child);
            w.Write(new byte[16]); w.Write(0); w.Write(0L); w.Write(0L);
            w.Write(start); w.Write(size); w.Write(0);
        }

        public static bool IsCompoundFile(byte[] data) => data.Length >= 8 && data[0] == 0xD0 && data[1] == 0xCF && data[2] == 0x11 && data[3] == 0xE0;

        /// <summary>Reads the sheets of a BIFF8 workbook: shared and inline strings, numbers (RK too), booleans, dates by their format.</summary>
        public static List<SheetModel> Read(byte[] file)
        {
            var wb = ReadWorkbookStream(file);
            var sheets = new List<SheetModel>();
            var sst = new List<string>();
            var xfFormat = new List<int>();
            var dateFormats = new HashSet<int> { 14, 15, 16, 17, 18, 19, 20, 21, 22, 45, 46, 47 };
            var bounds = new List<Tuple<int, string>>();
            int p = 0;
            while (p + 4 <= wb.Length)
            {
                int id = BitConverter.ToUInt16(wb, p), len = BitConverter.ToUInt16(wb, p + 2);
                int d = p + 4; p = d + len;
                if (id == 0x000A) break;
                if (id == 0x0085) bounds.Add(Tuple.Create(BitConverter.ToInt32(wb, d), ReadShortString(wb, d + 6)));
                else if (id == 0x00E0) xfFormat.Add(BitConverter.ToUInt16(wb, d + 2));
                else if (id == 0x041E)
                {
                    string f = ReadString(wb, d + 2, BitConverter.ToUInt16(wb, d + 2), 2, out _).ToLowerInvariant();
                    if ((f.Contains("y") || f.Contains("d")) && !f.Contains("\"")) dateFormats.Add(BitConverter.ToUInt16(wb, d));
                }
                else if (id == 0x00FC)
                {
                    var buf = new List<byte>(); var breaks = new List<int>();
                    buf.AddRange(wb.Skip(d).Take(len));
                    while (p + 4 <= wb.Length && BitConverter.ToUInt16(wb, p) == 0x003C)
                    {
                        int cl = BitConverter.ToUInt16(wb, p + 2); breaks.Add(buf.Count); buf.AddRange(wb.Skip(p + 4).Take(cl)); p += 4 + cl;
                    }
                    ReadSst(buf.ToArray(), breaks, sst);
                }
            }
            foreach (var b in bounds)
            {
                var s = new SheetModel { Name = b.Item2 };
                var cells = new Dictionary<int, Dictionary<int, object>>();
                void Set(int r, int c, object v) { if (!cells.TryGetValue(r, out var row)) cells[r] = row = new Dictionary<int, object>(); row[c] = v; }
                object Num(double v, int xf) => xf < xfFormat.Count && dateFormats.Contains(xfFormat[xf]) ? (object)DateTime.FromOADate(v) : v;
                int q = b.Item1;
                while (q + 4 <= wb.Length)
                {
                    int id = BitConverter.ToUInt16(wb, q), len = BitConverter.ToUInt16(wb, q + 2);
                    int d = q + 4; q = d + len;
                    if (id == 0x000A) break;
                    if (len < 6) continue;
                    int r = BitConverter.ToUInt16(wb, d), c = BitConverter.ToUInt16(wb, d + 2), xf = BitConverter.ToUInt16(wb, d + 4);
                    // Only shared strings, inline strings, NUMBER, RK, MULRK and BOOLERR records
                    // become cells. Every other record id falls through the switch, FORMULA
                    // (0x0006) among them, so formula cells read back as empty. DevExpress
                    // Spreadsheet loads formulas and their results.
                    switch (id)
                    {
                        case 0x00FD: int i = BitConverter.ToInt32(wb, d + 6); Set(r, c, i < sst.Count ? sst[i] : ""); break;
                        case 0x0204: Set(r, c, ReadString(wb, d + 6, BitConverter.ToUInt16(wb, d + 6), 2, out _)); break;
                        case 0x0203: Set(r, c, Num(BitConverter.ToDouble(wb, d + 6), xf)); break;
                        case 0x027E: Set(r, c, Num(Rk(BitConverter.ToInt32(wb, d + 6)), xf)); break;
                        case 0x00BD:
                            int last = BitConverter.ToUInt16(wb, d + len - 2);
                            for (int k = 0; c + k <= last; k++) Set(r, c + k, Num(Rk(BitConverter.ToInt32(wb, d + 4 + k * 6 + 2)), BitConverter.ToUInt16(wb, d + 4 + k * 6)));
                            break;
                        // A BOOLERR record whose flag byte is nonzero holds an error code, not a
                        // boolean, and this stub drops that cell. DevExpress Spreadsheet keeps it
                        // as an error value.
                        case 0x0205: if (wb[d + 7] == 0) Set(r, c, wb[d + 6] != 0); break;
                    }
                }
                int rows = cells.Count == 0 ? 0 : cells.Keys.Max() + 1;
                for (int r = 0; r < rows; r++)
                {
                    cells.TryGetValue(r, out var row);
                    var arr = new object[row == null || row.Count == 0 ? 0 : row.Keys.Max() + 1];
                    if (row != null) foreach (var kv in row) arr[kv.Key] = kv.Value;
                    s.Rows.Add(arr);
                }
                sheets.Add(s);
            }
            return sheets;
        }

        static double Rk(int rk)
        {
            double v = (rk & 2) != 0 ? (rk >> 2) : BitConverter.Int64BitsToDouble((long)(rk & unchecked((int)0xFFFFFFFC)) << 32);
            return (rk & 1) != 0 ? v / 100 : v;
        }

        static string ReadShortString(byte[] b, int p) => ReadString(b, p, b[p], 1, out _);
        static string ReadString(byte[] b, int p, int cch, int lenSize, out int end)
        {
            int flags = b[p + lenSize]; int q = p + lenSize + 1;
            if ((flags & 8) != 0) q += 2;
            if ((flags & 4) != 0) q += 4;
            string s = (flags & 1) != 0 ? Encoding.Unicode.GetString(b, q, cch * 2) : Encoding.GetEncoding(1252).GetString(b, q, cch);
            end = q + ((flags & 1) != 0 ? cch * 2 : cch);
            return s;
        }

        static void ReadSst(byte[] buf, List<int> breaks, List<string> sst)
        {
            int count = BitConverter.ToInt32(buf, 4); int p = 8;
            for (int n = 0; n < count && p + 3 <= buf.Length; n++)
            {
                int cch = BitConverter.ToUInt16(buf, p); int flags = buf[p + 2]; p += 3;
                int runs = 0, ext = 0;
                if ((flags & 8) != 0) { runs = BitConverter.ToUInt16(buf, p); p += 2; }
                if ((flags & 4) != 0) { ext = BitConverter.ToInt32(buf, p); p += 4; }
                bool wide = (flags & 1) != 0; var sb = new StringBuilder();
                while (sb.Length < cch && p < buf.Length)
                {
                    int next = breaks.Where(x => x >= p).DefaultIfEmpty(buf.Length).First();
                    if (next == p) { wide = (buf[p] & 1) != 0; p++; continue; }
                    int avail = wide ? (next - p) / 2 : next - p;
                    int take = Math.Min(avail, cch - sb.Length);
                    sb.Append(wide ? Encoding.Unicode.GetString(buf, p, take * 2) : Encoding.GetEncoding(1252).GetString(buf, p, take));
                    p += wide ? take * 2 : take;
                }
                p += runs * 4 + ext;
                sst.Add(sb.ToString());
            }
        }

        static byte[] ReadWorkbookStream(byte[] f)
        {
            int shift = BitConverter.ToUInt16(f, 30), size = 1 << shift;
            int miniCutoff = BitConverter.ToInt32(f, 56);
            Func<int, int> off = s => (s + 1) * size;
            var fat = new List<int>();
            int nFat = BitConverter.ToInt32(f, 44);
            var difat = new List<int>();
            for (int i = 0; i < 109 && difat.Count < nFat; i++) difat.Add(BitConverter.ToInt32(f, 76 + i * 4));
            int ds = BitConverter.ToInt32(f, 68);
            while (difat.Count < nFat && ds >= 0) { for (int i = 0; i < size / 4 - 1 && difat.Count < nFat; i++) difat.Add(BitConverter.ToInt32(f, off(ds) + i * 4)); ds = BitConverter.ToInt32(f, off(ds) + size - 4); }
            foreach (var s in difat) for (int i = 0; i < size / 4; i++) fat.Add(BitConverter.ToInt32(f, off(s) + i * 4));
            byte[] Chain(int start, List<int> table, Func<int, int> o, int secSize, byte[] src)
            {
                var ms = new MemoryStream();
                for (int s = start, guard = 0; s >= 0 && s < table.Count && guard < table.Count; s = table[s], guard++) ms.Write(src, o(s), Math.Min(secSize, src.Length - o(s)));
                return ms.ToArray();
            }
            var dir = Chain(BitConverter.ToInt32(f, 48), fat, off, size, f);
            byte[] root = null;
            for (int e = 0; e + 128 <= dir.Length; e += 128)
            {
                int nameLen = BitConverter.ToUInt16(dir, e + 64);
                string name = nameLen > 2 ? Encoding.Unicode.GetString(dir, e, nameLen - 2) : "";
                int start = BitConverter.ToInt32(dir, e + 116), len = BitConverter.ToInt32(dir, e + 120);
                if (dir[e + 66] == 5) root = Chain(start, fat, off, size, f);
                if ((name == "Workbook" || name == "Book") && dir[e + 66] == 2)
                {
                    if (len >= miniCutoff) return Chain(start, fat, off, size, f).Take(len).ToArray();
                    var mini = Chain(BitConverter.ToInt32(f, 60), fat, off, size, f);
                    var miniFat = Enumerable.Range(0, mini.Length / 4).Select(i => BitConverter.ToInt32(mini, i * 4)).ToList();
                    return Chain(start, miniFat, s => s * 64, 64, root).Take(len).ToArray();
                }
            }
            throw new InvalidDataException("No workbook stream in the file.");
        }
    }
}
