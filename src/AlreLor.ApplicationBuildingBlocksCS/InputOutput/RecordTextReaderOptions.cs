/*
 * Holds settings for splitting text into records: header and footer line matching, the record
 * type, the separator used to join record lines, an optional regex transformation, and filters
 * applied after that. The LineSeparator setter also computes a cached char array that internal
 * readers get through LineSeparatorChars, so the two always change together. The Filters list is
 * created on first read, so it never comes back null.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using AlreLor.TextUtils;
using AlreLor.Utilities;



namespace AlreLor.InputOutput
{
	[TypeConverter("AlreLor.WinForms.PropertyGrid.PropertyHelper_CommandLineParamsTypeExpander, AlreLor.WinForms")]
	public class RecordTextReaderOptions
	{
		[Description("Header line is used to identify a new record starting. When line mathes header configuration, a new record starts.")]
		[TypeConverter("AlreLor.WinForms.PropertyGrid.PropertyHelper_CommandLineParamsTypeExpander, AlreLor.WinForms")]
		public StringMatchingConfiguration RecordHeader { get; set; } = new StringMatchingConfiguration();

		[DefaultValue(true)]
		public bool IncludeRecordHeaderLine { get; set; } = true;

		[Description("Footer line is used to identify a new record and finish the current record. Footer line is appended to the record")]
		[TypeConverter("AlreLor.WinForms.PropertyGrid.PropertyHelper_CommandLineParamsTypeExpander, AlreLor.WinForms")]
		public StringMatchingConfiguration RecordFooter { get; set; } = new StringMatchingConfiguration();

		[DefaultValue(true)]
		public bool IncludeRecordFooterLine { get; set; } = true;

		[Description("Set the character sequence how to be used to append record lines. By default lines are appended and separated with carriage return and line feed ('\\r\\n').")]
		[DefaultValue("")]
		public string LineSeparator
		{
			get { return _LineSeparator; }
			set
			{
				_LineSeparator = value;
				// This compares against the four-character escaped text \r\n as typed, not an
				// actual CR LF. Both that text and an empty value leave the cached chars null,
				// which the description presents as the CR LF default.
				if (string.IsNullOrEmpty(_LineSeparator) || _LineSeparator == "\\r\\n")
				{
					_LineSeparatorChars = null;
				}
				else
				{
					// Any other value goes through StringFromCSharpLiteral once, when it is
					// assigned, rather than on every read.
					_LineSeparatorChars = StringFromCSharp.StringFromCSharpLiteral(_LineSeparator).ToCharArray();
				}
			}
		}

		/// <summary>
		/// This is null until LineSeparator is set to something other than empty or the escaped CR
		/// LF text.
		/// </summary>
		internal char[] LineSeparatorChars
		{
			get
			{
				return _LineSeparatorChars;
			}
		}

		[Description("If this regular expression is set, after the record is read, RegEx.Replace(TrasformationReplacementString) method will be used to transform the result")]
		[Editor("AlreLor.WinForms.RegExBuilder.PropertyGridEditor_RegularExpressionConfigurationBuilder, AlreLor.RegExBuilder", typeof(System.Drawing.Design.UITypeEditor))]
		public GrokRegExConfiguration TransformationRegExConfiguration
		{
			get { return m_TransformationRegExConfiguration; }
			set { m_TransformationRegExConfiguration = value; }
		}

		[DefaultValue("")]
		public string TrasformationReplacementString { get; set; } = "";

		[Description("Advanced record filters in case you need toe ignore some records after transformation. Most users won't need this.")]
		public List<StringMatchingConfiguration> Filters
		{
			get
			{
				// Creating the list here means callers get an empty list even after Filters has
				// been set to null.
				if (_RecordFilters == null)
				{
					_RecordFilters = new List<StringMatchingConfiguration>();
				}
				return _RecordFilters;
			}
			set { _RecordFilters = value; }
		}

		public override string ToString()
		{
			return "Advanced Record Configuration";
		}

		/// <summary>
		/// The enum starts at 1, so default(enum) matches no member, and the initializer sets
		/// SingleLineRecord explicitly.
		/// </summary>
		[DefaultValue(RecordTextReaderTypeEnum.SingleLineRecord)]
		public RecordTextReaderTypeEnum RecordType { get; set; } = RecordTextReaderTypeEnum.SingleLineRecord;
		private string _LineSeparator;
		private char[] _LineSeparatorChars;

		private GrokRegExConfiguration m_TransformationRegExConfiguration = new GrokRegExConfiguration() {RegExPattern = "" };
		private List<StringMatchingConfiguration> _RecordFilters;

		public enum RecordTextReaderTypeEnum
		{
			SingleLineRecord = 1,
			MultiLineRecord = 2,
			EntireFileIsOneRecord = 3,
		}
	}
}
