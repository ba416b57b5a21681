/*
 * Wraps a list in a private lock; enumeration walks a copy taken under that lock, so other threads
 * can Add or Remove during a foreach.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;


namespace Live.Stand.Core
{
  public class LockedList<T> : IEnumerable<T>
  {
    public int Count
    {
      get
      {
        lock (syncLock)
        {
          return list.Count;
        }
      }
    }

    public IEnumerator<T> GetEnumerator()
    {
      // The snapshot does not reflect changes made after enumeration starts.
      return Clone().GetEnumerator();
    }

    IEnumerator IEnumerable.GetEnumerator()
    {
      return Clone().GetEnumerator();
    }

    public void Add(T item)
    {
      lock (syncLock)
      {
        list.Add(item);
      }
    }

    public bool Remove(T item)
    {
      lock (syncLock)
      {
        return list.Remove(item);
      }
    }

    private IList<T> Clone()
    {
      lock (syncLock)
      {
        return list.ToList();
      }
    }

    private readonly IList<T> list = new List<T>();
    private readonly object syncLock = new object();
  }
}
