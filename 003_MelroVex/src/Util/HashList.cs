using System;
namespace MelroVex.Util
{
	//Manages a set of unique, normalized, hashed objects via non-resizing chaining.
	//Tables are powers of two to make sure there is a good mix of bits in the hash value
	//resulting from bitand-ing it with capacity to give the index into the table.
	public sealed class HashList<T>
	{
		internal HashValue<T>[] table;	//All the HashValues
		internal int capacity;	//Size of hash table
		internal int used;   	//Number currently used in table
		public int count; 	//Number of elements in all the HashValues

		
		public HashList() : this(12) {}
		
		//Table size is 2^shift, so 12 is 4096, 20 is 1 Meg, etc.
		//Tune to the expected number of objects that will be put in the HashList.
		//Average chain length is 64, so about 2^shift*64 can exist in the table before it is resized.
		//At that time, the table is doubled in size.
		public HashList(int shift)
		{
			count = 0;
			// capacity is a bit mask one less than the table length, so shift 12 gives 4095.
			capacity = (1<<shift)-1;
			used = 0;
			table = new HashValue<T>[capacity+1];
		}
		
		
		//Number of objects in the HashList.
		public int Size()
		{
			return count;
		}
		
		//Clear all
		public void Clear()
		{
			count = 0;
			used = 0;
			for (int i = 0; i <= capacity; i++)
			{	for (HashValue<T> h = table[i]; h != null; )
				{	h.value = default(T);
					HashValue<T> next = h.next;
					h.next = null;
					h = next;
				}
			}
			capacity = 1023;
			table = new HashValue<T>[capacity+1];
		}
		
		//Add the value to this HashList, if it is not already present.
		//Return the normalized value.
		//
		//If it already exists within an object which already occurs in the table,
		//then it doesn't add it, but returns the original object.
		//
		//For values all of the same class, .AddGet() acts as a unifier
		//of values.  Any object will be represented by exactly
		//one normalized copy.
		//
		//The HashList may grow as new objects are added.  It won't shrink
		//unless you use .Clear() to thow all the objects away at once.
		//
		//.GetHashCode() should return a number that is well spread out over its range.
		//The number returned needs to be unique by .Equals() standards for matching objects.
		public T AddGet(T value)
		{
			// A value equal to default(T), such as 0 for int, is never stored.
			if (value == null || value.Equals(default(T)))
				return default(T);
			// The mask keeps the index within 0..capacity even for negative hash codes.
			int h = value.GetHashCode()&capacity;
			HashValue<T> hn = table[h];
			if (hn != null)
			{	do
				{	if (hn.hash == h && hn.value.Equals(value))
				  		return hn.value;
					hn = hn.next;
				}	while (hn != null);
				hn = table[h];
			}
			count++;
			if (hn == null)
			{	hn = new HashValue<T>(value,h,null);
				used++;
				table[h] = hn;
			}
			else
			{	hn.next = new HashValue<T>(hn.value, hn.hash, hn.next);
				hn.value = value;
				hn.hash = h;
			}
			// Resize when the average chain reaches 64: with shift 12, 4096 slots fill at 262144
			// entries and double to 8192.
			if (count >= table.Length<<6)
				Resize(table.Length<<1);
		    return hn.value;
		}
		//Rehash this HashList to a new size of "newCapacity".
		private void Resize(int newCapacity)
		{	int oldCapacity = capacity;
			capacity = newCapacity-1;
			HashValue<T>[] oldtable = table;
			table = new HashValue<T> [newCapacity];
			// AddGet rebuilds count and used during reinsertion. The old count is half the new
			// threshold, so reinserting cannot trigger another resize.
			count = 0;
			used = 0;
			for (int i = 0; i <= oldCapacity; i++)
			{	HashValue<T> next;
				HashValue<T> hn = oldtable[i];
				oldtable[i] = null;
				for (; hn != null; hn = next)
				{	AddGet(hn.value);
					next = hn.next;
					hn.next = null;
				}
			}
		}

		
		//print statistics.
		public override string ToString()
		{	return "[Count: "+count+" Eff%: "+(int)((double)used/(capacity+1)*100)+" ("+typeof(T).Name+")]";
		}
		
	}
}
