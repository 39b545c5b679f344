/*
 * Orders IP range items by their Range alone; AddressFamily is not compared.
 */
using System.Collections.Generic;
using AlreLor.DataStructures;

namespace AlreLor.Net {
    public class IPRangeItemComparer
        : IComparer<IPRangeItem> {
        public int Compare(IPRangeItem x, IPRangeItem y)
        {
            return x.Range.CompareTo(y.Range);
        }
    }
}
