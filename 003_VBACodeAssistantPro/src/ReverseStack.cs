/*
 * Array-backed last-in-first-out stack: Push stores at index count and doubles the array when
 * full, and Pop and Peek read index count-1. ToArray, CopyTo and the enumerator all yield items
 * from top to bottom. A version counter, raised by Push, Pop, Clear and TrimExcess, makes
 * Enumerator2 throw InvalidOperationException once the stack has changed after the enumerator was
 * created. The class does no locking itself; SyncRoot only hands out a lock object for callers.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;

/// <summary>
/// 后进先出的栈集合
/// </summary>
internal sealed class ReverseStack<T> : IEnumerable<T>, IEnumerable, ICollection
{
    /// <summary>
    /// Slots 0 to count-1 hold the items, bottom first; slots past count are kept at default so
    /// removed references are released.
    /// </summary>
    private T[] items;
    private int count;
    /// <summary>
    /// Raised on each change so that live enumerators can detect it.
    /// </summary>
    private int version;
    private object syncRoot;

    public ReverseStack()
    {
        items = EmptyArray<T>.Value;
        count = 0;
        version = 0;
    }

    public ReverseStack(int capacity)
    {
        if (capacity < 0)
        {
            throw new ArgumentOutOfRangeException();
        }
        items = new T[capacity];
        count = 0;
        version = 0;
    }

    /// <summary>
    /// An ICollection&lt;T&gt; is bulk-copied in its own order, so its last element ends up on top;
    /// any other sequence is pushed one by one, which also leaves the last element on top.
    /// </summary>
    public ReverseStack(IEnumerable<T> collection)
    {
        if (collection == null)
        {
            throw new ArgumentNullException();
        }
        ICollection<T> source = collection as ICollection<T>;
        if (source != null)
        {
            int sourceCount = source.Count;
            items = new T[sourceCount];
            source.CopyTo(items, 0);
            count = sourceCount;
            return;
        }
        count = 0;
        // Starting capacity for the push path; Push doubles it as needed.
        items = new T[4];
        using (IEnumerator<T> enumerator = collection.GetEnumerator())
        {
            while (enumerator.MoveNext())
            {
                Push(enumerator.Current);
            }
        }
    }

    public int Count
    {
        get { return count; }
    }

    bool ICollection.IsSynchronized
    {
        get { return false; }
    }

    object ICollection.SyncRoot
    {
        get
        {
            if (syncRoot == null)
            {
                // CompareExchange stores the new object only if the field is still null, so
                // callers that race on first access all get the same object.
                Interlocked.CompareExchange(ref syncRoot, new object(), null);
            }
            return syncRoot;
        }
    }

    public void Clear()
    {
        // Clears only the used slots and keeps the array's capacity.
        Array.Clear(items, 0, count);
        count = 0;
        version++;
    }

    public bool Contains(T item)
    {
        int index = count;
        EqualityComparer<T> comparer = EqualityComparer<T>.Default;
        // Scans from top to bottom; a null item matches only null slots, and any other item is
        // compared through EqualityComparer<T>.Default.
        while (index-- > 0)
        {
            if (item == null)
            {
                if (items[index] == null)
                {
                    return true;
                }
            }
            else if (items[index] != null && comparer.Equals(items[index], item))
            {
                return true;
            }
        }
        return false;
    }

    public void CopyTo(T[] array, int arrayIndex)
    {
        if (array == null)
        {
            throw new ArgumentNullException(StringTable.GetString(523254530));
        }
        if (arrayIndex < 0 || arrayIndex > array.Length)
        {
            throw new ArgumentOutOfRangeException(StringTable.GetString(523254581), StringTable.GetString(523254568));
        }
        // Copies the items bottom first, then reverses that span so array[arrayIndex] gets the top
        // item; for example pushes 1, 2, 3 come out as 3, 2, 1.
        if (array.Length - arrayIndex < count)
        {
            throw new ArgumentException(StringTable.GetString(523254650));
        }
        Array.Copy(items, 0, array, arrayIndex, count);
        Array.Reverse(array, arrayIndex, count);
    }

    void ICollection.CopyTo(Array array, int arrayIndex)
    {
        if (array == null)
        {
            throw new ArgumentNullException();
        }
        if (array.Rank != 1)
        {
            throw new ArgumentException();
        }
        if (array.GetLowerBound(0) != 0)
        {
            throw new ArgumentException();
        }
        if (arrayIndex < 0 || arrayIndex > array.Length)
        {
            throw new ArgumentOutOfRangeException();
        }
        if (array.Length - arrayIndex < count)
        {
            throw new ArgumentException();
        }
        try
        {
            Array.Copy(items, 0, array, arrayIndex, count);
            Array.Reverse(array, arrayIndex, count);
        }
        catch (ArrayTypeMismatchException)
        {
            throw new ArgumentException();
        }
    }

    /// <summary>
    /// Returns the struct enumerator directly, so foreach on the concrete type does not box it.
    /// </summary>
    public Enumerator2 GetEnumerator()
    {
        return new Enumerator2(this);
    }

    IEnumerator<T> IEnumerable<T>.GetEnumerator()
    {
        return new Enumerator2(this);
    }

    IEnumerator IEnumerable.GetEnumerator()
    {
        return new Enumerator2(this);
    }

    public void TrimExcess()
    {
        // Shrinks only when the stack is under 90% full; for example capacity 10 with 8 items
        // shrinks to 8, while 9 items keep 10.
        int threshold = (int)(items.Length * 0.9);
        if (count < threshold)
        {
            T[] newItems = new T[count];
            Array.Copy(items, 0, newItems, 0, count);
            items = newItems;
            version++;
        }
    }

    public T Peek()
    {
        if (count == 0)
        {
            throw new InvalidOperationException();
        }
        return items[count - 1];
    }

    public T Pop()
    {
        if (count == 0)
        {
            throw new InvalidOperationException();
        }
        version++;
        T item = items[--count];
        // The vacated slot is reset to default so the stack no longer holds the popped reference.
        items[count] = default(T);
        return item;
    }

    public void Push(T item)
    {
        if (count == items.Length)
        {
            // Capacity goes from 0 to 4, then doubles: 8, 16 and so on.
            T[] newItems = new T[items.Length == 0 ? 4 : 2 * items.Length];
            Array.Copy(items, 0, newItems, 0, count);
            items = newItems;
        }
        items[count++] = item;
        version++;
    }

    public T[] ToArray()
    {
        T[] result = new T[count];
        for (int i = 0; i < count; i++)
        {
            // Element i of the result is the i-th item from the top.
            result[i] = items[count - i - 1];
        }
        return result;
    }

    public struct Enumerator2 : IEnumerator<T>, IDisposable, IEnumerator
    {
        private ReverseStack<T> stack;
        private int index;
        private int version;
        private T current;

        internal Enumerator2(ReverseStack<T> stack)
        {
            this.stack = stack;
            version = this.stack.version;
            // index -2 means not started and -1 means finished or disposed; any other value is the
            // slot that Current holds.
            index = -2;
            current = default(T);
        }

        public void Dispose()
        {
            index = -1;
        }

        public bool MoveNext()
        {
            // Any Push, Pop, Clear or TrimExcess after the enumerator was created makes this
            // throw.
            if (version != stack.version)
            {
                throw new InvalidOperationException(StringTable.GetString(523254554));
            }
            if (index == -2)
            {
                index = stack.count - 1;
                bool hasItem = index >= 0;
                if (hasItem)
                {
                    current = stack.items[index];
                }
                return hasItem;
            }
            if (index == -1)
            {
                return false;
            }
            // Steps down one slot; reaching -1 ends enumeration and clears current.
            bool result = --index >= 0;
            if (result)
            {
                current = stack.items[index];
            }
            else
            {
                current = default(T);
            }
            return result;
        }

        public T Current
        {
            get
            {
                if (index == -2)
                {
                    throw new InvalidOperationException();
                }
                if (index == -1)
                {
                    throw new InvalidOperationException();
                }
                return current;
            }
        }

        object IEnumerator.Current
        {
            get
            {
                if (index == -2)
                {
                    throw new InvalidOperationException();
                }
                if (index == -1)
                {
                    throw new InvalidOperationException();
                }
                return current;
            }
        }

        void IEnumerator.Reset()
        {
            // Reset also throws if the stack has changed; otherwise it goes back to the
            // not-started state.
            if (version != stack.version)
            {
                throw new InvalidOperationException();
            }
            index = -2;
            current = default(T);
        }
    }
}
