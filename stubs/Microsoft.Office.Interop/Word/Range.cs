// Stand-in for the Word interop assembly (Microsoft.Office.Interop.Word): ranges of a document's text,
// its paragraphs, its stories and their fields. Only the text typed into a new document is modelled;
// an opened file's content is kept as it is (no document engine), so its text reads as empty.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Word
{
    public class Range
    {
        private readonly Document _document;

        internal Range(Document document, int start, int end)
        {
            _document = document;
            Start = start;
            End = end;
            Fields = new Fields();
        }

        public int Start { get; set; }

        public int End { get; set; }

        public string Text
        {
            get
            {
                string text = _document.File.Text;
                int start = Math.Min(Start, text.Length);
                int end = Math.Max(start, Math.Min(End, text.Length));
                return text.Substring(start, end - start);
            }
            set
            {
                _document.File.Replace(Start, End, value);
                End = Start + (value ?? string.Empty).Length;
            }
        }

        public int NoProofing { get; set; }

        public bool SpellingChecked { get; set; }

        public Fields Fields { get; private set; }

        public WdStoryType StoryType
        {
            get { return WdStoryType.wdMainTextStory; }
        }

        /// <summary>The next story of the same type; a document here has only its main text story.</summary>
        public Range NextStoryRange
        {
            get { return null; }
        }
    }

    public class Paragraphs
    {
        private readonly Document _document;

        internal Paragraphs(Document document)
        {
            _document = document;
        }

        private List<Paragraph> Items()
        {
            List<Paragraph> items = new List<Paragraph>();
            string text = _document.File.Text;
            int start = 0;
            while (start < text.Length)
            {
                int end = text.IndexOf('\r', start);
                end = end < 0 ? text.Length : end + 1;
                items.Add(new Paragraph(new Range(_document, start, end)));
                start = end;
            }
            return items;
        }

        public int Count
        {
            get { return Items().Count; }
        }

        /// <summary>1-based, as in the host.</summary>
        public Paragraph this[int Index]
        {
            get
            {
                List<Paragraph> items = Items();
                if (Index < 1 || Index > items.Count)
                    throw new ArgumentOutOfRangeException("Index", "The requested member of the collection does not exist.");
                return items[Index - 1];
            }
        }
    }

    public class Paragraph
    {
        internal Paragraph(Range range)
        {
            Range = range;
        }

        public Range Range { get; private set; }
    }

    /// <summary>The stories of a document: here its main text story.</summary>
    public class StoryRanges : IEnumerable
    {
        private readonly Document _document;

        internal StoryRanges(Document document)
        {
            _document = document;
        }

        public IEnumerator GetEnumerator()
        {
            object start = 0;
            object end = _document.File.Length;
            return new[] { _document.Range(ref start, ref end) }.GetEnumerator();
        }
    }

    /// <summary>The fields of a range. The stand-in has no field engine, so a range holds no fields to update.</summary>
    public class Fields
    {
        /// <summary>Updates the fields; returns 0 when none failed.</summary>
        public int Update()
        {
            return 0;
        }
    }
}
