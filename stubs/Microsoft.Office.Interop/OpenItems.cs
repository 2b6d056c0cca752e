// Stand-in for the Office applications: the documents, workbooks or presentations open in one
// application, in the order they were opened or activated (the last is the active one).
using System.Collections.Generic;

namespace Microsoft.Office.Interop
{
    internal sealed class OpenItems<T> where T : class
    {
        private readonly List<T> _items = new List<T>();

        public int Count
        {
            get { return _items.Count; }
        }

        public T Active
        {
            get { return _items.Count == 0 ? null : _items[_items.Count - 1]; }
        }

        public T[] ToArray()
        {
            return _items.ToArray();
        }

        public T Add(T item)
        {
            _items.Add(item);
            return item;
        }

        public void Activate(T item)
        {
            if (_items.Remove(item))
                _items.Add(item);
        }

        public void Remove(T item)
        {
            _items.Remove(item);
        }
    }
}
