/*
 * Computes each key's value at most once by storing a Lazy per key. Concurrent GetOrAdd calls may
 * build spare Lazy wrappers, but only the stored one is ever evaluated.
 */
using System;
using System.Collections.Concurrent;

namespace AlreLor.Utilities
{
	public class LockingConcurrentDictionary<TKey, TValue>
	{
		public readonly ConcurrentDictionary<TKey, Lazy<TValue>> InternalDictionary;
		private readonly Func<TKey, Lazy<TValue>> _valueFactory;

		public LockingConcurrentDictionary(Func<TKey, TValue> valueFactory)
		{
			InternalDictionary = new ConcurrentDictionary<TKey, Lazy<TValue>>();
			_valueFactory = (TKey key) => new Lazy<TValue>(() => valueFactory(key));
		}

		public TValue GetOrAdd(TKey key)
		{
			return InternalDictionary.GetOrAdd(key, _valueFactory).Value;
		}
	}
}
