/*
 * Adapts delimited-field parsing to W3C HTTP logs. Each raw value of "-" is turned into null
 * before the base class converts it. Init first lets the base initialize, then walks the resulting
 * Fields list. Fields whose names it recognizes get nullable native types and a default converter
 * built with the extractor's conversion culture.
 */
using System;

namespace AlreLor.InputOutput.ValueExtractors
{
    /// <summary>
    /// This extractor is specifically designed to handle the
    /// W3C standard for logging HTTP fields.
    /// </summary>
    public class LogW3CValueExtractor : DelimitedFieldsValueExtractor
    {
        public LogW3CValueExtractor(Options options, string header = null, string convertCulture = null)
            : base(options, header, convertCulture)
            {
            }

        protected override void SetFieldValue(int index, string value)
        {
            // "-" is the W3C placeholder for an absent value, so it reaches FieldBase as null
            // rather than as literal text that an int or date converter would reject.
            if (value == "-")
            {
                value = null;
            }

            base.SetFieldValue(index, value);
        }

        public override void Init()
        {
            base.Init();
            // Convert the fields to their native types rather than strings
            foreach (FieldBase fb in Fields)
            {
                var ass = typeof(string);
                // The name match is case-insensitive through ToLower, so "SC-STATUS" and
                // "sc-status" both become int?; any name not listed keeps string.
                switch (fb.FieldName.ToLower())
                {
                    case "date":
                        ass = typeof (DateTime?);
                        break;
                    case "time":
                        ass = typeof(TimeSpan?);
                        break;
                    case "s-port":
                        ass = typeof(int?);
                        break;
                    case "sc-status":
                        ass = typeof(int?);
                        break;
                    case "sc-substatus":
                        ass = typeof(int?);
                        break;
                    case "httpstatus":
                        ass = typeof(int?);
                        break;
                    case "bytessent":
                        ass = typeof (Int64?);
                        break;
                    case "bytesreceived":
                        ass = typeof(Int64?);
                        break;
                    case "timetaken":
                        ass = typeof(Int64?);
                        break;
                }

                // Only recognized fields are touched, so every other field keeps the type and
                // converter the base gave it.
                if (ass != typeof(string))
                {
                    fb.FieldType = ass;
                    fb.Converter = AlreLor.InputOutput.ValueExtractors.ConvertHelpers.GetDefaultConverter(fb.FieldName, ass, ConversionCultureInfo);
                }
            }
        }

    }
}
