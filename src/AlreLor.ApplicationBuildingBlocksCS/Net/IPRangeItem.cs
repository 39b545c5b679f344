/*
 * Represents an IP address range as a pair of BigInteger bounds tagged with an address family, so
 * IPv4 and IPv6 ranges share one numeric type. The range is exposed through IRangeProvider, and
 * two items are equal only when both the family and the range match.
 */
using System.Net.Sockets;
using System.Numerics;
using AlreLor.DataStructures;

namespace AlreLor.Net {
    public class IPRangeItem
        : IRangeProvider<BigInteger> {
        public IPRangeItem(BigInteger a, BigInteger b, AddressFamily AddressFamily) {
            Range = new Range<BigInteger> (a, b);
            this.AddressFamily = AddressFamily;
        }

		public AddressFamily AddressFamily {
            get;
            set;
        }

		public Range<BigInteger> Range {
            get;
            set;
        }

		/// <summary>
		/// Prints the family by its enum name, for example InterNetwork (10 - 20).
		/// </summary>
		public override string ToString () {
			return string.Format ("{0} ({1} - {2})", AddressFamily.ToString ("G"), Range.From, Range.To);
		}

        protected bool Equals(IPRangeItem other) {
			if (!AddressFamily.Equals (other.AddressFamily))
				return false;
			if (!Range.Equals (other.Range))
				return false;

			return true;
        }

        public override bool Equals(object obj) {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != GetType()) return false; // to ensure that it is doing the same to every derived type
            return Equals((IPRangeItem) obj);
        }

        /// <summary>
        /// Combines both hashes with the multiplier 397 inside unchecked, so overflow wraps instead
        /// of throwing and equal items always hash alike.
        /// </summary>
        public override int GetHashCode() {
            unchecked {
                var hashCode = AddressFamily.GetHashCode();
                return (hashCode * 397) ^ Range.GetHashCode();
            }
        }

        /// <summary>
        /// Delegates to the static object.Equals, which handles null operands before it calls the
        /// override.
        /// </summary>
        public static bool operator ==(IPRangeItem left, IPRangeItem right) {
            return Equals(left, right);
        }

        public static bool operator !=(IPRangeItem left, IPRangeItem right) {
            return !Equals(left, right);
        }
    }
} 
