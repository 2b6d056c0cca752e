// Stand-in for the Office applications (no document engine): what an open document, workbook or
// presentation holds, and how it is read from and written to a path as a plain file.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace Microsoft.Office.Interop
{
    internal sealed class OfficeFile
    {
        private byte[] _content;
        private readonly StringBuilder _text = new StringBuilder();

        private OfficeFile()
        {
        }

        /// <summary>True when the file was opened from a path whose file is marked read-only.</summary>
        public bool ReadOnlyOnDisk { get; private set; }

        /// <summary>The path the file was last opened from or saved to; empty for a new, unsaved one.</summary>
        public string FullName { get; private set; } = string.Empty;

        /// <summary>Text typed into a new document; an opened file keeps its bytes as they are.</summary>
        public string Text
        {
            get { return _content != null ? string.Empty : _text.ToString(); }
        }

        public static OfficeFile Open(object fileName)
        {
            string path = Convert.ToString(fileName);
            if (string.IsNullOrEmpty(path) || !File.Exists(path))
                throw new COMException("Sorry, we couldn't find your file. Was it moved, renamed, or deleted? (" + path + ")");
            bool readOnly = (File.GetAttributes(path) & FileAttributes.ReadOnly) != 0;
            return new OfficeFile { _content = File.ReadAllBytes(path), FullName = path, ReadOnlyOnDisk = readOnly };
        }

        public static OfficeFile New()
        {
            return new OfficeFile();
        }

        public OfficeFile Copy()
        {
            OfficeFile copy = new OfficeFile { _content = _content == null ? null : (byte[])_content.Clone() };
            copy._text.Append(_text.ToString());
            return copy;
        }

        public void Append(string text)
        {
            if (_content == null)
                _text.Append(text);
        }

        public void Replace(int start, int end, string text)
        {
            if (_content != null)
                return;
            start = Math.Max(0, Math.Min(start, _text.Length));
            end = Math.Max(start, Math.Min(end, _text.Length));
            _text.Remove(start, end - start).Insert(start, text ?? string.Empty);
        }

        public int Length
        {
            get { return _content != null ? 0 : _text.Length; }
        }

        /// <summary>Writes the file to a path (an opened file's bytes, or a new one's text) and makes it the file's path.</summary>
        public void SaveAs(object fileName)
        {
            string path = Convert.ToString(fileName);
            WriteTo(path);
            FullName = path;
        }

        /// <summary>Writes the file to a path (an export) without changing the file's own path.</summary>
        public void WriteTo(object fileName)
        {
            string path = Convert.ToString(fileName);
            if (string.IsNullOrEmpty(path))
                throw new COMException("A file name is required.");
            File.WriteAllBytes(path, _content ?? Encoding.UTF8.GetBytes(_text.ToString()));
        }

        public void Save()
        {
            if (FullName.Length == 0)
                throw new COMException("The document has never been saved; use SaveAs.");
            WriteTo(FullName);
        }

        public static bool IsGiven(object value)
        {
            return value != null && !(value is System.Reflection.Missing);
        }
    }
}
