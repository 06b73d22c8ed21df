using System;
using System.Collections.Generic;
using System.Linq;


namespace MelroVex.Util
{
	/// <summary>
	/// A HashValue is a KeyValuePair that is optimized for quick retrieval by the key. An idividual HashValue may contain more
	/// than one value, in case of a hash collision. Another HashValue pointer is used to cycle through the collisions.
	/// </summary>
	/// <typeparam name="T">Type of structure being stored</typeparam>
	public sealed class HashValue<T>
	{
		internal T value;							// Stored value
        internal int hash;								// Cached hash value
        internal HashValue<T> next;					// Next value in the list

        public HashValue()
            : this(default(T), -1, null)
        {
        }

        public HashValue(T value)
            : this(value, value == null ? -1 : value.GetHashCode(), null)
        {
        }

        public HashValue(T value, int hash, HashValue<T> next)
        {
            this.value = value;
            this.next = next;
            this.hash = hash;
        }

		/// <summary>
		/// Implicit conversion from T to HashValue, for short declaration support in dictionaries
		/// </summary>
		public static implicit operator HashValue<T>(T value)
		{
			return new HashValue<T>(value);
		}

		/// <summary>
		/// Implicit conversion from HashValue to T, for short usage support in dictionaries
		/// </summary>
		public static implicit operator T(HashValue<T> value)
		{
			return value.value;
		}
	}

}
