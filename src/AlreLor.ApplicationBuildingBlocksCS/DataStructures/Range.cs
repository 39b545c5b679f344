/*
 * A closed range [From, To] of comparable values, ordered by From and then To.
 */
using System;
using System.Collections.Generic;

namespace AlreLor.DataStructures
{
    public interface IRangeProvider<T> where T : IComparable<T>
    {
        Range<T> Range { get; }
    }

    /// <summary>
    /// Ranges sort by From and then by To: [1,5] comes before [1,7], which comes before [2,3].
    /// </summary>
    public class Range<T> : IComparable<Range<T>> where T : IComparable<T>
    {
        public Range(T from, T to)
        {
            From = from;
            To = to;
        }

        public T From { get; set; }
        public T To { get; set; }

        /// <summary>
        /// Any range sorts after null. From must not be null when T is a reference type, because
        /// CompareTo is called on it.
        /// </summary>
        public int CompareTo(Range<T> other)
        {
            if (other == null) return 1;
            var c = From.CompareTo(other.From);
            return c != 0 ? c : To.CompareTo(other.To);
        }

        public override bool Equals(object obj)
        {
            var other = obj as Range<T>;
            // EqualityComparer handles null bounds, and it matches the GetHashCode below, so equal
            // ranges hash alike.
            return other != null && EqualityComparer<T>.Default.Equals(From, other.From) && EqualityComparer<T>.Default.Equals(To, other.To);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // The multiply is unchecked, so overflow wraps instead of throwing, and the factor
                // 397 usually gives [a,b] and [b,a] different hashes.
                return (EqualityComparer<T>.Default.GetHashCode(From) * 397) ^ EqualityComparer<T>.Default.GetHashCode(To);
            }
        }

        public override string ToString()
        {
            return From + " - " + To;
        }
    }
}
