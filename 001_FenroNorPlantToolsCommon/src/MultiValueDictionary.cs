/*
 * Keeps a list of values per key: Add creates and registers the list on first use, and the
 * two-argument Remove drops the key once its list is empty. Base Dictionary members can still be
 * called, so a key can still be stored with an empty list through them.
 */
#region

using System;
using System.Collections.Generic;

#endregion

namespace FenroNor.PlantToolsCommon
{
    public class MultiValueDictionary<TKey, TValue> : Dictionary<TKey, List<TValue>>
    {
        public void Add(TKey key, TValue value)
        {
            if(key == null)
            {
                throw new ArgumentNullException("key");
            }

            List<TValue> values = null;
            // Duplicate values are appended again, not ignored.
            if(TryGetValue(key, out values) == false)
            {
                values = new List<TValue>();
                base.Add(key, values);
            }

            values.Add(value);
        }

        public bool ContainsValue(TKey key, TValue value)
        {
            if(key == null)
            {
                throw new ArgumentNullException("key");
            }

            List<TValue> values = null;
            bool returnValue = TryGetValue(key, out values);
            if(returnValue)
            {
                returnValue &= values.Contains(value);
            }

            return returnValue;
        }

        public void Remove(TKey key, TValue value)
        {
            if(key == null)
            {
                throw new ArgumentNullException("key");
            }

            List<TValue> values = null;
            if(TryGetValue(key, out values))
            {
                values.Remove(value);
                if(values.Count <= 0)
                {
                    // Dropping the emptied list keeps the key out of Keys and ContainsKey once it
                    // has no values left.
                    Remove(key);
                }
            }
        }

        public List<TValue> GetValues(TKey key, bool returnEmptySet)
        {
            List<TValue> returnValue = null;

            // The non-short-circuit & evaluates TryGetValue either way. A missing key gives null
            // unless returnEmptySet is set, and the new empty list is not stored in the
            // dictionary.
            if(!TryGetValue(key, out returnValue) & returnEmptySet)
            {
                returnValue = new List<TValue>();
            }

            return returnValue;
        }
    }
}
