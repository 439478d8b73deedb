// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Reflection;

namespace Telerik.Windows.Data
{
    /// <summary>
    /// A read-only list over a query that fetches its items a page (LoadSize items) at a time, when an item of that page
    /// is first read. Count asks the query once.
    /// </summary>
    public class VirtualQueryableCollectionView : IList, INotifyCollectionChanged, IDisposable
    {
        private static readonly MethodInfo SkipMethod = QueryableMethod("Skip");
        private static readonly MethodInfo TakeMethod = QueryableMethod("Take");
        private static readonly MethodInfo CountMethod = typeof(Queryable).GetMethods(BindingFlags.Public | BindingFlags.Static)
            .First(m => m.Name == "Count" && m.GetParameters().Length == 1);

        private readonly IQueryable query;
        private readonly Dictionary<int, object[]> pages = new Dictionary<int, object[]>();
        private int? count;
        private int loadSize = 50;
        private bool disposed;

        public VirtualQueryableCollectionView(IQueryable source)
        {
            if (source == null) throw new ArgumentNullException("source");
            query = source;
        }

        public event NotifyCollectionChangedEventHandler CollectionChanged;

        /// <summary>How many items one fetch reads.</summary>
        public int LoadSize
        {
            get { return loadSize; }
            set
            {
                if (value <= 0) throw new ArgumentOutOfRangeException("value");
                if (value == loadSize) return;
                loadSize = value;
                pages.Clear();
            }
        }

        public int Count
        {
            get
            {
                ThrowIfDisposed();
                if (!count.HasValue) count = (int)CountMethod.MakeGenericMethod(query.ElementType).Invoke(null, new object[] { query });
                return count.Value;
            }
        }

        public object this[int index]
        {
            get
            {
                ThrowIfDisposed();
                if (index < 0 || index >= Count) throw new ArgumentOutOfRangeException("index");
                int page = index / loadSize;
                object[] items;
                if (!pages.TryGetValue(page, out items))
                {
                    Type element = query.ElementType;
                    object paged = SkipMethod.MakeGenericMethod(element).Invoke(null, new object[] { query, page * loadSize });
                    paged = TakeMethod.MakeGenericMethod(element).Invoke(null, new object[] { paged, loadSize });
                    List<object> read = new List<object>();
                    foreach (object item in (IEnumerable)paged) read.Add(item);
                    items = read.ToArray();
                    pages[page] = items;
                }
                int offset = index - page * loadSize;
                return offset < items.Length ? items[offset] : null;
            }
            set { throw new NotSupportedException(); }
        }

        /// <summary>Forgets what was read; the next read asks the query again.</summary>
        public void Reset()
        {
            pages.Clear();
            count = null;
            NotifyCollectionChangedEventHandler handler = CollectionChanged;
            if (handler != null) handler(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        }

        public void Dispose()
        {
            disposed = true;
            pages.Clear();
        }

        public IEnumerator GetEnumerator()
        {
            int n = Count;
            for (int i = 0; i < n; i++) yield return this[i];
        }

        public bool IsReadOnly { get { return true; } }
        public bool IsFixedSize { get { return true; } }
        public bool IsSynchronized { get { return false; } }
        public object SyncRoot { get { return this; } }

        public int IndexOf(object value)
        {
            int n = Count;
            for (int i = 0; i < n; i++) if (Equals(this[i], value)) return i;
            return -1;
        }

        public bool Contains(object value) { return IndexOf(value) >= 0; }

        public void CopyTo(Array array, int index)
        {
            foreach (object item in this) array.SetValue(item, index++);
        }

        public int Add(object value) { throw new NotSupportedException(); }
        public void Clear() { throw new NotSupportedException(); }
        public void Insert(int index, object value) { throw new NotSupportedException(); }
        public void Remove(object value) { throw new NotSupportedException(); }
        public void RemoveAt(int index) { throw new NotSupportedException(); }

        private void ThrowIfDisposed()
        {
            if (disposed) throw new ObjectDisposedException(GetType().Name);
        }

        private static MethodInfo QueryableMethod(string name)
        {
            foreach (MethodInfo m in typeof(Queryable).GetMethods(BindingFlags.Public | BindingFlags.Static))
            {
                ParameterInfo[] p = m.GetParameters();
                if (m.Name == name && p.Length == 2 && p[1].ParameterType == typeof(int)) return m;
            }
            throw new MissingMethodException("Queryable", name);
        }
    }
}
