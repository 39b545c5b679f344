// Test helper: writes a small .evtx file (file header, 64 KiB chunks, records in plain binary XML) for tests to read back.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace TestsShared
{
    /// <summary>One event to write. EventData items keep their order.</summary>
    public class EvtxEvent
    {
        public string Provider { get; set; } = "TestProvider";
        /// <summary>
        /// Cast to ushort when the record is written, so only its low 16 bits reach the file.
        /// </summary>
        public int EventId { get; set; }
        /// <summary>
        /// Written as a single byte, so only values from 0 to 255 survive.
        /// </summary>
        public int Level { get; set; } = 4;
        public DateTime TimeCreated { get; set; } = DateTime.UtcNow;
        public string Channel { get; set; } = "Application";
        public string Computer { get; set; } = "TESTHOST";
        /// <summary>
        /// When both ProcessId and ThreadId are zero, the Execution element is left out entirely.
        /// </summary>
        public int ProcessId { get; set; }
        public int ThreadId { get; set; }
        /// <summary>
        /// Each pair becomes one Data element whose Name attribute is the key; a null value is
        /// written as an empty string.
        /// </summary>
        public List<KeyValuePair<string, string>> Data { get; } = new List<KeyValuePair<string, string>>();

        /// <summary>
        /// Returns this instance so calls can be chained.
        /// </summary>
        public EvtxEvent AddData(string name, string value)
        {
            Data.Add(new KeyValuePair<string, string>(name, value));
            return this;
        }
    }

    /// <summary>Writes events into 64 KiB chunks; record identifiers run from 1.</summary>
    public static class EvtxWriter
    {
        const int ChunkSize = 0x10000;
        const int FileHeaderSize = 0x1000;

        /// <summary>
        /// Builds every chunk in memory first, because the file header needs the final chunk count,
        /// then writes the header and the chunks in one pass. The do loop yields at least one chunk
        /// even for an empty list, and each pass advances because WriteChunk either keeps its first
        /// record or throws.
        /// </summary>
        public static void Write(string path, IList<EvtxEvent> events)
        {
            var chunks = new List<byte[]>();
            int next = 0;
            do
            {
                var chunk = new byte[ChunkSize];
                chunks.Add(chunk);
                next = WriteChunk(chunk, events, next);
            } while (next < events.Count);

            var header = new byte[FileHeaderSize];
            var h = new BinaryWriter(new MemoryStream(header));
            h.Write(Encoding.ASCII.GetBytes("ElfFile\0"));
            // Subtracting 1 cannot wrap, because the loop above always made at least one chunk.
            h.Write(0UL); h.Write((ulong)chunks.Count - 1);  // first / last chunk number
            h.Write((ulong)events.Count + 1);        // next record identifier
            h.Write(128);                            // header size
            h.Write((ushort)1); h.Write((ushort)3);  // minor / major version
            h.Write((ushort)FileHeaderSize);
            h.Write((ushort)chunks.Count);
            // Bytes 120 to 123 stay zero, and the checksum at 124 covers only the first 120 bytes.
            h.Seek(124, SeekOrigin.Begin);
            h.Write(Crc32(header, 0, 120));

            using (var fs = File.Create(path))
            {
                fs.Write(header, 0, header.Length);
                foreach (var chunk in chunks)
                    fs.Write(chunk, 0, chunk.Length);
            }
        }

        /// <summary>Writes events from index first until the chunk is full; returns the index of the next event.</summary>
        static int WriteChunk(byte[] chunk, IList<EvtxEvent> events, int first)
        {
            // The stream wraps the fixed chunk array, so every Position is an offset from the
            // chunk start, which the binary XML offsets rely on; writing past 64 KiB throws
            // NotSupportedException instead of growing the stream.
            var w = new BinaryWriter(new MemoryStream(chunk));
            // Records start after the 512-byte chunk header, which is filled in last, once the
            // record range and free offset are known.
            w.Seek(512, SeekOrigin.Begin);
            int lastRecordOffset = 512, i = first;
            for (; i < events.Count; i++)
            {
                int offset = (int)w.BaseStream.Position;
                // The filter lets the exception escape for a chunk's first record, so a chunk
                // never ends up empty and an event too large for a whole chunk fails Write.
                try { WriteRecord(w, events[i], (ulong)(i + 1)); }
                catch (NotSupportedException) when (i > first)
                {
                    // The record ran past the chunk's end: drop what was written of it.
                    Array.Clear(chunk, offset, ChunkSize - offset);
                    // Rewinding makes the free offset below point at the start of the dropped
                    // record, which the next chunk then writes again.
                    w.Seek(offset, SeekOrigin.Begin);
                    break;
                }
                lastRecordOffset = offset;
            }
            int freeOffset = (int)w.BaseStream.Position;

            w.Seek(0, SeekOrigin.Begin);
            w.Write(Encoding.ASCII.GetBytes("ElfChnk\0"));
            // i is one past the last written index, and identifiers are index + 1, so i is the
            // last identifier: a chunk holding events 0 to 2 records 1 through 3.
            w.Write((ulong)first + 1); w.Write((ulong)i);  // first / last event record number
            w.Write((ulong)first + 1); w.Write((ulong)i);  // first / last event record identifier
            w.Write(128);                            // header size
            w.Write(lastRecordOffset);
            w.Write(freeOffset);
            // The data checksum covers the records only, from offset 512 up to the free offset.
            w.Write(Crc32(chunk, 512, freeOffset - 512));
            w.Seek(124, SeekOrigin.Begin);
            // The header checksum skips bytes 120 to 127, which include this checksum itself;
            // passing the first result back in continues the same CRC over the second range.
            uint crc = Crc32(chunk, 0, 120, 0);
            crc = Crc32(chunk, 128, 512 - 128, crc);
            w.Write(crc);
            return i;
        }

        /// <summary>
        /// Record layout: signature, size, identifier, timestamp, a binary XML fragment, then the
        /// size again at the end; the leading size is patched once the length is known.
        /// </summary>
        static void WriteRecord(BinaryWriter w, EvtxEvent e, ulong id)
        {
            long start = w.BaseStream.Position;
            w.Write(0x00002a2a);
            w.Write(0);                              // size, patched below
            w.Write(id);
            w.Write(e.TimeCreated.ToUniversalTime().ToFileTimeUtc());
            w.Write(new byte[] { 0x0f, 1, 1, 0 });   // fragment header
            // A template instance with its definition inline: the typed values (EventID, Level) and the
            // EventData strings are substitutions, since a plain value token holds only text.
            var guid = new Guid((int)id, 0x5445, 0x5354, new byte[8]).ToByteArray();
            w.Write((byte)0x0c); w.Write((byte)1);
            // The GUID's first four bytes are the record identifier, so each record carries its
            // own template, and those bytes are read back here as the template identifier.
            w.Write(BitConverter.ToInt32(guid, 0));  // template identifier
            // Points at the next-template field just after itself, marking the definition as
            // inline.
            w.Write((int)w.BaseStream.Position + 4); // definition offset: right here
            w.Write(0);                              // next template offset
            w.Write(guid);
            // Remembers where the definition size goes; x.Patch fills it after the end token, so
            // it counts everything from the inner fragment header through that token.
            long defSize = w.BaseStream.Position;
            w.Write(0);                              // definition size, patched below
            w.Write(new byte[] { 0x0f, 1, 1, 0 });
            var x = new Xml(w);
            x.Open("Event", "xmlns", "http://schemas.microsoft.com/win/2004/08/events/event");
            x.Open("System");
            x.Empty("Provider", "Name", e.Provider);
            // Type 0x06 is a 16-bit unsigned integer and 0x04 an 8-bit one; the 0x01 used for Data
            // is a UTF-16 string.
            x.Substitute("EventID", 0x06, BitConverter.GetBytes((ushort)e.EventId));
            x.Substitute("Level", 0x04, new[] { (byte)e.Level });
            x.Empty("TimeCreated", "SystemTime", e.TimeCreated.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss.fffffff'Z'"));
            x.Text("EventRecordID", id.ToString());
            if (e.ProcessId != 0 || e.ThreadId != 0)
                x.Empty("Execution", "ProcessID", e.ProcessId.ToString(), "ThreadID", e.ThreadId.ToString());
            x.Text("Channel", e.Channel);
            x.Text("Computer", e.Computer);
            x.Close();
            x.Open("EventData");
            foreach (var d in e.Data)
                x.Substitute("Data", 0x01, Encoding.Unicode.GetBytes(d.Value ?? ""), "Name", d.Key);
            x.Close();
            x.Close();
            w.Write((byte)0x00);                     // end of the template fragment
            x.Patch(defSize);
            // Values appear in the order Substitute added them, matching the indexes in the
            // substitution tokens: first all descriptors (size, type, zero byte), then all value
            // bytes.
            w.Write(x.Values.Count);
            foreach (var v in x.Values) { w.Write((ushort)v.Value.Length); w.Write(v.Key); w.Write((byte)0); }
            foreach (var v in x.Values) w.Write(v.Value);
            // After this token, zero bytes pad the record so its total size, counting the trailing
            // 4-byte copy, is a multiple of 8: 93 bytes so far pad to 100, giving 104.
            w.Write((byte)0x00);                     // end of fragment
            while ((w.BaseStream.Position - start + 4) % 8 != 0) w.Write((byte)0);
            int size = (int)(w.BaseStream.Position - start + 4);
            w.Write(size);
            long end = w.BaseStream.Position;
            // Writes the same size into the field left zero at the record start, then returns to
            // the end so the next record follows.
            w.Seek((int)start + 4, SeekOrigin.Begin);
            w.Write(size);
            w.Seek((int)end, SeekOrigin.Begin);
        }

        /// <summary>Binary XML elements with inline names and UTF-16 string values (offsets relative to the chunk).</summary>
        class Xml
        {
            readonly BinaryWriter w;
            /// <summary>
            /// Positions of size fields for elements still open; Close pops the innermost one, so
            /// Open and Close calls must nest.
            /// </summary>
            readonly Stack<long> sizes = new Stack<long>();
            public Xml(BinaryWriter w) { this.w = w; }

            /// <summary>
            /// attrs alternates attribute name and value, and the 0x40 bit in the start token marks
            /// that an attribute list follows.
            /// </summary>
            void Start(string name, string[] attrs)
            {
                bool hasAttrs = attrs.Length > 0;
                w.Write((byte)(hasAttrs ? 0x41 : 0x01));
                w.Write((ushort)0xffff);             // dependency identifier
                sizes.Push(w.BaseStream.Position);
                w.Write(0);                          // data size, patched at the end
                Name(name);
                if (!hasAttrs) return;
                // The attribute list has its own size field, patched after the last attribute.
                long listPos = w.BaseStream.Position;
                w.Write(0);
                for (int i = 0; i < attrs.Length; i += 2)
                {
                    // Each attribute but the last gets 0x46, the 0x06 attribute token with the
                    // more-follows bit set.
                    w.Write((byte)(i + 2 < attrs.Length ? 0x46 : 0x06));
                    Name(attrs[i]);
                    Value(attrs[i + 1]);
                }
                Patch(listPos);
            }

            void Name(string name)
            {
                // The name offset points just past itself, so the name structure is inline:
                // next-string offset, hash, length in characters, UTF-16 text and a zero
                // terminator.
                w.Write((int)w.BaseStream.Position + 4); // offset of the name: right here
                ushort hash = 0;
                // Truncating to 16 bits at each step gives the low 16 bits of the full hash; for
                // "AB", 65 * 65599 + 66 keeps 4161.
                foreach (char c in name) hash = (ushort)(hash * 65599 + c);
                w.Write(0);                          // next string offset
                w.Write(hash);
                w.Write((ushort)name.Length);
                w.Write(Encoding.Unicode.GetBytes(name));
                w.Write((ushort)0);
            }

            /// <summary>
            /// No terminator follows a value, and the length field counts characters, not bytes.
            /// </summary>
            void Value(string s)
            {
                s = s ?? "";
                w.Write((byte)0x05);
                w.Write((byte)0x01);                 // UTF-16 string
                w.Write((ushort)s.Length);
                w.Write(Encoding.Unicode.GetBytes(s));
            }

            /// <summary>
            /// Writes into the 4-byte field at pos the number of bytes after that field up to the
            /// current position, then returns there.
            /// </summary>
            public void Patch(long pos)
            {
                long end = w.BaseStream.Position;
                w.Seek((int)pos, SeekOrigin.Begin);
                w.Write((int)(end - pos - 4));
                w.Seek((int)end, SeekOrigin.Begin);
            }

            /// <summary>
            /// 0x02 ends the start tag so content can follow; Close later writes 0x04 and fixes the
            /// element size.
            /// </summary>
            public void Open(string name, params string[] attrs) { Start(name, attrs); w.Write((byte)0x02); }
            public void Close() { w.Write((byte)0x04); Patch(sizes.Pop()); }
            /// <summary>
            /// 0x03 closes an element with no content, so its size is patched at once.
            /// </summary>
            public void Empty(string name, params string[] attrs) { Start(name, attrs); w.Write((byte)0x03); Patch(sizes.Pop()); }
            public readonly List<KeyValuePair<byte, byte[]>> Values = new List<KeyValuePair<byte, byte[]>>();

            public void Substitute(string name, byte type, byte[] value, params string[] attrs)
            {
                Open(name, attrs);
                // The substitution index is the list count before this value is added, so indexes
                // run from 0 in call order.
                w.Write((byte)0x0d); w.Write((ushort)Values.Count); w.Write(type);
                Values.Add(new KeyValuePair<byte, byte[]>(type, value));
                Close();
            }
            public void Text(string name, string value, params string[] attrs)
            {
                Open(name, attrs);
                // A null or empty value leaves the element with no content at all.
                if (!string.IsNullOrEmpty(value)) Value(value);
                Close();
            }
        }

        static uint[] table;

        /// <summary>
        /// Reflected CRC-32 with a table built on first use. The incoming crc is inverted and the
        /// result inverted again, so feeding a previous result back in continues one checksum
        /// across several ranges.
        /// </summary>
        static uint Crc32(byte[] data, int offset, int count, uint crc = 0)
        {
            if (table == null)
            {
                var t = new uint[256];
                for (uint n = 0; n < 256; n++)
                {
                    uint c = n;
                    for (int k = 0; k < 8; k++) c = (c & 1) != 0 ? 0xEDB88320 ^ (c >> 1) : c >> 1;
                    t[n] = c;
                }
                table = t;
            }
            crc = ~crc;
            for (int i = offset; i < offset + count; i++) crc = table[(crc ^ data[i]) & 0xff] ^ (crc >> 8);
            return ~crc;
        }
    }
}
