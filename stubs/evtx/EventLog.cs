// Stand-in for the EvtxECmd `evtx` library (EventLog, EventRecord, maps): the parsing is handed on to Debian's libevtx1.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace evtx
{
    public class EventLog
    {
        private readonly Stream _stream;

        public EventLog(Stream fileStream)
        {
            // Unlike evtx, whose constructor reads and checks the file's header and chunks, this
            // stub only keeps the stream; a bad file shows up only when GetEventRecords is
            // enumerated and libevtx fails.
            _stream = fileStream ?? throw new ArgumentNullException(nameof(fileStream));
        }

        /// <summary>Reads the maps (*.map) of a folder; MapDescription and the mapped fields come from them.</summary>
        public static bool LoadMaps(string mapPath)
        {
            EventLogMap.Maps.Clear();
            if (string.IsNullOrEmpty(mapPath) || !Directory.Exists(mapPath))
                return false;
            foreach (var file in Directory.GetFiles(mapPath, "*.map"))
                EventLogMap.Maps.Add(EventLogMap.Read(File.ReadAllLines(file)));
            return EventLogMap.Maps.Count > 0;
        }

        /// <summary>The records in file order, then the recovered ones (HiddenRecord).</summary>
        public IEnumerable<EventRecord> GetEventRecords()
        {
            string sourceFile = (_stream as FileStream)?.Name;
            string path = sourceFile;
            bool temp = path == null || !File.Exists(path);
            if (temp)
            {
                path = Path.GetTempFileName();
                using (var fs = File.Create(path))
                    _stream.CopyTo(fs);
            }
            IntPtr file = IntPtr.Zero, err = IntPtr.Zero;
            try
            {
                Check(Native.libevtx_file_initialize(ref file, ref err), ref err);
                Check(Native.libevtx_file_open(file, path, 1, ref err), ref err);
                Check(Native.libevtx_file_get_number_of_records(file, out int count, ref err), ref err);
                for (int i = 0; i < count; i++)
                    yield return ReadRecord(file, i, false, sourceFile);
                Check(Native.libevtx_file_get_number_of_recovered_records(file, out count, ref err), ref err);
                for (int i = 0; i < count; i++)
                    yield return ReadRecord(file, i, true, sourceFile);
            }
            finally
            {
                if (file != IntPtr.Zero)
                {
                    Native.libevtx_file_close(file, ref err);
                    Native.libevtx_file_free(ref file, ref err);
                    FreeError(ref err);
                }
                if (temp)
                    File.Delete(path);
            }
        }

        private static EventRecord ReadRecord(IntPtr file, int index, bool recovered, string sourceFile)
        {
            IntPtr rec = IntPtr.Zero, err = IntPtr.Zero;
            int rc = recovered
                ? Native.libevtx_file_get_recovered_record_by_index(file, index, ref rec, ref err)
                : Native.libevtx_file_get_record_by_index(file, index, ref rec, ref err);
            Check(rc, ref err);
            try
            {
                Native.libevtx_record_get_identifier(rec, out ulong id, ref err);
                Native.libevtx_record_get_written_time(rec, out ulong written, ref err);
                bool hasId = Native.libevtx_record_get_event_identifier(rec, out uint eventId, ref err) == 1;
                bool hasLevel = Native.libevtx_record_get_event_level(rec, out byte level, ref err) == 1;
                FreeError(ref err);
                return new EventRecord(
                    (long)id,
                    written,
                    hasId ? (int?)eventId : null,
                    hasLevel ? (int?)level : null,
                    Utf8(rec, Native.libevtx_record_get_utf8_source_name_size, Native.libevtx_record_get_utf8_source_name),
                    Utf8(rec, Native.libevtx_record_get_utf8_computer_name_size, Native.libevtx_record_get_utf8_computer_name),
                    Utf8(rec, Native.libevtx_record_get_utf8_user_security_identifier_size, Native.libevtx_record_get_utf8_user_security_identifier),
                    Utf8(rec, Native.libevtx_record_get_utf8_xml_string_size, Native.libevtx_record_get_utf8_xml_string),
                    sourceFile,
                    recovered);
            }
            finally
            {
                Native.libevtx_record_free(ref rec, ref err);
                FreeError(ref err);
            }
        }

        private static string Utf8(IntPtr rec, Native.SizeGetter size, Native.StringGetter get)
        {
            IntPtr err = IntPtr.Zero;
            if (size(rec, out UIntPtr n, ref err) != 1 || n == UIntPtr.Zero)
            {
                FreeError(ref err);
                return null;
            }
            var buf = new byte[(int)n];
            if (get(rec, buf, n, ref err) != 1)
            {
                FreeError(ref err);
                return null;
            }
            return Encoding.UTF8.GetString(buf, 0, Math.Max(0, buf.Length - 1));
        }

        private static void Check(int rc, ref IntPtr err)
        {
            if (rc == 1) return;
            string msg = "libevtx error";
            if (err != IntPtr.Zero)
            {
                var buf = new byte[2048];
                Native.libevtx_error_sprint(err, buf, (UIntPtr)buf.Length);
                msg = Encoding.UTF8.GetString(buf).TrimEnd('\0').Trim();
                FreeError(ref err);
            }
            throw new InvalidDataException(msg);
        }

        private static void FreeError(ref IntPtr err)
        {
            if (err != IntPtr.Zero) Native.libevtx_error_free(ref err);
        }

        private static class Native
        {
            const string Lib = "libevtx.so.1";
            public delegate int SizeGetter(IntPtr record, out UIntPtr size, ref IntPtr error);
            public delegate int StringGetter(IntPtr record, byte[] buffer, UIntPtr size, ref IntPtr error);

            [DllImport(Lib)] public static extern int libevtx_file_initialize(ref IntPtr file, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_file_open(IntPtr file, [MarshalAs(UnmanagedType.LPStr)] string filename, int accessFlags, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_file_close(IntPtr file, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_file_free(ref IntPtr file, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_file_get_number_of_records(IntPtr file, out int count, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_file_get_record_by_index(IntPtr file, int index, ref IntPtr record, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_file_get_number_of_recovered_records(IntPtr file, out int count, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_file_get_recovered_record_by_index(IntPtr file, int index, ref IntPtr record, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_free(ref IntPtr record, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_get_identifier(IntPtr record, out ulong identifier, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_get_written_time(IntPtr record, out ulong filetime, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_get_event_identifier(IntPtr record, out uint eventIdentifier, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_get_event_level(IntPtr record, out byte level, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_get_utf8_source_name_size(IntPtr record, out UIntPtr size, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_get_utf8_source_name(IntPtr record, byte[] buffer, UIntPtr size, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_get_utf8_computer_name_size(IntPtr record, out UIntPtr size, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_get_utf8_computer_name(IntPtr record, byte[] buffer, UIntPtr size, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_get_utf8_user_security_identifier_size(IntPtr record, out UIntPtr size, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_get_utf8_user_security_identifier(IntPtr record, byte[] buffer, UIntPtr size, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_get_utf8_xml_string_size(IntPtr record, out UIntPtr size, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_record_get_utf8_xml_string(IntPtr record, byte[] buffer, UIntPtr size, ref IntPtr error);
            [DllImport(Lib)] public static extern int libevtx_error_sprint(IntPtr error, byte[] buffer, UIntPtr size);
            [DllImport(Lib)] public static extern int libevtx_error_free(ref IntPtr error);
        }
    }
}
