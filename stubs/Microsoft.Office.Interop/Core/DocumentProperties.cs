// Stand-in for the Office shared library (Microsoft.Office.Core): the custom document properties of an
// open document, workbook or presentation. The callers reach them by reflection (Item, Add, Value, Delete);
// the properties live with the open document in memory.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    public class DocumentProperties
    {
        private readonly List<DocumentProperty> _items = new List<DocumentProperty>();

        /// <summary>By name (case-insensitive) or by 1-based index; a property that is not there throws, as in the host.</summary>
        public DocumentProperty this[object Index]
        {
            get
            {
                string name = Index as string;
                if (name != null)
                {
                    DocumentProperty found = _items.Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
                    if (found == null)
                        throw new ArgumentException("Invalid procedure call or argument: no document property named " + name);
                    return found;
                }
                int index = Convert.ToInt32(Index);
                if (index < 1 || index > _items.Count)
                    throw new ArgumentOutOfRangeException("Index");
                return _items[index - 1];
            }
        }

        public DocumentProperty Add(string Name, bool LinkToContent, object Type, object Value)
        {
            foreach (DocumentProperty p in _items)
            {
                if (string.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
                    throw new COMException("A document property named " + Name + " already exists.");
            }
            DocumentProperty property = new DocumentProperty(this, Name, Value);
            _items.Add(property);
            return property;
        }

        internal void Remove(DocumentProperty property)
        {
            _items.Remove(property);
        }
    }

    public class DocumentProperty
    {
        private readonly DocumentProperties _owner;

        internal DocumentProperty(DocumentProperties owner, string name, object value)
        {
            _owner = owner;
            Name = name;
            Value = value;
        }

        internal string Name { get; private set; }

        public object Value { get; set; }

        public void Delete()
        {
            _owner.Remove(this);
        }
    }
}
