using System;
using System.Collections;
using System.Collections.Generic;


namespace MelroVex.Util
{
    /// <summary>
    /// A list of T that is stored as a chain of fixed size nodes.
    /// The trade off is that this list only supports forward movement, no other interfaces are supported at this time.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public sealed class SmallList<T> : IEnumerable<T>
    {
        #region SmallNode

        /// <summary>
        /// SmallNode defines a node in the chain of small lists.
        /// Each node holds up to 4096 items; further items go to the next node.
        /// </summary>
        /// <typeparam name="P"></typeparam>
        private sealed class SmallNode<P>
        {
            public SmallNode<P> next;       // Next node
            public P[] list;                // nodes contain arrays of objects
            public int length;              // Length of the array

            public SmallNode()
            {
                list = new P[4096];
                length = 0;
            }

            public void Add(P item)
            {
                if (length < 4096)
                    list[length++] = item;
                else
                {
                    if (next == null)
                        next = new SmallNode<P>();
                    next.Add(item);
                }
            }

            public int IndexOf(P item)
            {
                for (int i = 0; i < length; i++)
                    if (list[i] != null && list[i].Equals(item))
                        return i;
                return -1;
            }
        }

        #endregion

        private SmallNode<T> first;                         // First node in the chain
        private SmallNode<T> current;                       // Current node in the chain
        private int length;                                 // Overall length of the chain

        public SmallList()
        {
            Clear();
        }

        /// <summary>
        /// Add an item to the chain
        /// </summary>
        /// <param name="item"></param>
        public void Add(T item)
        {
            length++;
            current.Add(item);
            if (current.next != null)
                current = current.next;
        }
        
        public int IndexOf(T item)
        {
            SmallNode<T> node = first;
            int index = 0;

            do
            {
                int nodeIndex = node.IndexOf(item);
                if (nodeIndex >= 0)
                    return index + nodeIndex;
                index += 4096;
                node = node.next;
            } while (node != null);

            return -1;
        }


        public T this[int index]
        {
            get
            {
                SmallNode<T> node = first;
                while (index >= 4096)
                {
                    index -= 4096;
                    node = node.next;
                }
                return node.list[index];
            }
            set
            {
                SmallNode<T> node = first;
                while (index >= 4096)
                {
                    index -= 4096;
                    node = node.next;
                }

                node.list[index] = value;
            }
        }
        
        /// <summary>
        /// Remove all chains
        /// </summary>
        public void Clear()
        {
            SmallNode<T> node = new SmallNode<T>();
            first = node;
            current = node;
            length = 0;
        }

        public bool Contains(T item)
        {
            return IndexOf(item) >= 0;
        }

        /// <summary>
        /// Return the items in the list
        /// </summary>
        public int Count
        {
            get { return length; }
        }

        /// <summary>
        /// Read/Write Access
        /// </summary>
        public bool IsReadOnly
        {
            get { return false; }
        }

        /// <summary>
        /// Return an enumerable version of the list
        /// </summary>
        /// <returns></returns>
        public IEnumerator<T> GetEnumerator()
        {
            SmallNode<T> current = first;

            for (int i = 0, j = 0; i < length; i++)
            {
                yield return current.list[j++];
                if (j >= 4096)
                {
                    j -= 4096;
                    current = current.next;
                }
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            SmallNode<T> current = first;

            for (int i = 0, j = 0; i < length; i++)
            {
                yield return current.list[j++];
                if (j >= 4096)
                {
                    j -= 4096;
                    current = current.next;
                }
            }
        }
    }
}
