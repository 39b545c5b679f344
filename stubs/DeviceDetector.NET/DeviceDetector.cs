// Stand-in for DeviceDetector.NET (DeviceDetector, DictionaryCache, MSRegexCompiledEngine): the user agent is parsed by UAParser.
using System.Collections.Generic;
using System.Linq;

namespace DeviceDetectorNET
{
    public class DeviceDetector
    {
        private static int _versionTruncation = -1;
        private static readonly Dictionary<bool, UAParser.Parser> _parsers = new Dictionary<bool, UAParser.Parser>();

        private string _userAgent;
        private Cache.DictionaryCache _cache;
        private bool _compiled;
        private UAParser.ClientInfo _info;

        public DeviceDetector(string userAgent)
        {
            _userAgent = userAgent;
        }

        public void SetCache(Cache.DictionaryCache cache) => _cache = cache;

        /// <summary>
        /// This stub only records whether an engine was given, and then picks compiled UAParser
        /// regular expressions, whereas DeviceDetector.NET does its pattern matching through the
        /// engine passed here.
        /// </summary>
        public void SetRegexEngine(RegexEngine.MSRegexCompiledEngine engine) => _compiled = engine != null;

        /// <summary>-1 keeps whole versions; n keeps n+1 version parts.</summary>
        public static void SetVersionTruncation(int versionTruncation) => _versionTruncation = versionTruncation;

        public void SetUserAgent(string userAgent)
        {
            _userAgent = userAgent;
            _info = null;
        }

        public void Parse()
        {
            _info = null;
            if (string.IsNullOrEmpty(_userAgent))
                return;
            if (_cache != null && _cache.TryGetValue(_userAgent, out _info))
                return;
            UAParser.Parser parser;
            lock (_parsers)
            {
                if (!_parsers.TryGetValue(_compiled, out parser))
                    _parsers[_compiled] = parser = UAParser.Parser.GetDefault(new UAParser.ParserOptions { UseCompiledRegex = _compiled });
            }
            _info = parser.Parse(_userAgent);
            if (_cache != null)
                _cache[_userAgent] = _info;
        }

        public bool IsParsed() => _info != null;

        public bool IsBot() => _info != null && _info.Device.IsSpider;

        public Results.ParseResult GetClient() => IsBot() || !Known(_info?.UA.Family)
            ? new Results.ParseResult()
            : new Results.ParseResult("Type", "browser", "Name", _info.UA.Family, "Version", Version(_info.UA.Major, _info.UA.Minor, _info.UA.Patch));

        public Results.ParseResult GetOs() => IsBot() || !Known(_info?.OS.Family)
            ? new Results.ParseResult()
            : new Results.ParseResult("Name", _info.OS.Family, "Version", Version(_info.OS.Major, _info.OS.Minor, _info.OS.Patch, _info.OS.PatchMinor));

        public Results.ParseResult GetBot() => IsBot()
            ? new Results.ParseResult(null, _info.UA.Family)
            : new Results.ParseResult();

        public string GetDeviceName() => Known(_info?.Device.Family) ? _info.Device.Family : null;

        public string GetBrandName() => _info?.Device.Brand;

        public string GetModel() => _info?.Device.Model;

        private static bool Known(string family) => !string.IsNullOrEmpty(family) && family != "Other";

        private static string Version(params string[] parts)
        {
            var given = parts.TakeWhile(p => !string.IsNullOrEmpty(p));
            if (_versionTruncation >= 0)
                given = given.Take(_versionTruncation + 1);
            return string.Join(".", given);
        }
    }

    namespace Results
    {
        /// <summary>A parse result; ToString gives "Key: value;" lines joined by a line break and a space
        /// (a value without a key stands alone).</summary>
        public class ParseResult
        {
            private readonly string[] _pairs;

            public ParseResult(params string[] pairs)
            {
                _pairs = pairs;
            }

            public bool Success => _pairs.Length > 0;

            public override string ToString()
            {
                var lines = new List<string>();
                for (int i = 0; i < _pairs.Length; i += 2)
                    if (!string.IsNullOrEmpty(_pairs[i + 1]))
                        lines.Add(_pairs[i] == null ? _pairs[i + 1] : _pairs[i] + ": " + _pairs[i + 1] + ";");
                return string.Join("\r\n ", lines);
            }
        }
    }

    namespace Cache
    {
        /// <summary>Parse results kept per user-agent string.</summary>
        public class DictionaryCache : Dictionary<string, UAParser.ClientInfo>
        {
        }
    }

    namespace RegexEngine
    {
        /// <summary>Chooses compiled regular expressions for the parser.</summary>
        public class MSRegexCompiledEngine
        {
        }
    }
}
