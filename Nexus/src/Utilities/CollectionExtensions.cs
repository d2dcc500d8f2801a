using System;
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace Nexus.Utilities
{
    /// <summary>
    /// Collection helpers the plug-in uses that .NET Framework 4.8 lacks.
    /// </summary>
    public static class CollectionExtensions
    {
        /// <summary>
        /// First element with the smallest key; throws on an empty sequence.
        /// </summary>
        public static TSource MinBy<TSource, TKey>(this IEnumerable<TSource> Source, Func<TSource, TKey> Key) => Best(Source, Key, -1);

        /// <summary>
        /// First element with the largest key; throws on an empty sequence.
        /// </summary>
        public static TSource MaxBy<TSource, TKey>(this IEnumerable<TSource> Source, Func<TSource, TKey> Key) => Best(Source, Key, 1);

        private static TSource Best<TSource, TKey>(IEnumerable<TSource> Source, Func<TSource, TKey> Key, int Sign)
        {
            var Comparer = Comparer<TKey>.Default;
            using (var e = Source.GetEnumerator())
            {
                if (!e.MoveNext())
                    throw new InvalidOperationException("Sequence contains no elements");
                TSource Result = e.Current;
                TKey ResultKey = Key(Result);
                while (e.MoveNext())
                {
                    TKey k = Key(e.Current);
                    if (Math.Sign(Comparer.Compare(k, ResultKey)) == Sign)
                    {
                        Result = e.Current;
                        ResultKey = k;
                    }
                }
                return Result;
            }
        }

        public static void Deconstruct<TKey, TValue>(this KeyValuePair<TKey, TValue> Pair, out TKey Key, out TValue Value)
        {
            Key = Pair.Key;
            Value = Pair.Value;
        }

        public static void AddList<T>(this List<T> List, List<T> Items) => List.AddRange(Items);
    }
}
