// Stand-in for the Office applications (no document engine): what an open document, workbook or
// presentation holds, and how it is read from and written to a path: as held, or, once SaveAs has
// asked for another format, as a .docx of its paragraphs, plain text or an .xlsx of its cells
// (OfficeFormats.cs).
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

        /// <summary>The bytes opened; null for a new file, which holds its Text.</summary>
        internal byte[] Content
        {
            get { return _content; }
        }

        /// <summary>The format the file is written in (set by SaveAs with a file format); null writes it as held.</summary>
        public string Format { get; private set; }

        /// <summary>
        /// Writes the file to a path and makes it the file's path: in format (OfficeFormats.Docx,
        /// Text or Xlsx) when given, from then on also for Save; else in the format it has.
        /// </summary>
        public void SaveAs(object fileName, string format = null)
        {
            string path = Convert.ToString(fileName);
            Write(path, format ?? Format);
            Format = format ?? Format;
            FullName = path;
        }

        /// <summary>Writes the file to a path (an export) without changing the file's own path.</summary>
        public void WriteTo(object fileName)
        {
            Write(Convert.ToString(fileName), Format);
        }

        private void Write(string path, string format)
        {
            if (string.IsNullOrEmpty(path))
                throw new COMException("A file name is required.");
            File.WriteAllBytes(path, OfficeFormats.Write(this, format) ?? _content ?? Encoding.UTF8.GetBytes(_text.ToString()));
        }

        /// <summary>A fixed-format export (PDF, XPS) lays out pages, which needs a renderer that the stand-in lacks: it refuses.</summary>
        public static void RefuseFixedFormat(object fileName)
        {
            throw new COMException("The document could not be exported to " + Convert.ToString(fileName)
                + ": a fixed-format export (PDF or XPS) needs a page renderer, which this stand-in does not have.");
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
