/*
 * Checks the value extractors. Each one takes a record through SetObject and then hands out field
 * values through GetFieldIndex and GetValue. The delimited, W3C and regex extractors work out
 * field types from header text, type suffixes or group names, and they are initialised with Init
 * before the first SetObject. The object, dictionary, composite and combined extractors wrap other
 * sources. The tests pin down the conversions, the null cases, and how merged field lists name and
 * order their fields.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using AlreLor.InputOutput.ValueExtractors;
using Xunit;

namespace AlreLor.ApplicationBuildingBlocksCS.Tests
{
    public class ValueExtractorTests
    {
        public class Person
        {
            public string Name { get; set; }
            public int Age { get; set; }
        }

        /// <summary>
        /// Looks a field up by caption and fails the test with the field's name when the index is
        /// negative, so a wrong caption gives a clear message instead of a bad read.
        /// </summary>
        private static object Value(IValuesExtractor ve, string name)
        {
            var i = ve.GetFieldIndex(name);
            Assert.True(i >= 0, "no field " + name);
            return ve.GetValue(i);
        }

        [Fact]
        public void Delimited_TypesFromHeaderSuffixesAndQuotes()
        {
            // The __INTEGER, __DATETIME and __REAL suffixes set the types and are cut from the
            // captions, so "Count" is found. INTEGER gives long. Under de-DE "02.01.2024" is 2
            // January and "1,5" is 1.5, and the quotes keep the comma of "Smith, J" inside one
            // field.
            var ve = new DelimitedFieldsValueExtractor(new DelimitedFieldsValueExtractor.Options(), "Name,Count__INTEGER,When__DATETIME,Ratio__REAL", "de-DE");
            ve.Init();
            Assert.Equal(typeof(long), ve.GetFieldType(1));
            ve.SetObject("\"Smith, J\",42,02.01.2024 10:30:00,\"1,5\"");
            Assert.Equal("Smith, J", Value(ve, "Name"));
            Assert.Equal(42L, Value(ve, "Count"));
            Assert.Equal(new DateTime(2024, 1, 2, 10, 30, 0), Value(ve, "When"));
            Assert.Equal(1.5, Value(ve, "Ratio"));

            // A typed field that is empty between two delimiters reads as null, not as zero.
            ve.SetObject("Jones,,,");
            Assert.Null(Value(ve, "Count"));
        }

        [Fact]
        public void Delimited_BadNumberGivesConvertException()
        {
            var ve = new DelimitedFieldsValueExtractor(new DelimitedFieldsValueExtractor.Options(), "Count__INTEGER", "en-US");
            ve.Init();
            // The failed conversion is raised by SetObject itself, not by a later read, and its
            // message names the field.
            var ex = Assert.Throws<ConvertException>(() => ve.SetObject("abc"));
            Assert.Contains("Count", ex.Message);
        }

        [Fact]
        public void W3C_NativeTypesAndDashAsNull()
        {
            var options = new DelimitedFieldsValueExtractor.Options { DelimiterCharacter = "space" };
            // W3C field names carry their own types: "date" gives a DateTime with no time part,
            // "time" a TimeSpan and "s-port" an int. A lone "-" reads as null.
            var ve = new LogW3CValueExtractor(options, "date time s-port cs-uri-stem sc-status", "en-US");
            ve.Init();
            ve.SetObject("2024-01-02 10:11:12 80 /index.html -");
            Assert.Equal(new DateTime(2024, 1, 2), Value(ve, "date"));
            Assert.Equal(new TimeSpan(10, 11, 12), Value(ve, "time"));
            Assert.Equal(80, Value(ve, "s-port"));
            Assert.Equal("/index.html", Value(ve, "cs-uri-stem"));
            Assert.Null(Value(ve, "sc-status"));

            // A converter that leaves empty text to the field gets none of it.
            Assert.Null(new FieldBase { FieldType = typeof(int), Converter = new PlainIntConverter() }.GetValueFromString(""));
        }

        /// <summary>
        /// int.Parse throws on empty text, so the null asserted above shows the empty string is
        /// answered without this parse failing the call.
        /// </summary>
        private class PlainIntConverter : ConverterBase
        {
            public override object StringToField(string from) => int.Parse(from);
        }

        [Fact]
        public void RegEx_NamedGroupsWithTypeSuffixes()
        {
            // Named groups become fields in pattern order. The __INT, __BOOL and __DATE suffixes
            // set the types and are cut from the captions, so group "n__INT" becomes field 1 with
            // caption "n" and type long. "yes" converts to true, and __DATE keeps only the date
            // part of "2024-03-04T05:06:07".
            var ve = new RegExValueExtractor(@"(?<ip>\S+)\s(?<n__INT>\d+)\s(?<ok__BOOL>\w+)\s(?<day__DATE>\S+)");
            ve.Init();
            Assert.Equal(4, ve.GetFieldCount());
            Assert.Equal("n", ve.GetFieldCaption(1));
            Assert.Equal(typeof(long), ve.GetFieldType(1));
            ve.SetObject("10.0.0.1 17 yes 2024-03-04T05:06:07");
            Assert.Equal("10.0.0.1", ve.GetValue(0));
            Assert.Equal(17L, ve.GetValue(1));
            Assert.Equal(true, ve.GetValue(2));
            Assert.Equal(new DateTime(2024, 3, 4), ve.GetValue(3));
        }

        [Fact]
        public void ObjectAndDictionaryExtractors()
        {
            // The property Age is found by the caption "age", so caption lookup here ignores case.
            IValuesExtractor ove = new ObjectPropertiesValueExtractor(typeof(Person));
            ove.SetObject(new Person { Name = "Ann", Age = 30 });
            Assert.Equal(30, Value(ove, "age"));

            // The dictionary given to the constructor fixes the fields and their types, and a null
            // value gives string. SetObject then takes a dictionary with the same keys.
            IValuesExtractor dve = new DictionaryExtractor(new Dictionary<string, object> { { "a", 5 }, { "b", null } });
            Assert.Equal(typeof(int), dve.GetFieldType(0));
            Assert.Equal(typeof(string), dve.GetFieldType(1));
            dve.SetObject(new Dictionary<string, object> { { "a", 7 }, { "b", "x" } });
            Assert.Equal("x", Value(dve, "b"));
        }

        [Fact]
        public void Composite_MergesExtractorsAndCalculatedField()
        {
            var people = new ObjectPropertiesValueExtractor(typeof(Person));
            var extra = new DictionaryExtractor(new Dictionary<string, object> { { "Name", "fixed" }, { "Site", "X" } });
            var ve = new CompositeValueExtractor();
            ve.ValueExtractors.Add(people);
            ve.ValueExtractors.Add(extra);
            // The lambda reads Age through the extractor it is passed, so it sees the merged
            // fields. The calculated field comes after all wrapped fields.
            ve.CalculatedFields.Add(new CalculatedField("NextAge", typeof(int), (x, o) => (int)x.GetValue(x.GetFieldIndex("Age")) + 1));
            ve.Init();
            ve.SetObject(new Person { Name = "Bob", Age = 40 });

            // 2 Person fields + 2 dictionary fields + 1 calculated field = 5. The second "Name"
            // becomes "Name1" at index 2, so both stay reachable. Setting a Person leaves the
            // dictionary extractor with its constructor values.
            Assert.Equal(5, ve.GetFieldCount());
            Assert.Equal("Name1", ve.GetFieldCaption(2));
            Assert.Equal("Bob", Value(ve, "Name"));
            Assert.Equal("fixed", Value(ve, "Name1"));
            Assert.Equal("X", Value(ve, "Site"));
            Assert.Equal(41, Value(ve, "NextAge"));
            Assert.Equal(typeof(int), ve.GetFieldType(ve.GetFieldIndex("NextAge")));
        }

        [Fact]
        public void Combined_ReadsEachFieldByNameFromTheActiveExtractor()
        {
            var options = new DelimitedFieldsValueExtractor.Options();
            var first = new DelimitedFieldsValueExtractor(options, "a,b,c");
            var second = new DelimitedFieldsValueExtractor(options, "c,d");
            first.Init();
            second.Init();
            // Fields are merged by name: "a,b,c" and "c,d" give four fields, with c shared.
            var ve = new CombinedValueExtractor
            {
                ValueExtractors = new ConcurrentDictionary<string, IValuesExtractor>(new Dictionary<string, IValuesExtractor> { { "f1", first }, { "f2", second } })
            };
            ve.Init();
            Assert.Equal(4, ve.GetFieldCount());

            // Only the active extractor reads the record. Fields it lacks read null, so a is null
            // under f2 and d is null under f1.
            Assert.True(ve.SetActiveValueExtractor("f2"));
            ve.SetObject("3,4");
            Assert.Null(Value(ve, "a"));
            Assert.Equal("3", Value(ve, "c"));
            Assert.Equal("4", Value(ve, "d"));

            Assert.True(ve.SetActiveValueExtractor("f1"));
            ve.SetObject("1,2,3");
            Assert.Equal("2", Value(ve, "b"));
            Assert.Null(Value(ve, "d"));
        }
    }
}
