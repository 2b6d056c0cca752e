// Stand-in for the Word interop assembly (Microsoft.Office.Interop.Word): ranges of a document's text,
// its paragraphs, its stories and their fields. Only the text typed into a new document is modelled;
// an opened file's content is kept as it is (no document engine), so its text reads as empty. The
// only field code worked out is DOCPROPERTY (a custom document property's value).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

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
            Fields = new Fields(document, this);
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
                _document.ReplaceText(Start, End, value);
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

    /// <summary>A field of a document: its code and where its result stands in the text.</summary>
    public class Field
    {
        internal Field(string code, int start)
        {
            Code = code;
            Start = start;
            End = start;
        }

        internal string Code { get; private set; }

        internal int Start { get; set; }

        internal int End { get; set; }
    }

    /// <summary>The fields of a range.</summary>
    public class Fields
    {
        private readonly Document _document;
        private readonly Range _range;

        internal Fields(Document document, Range range)
        {
            _document = document;
            _range = range;
        }

        /// <summary>
        /// Puts a field in place of Range's text and shows its result there; Range then stands just
        /// after the field. Type wdFieldDocProperty makes the code "DOCPROPERTY " + Text; without a
        /// type, Text is the whole code.
        /// </summary>
        public Field Add(Range Range, [Optional] ref object Type, [Optional] ref object Text, [Optional] ref object PreserveFormatting)
        {
            string code = Convert.ToString(OfficeFile.IsGiven(Text) ? Text : string.Empty);
            if (OfficeFile.IsGiven(Type) && Convert.ToInt32(Type) == (int)WdFieldType.wdFieldDocProperty)
                code = "DOCPROPERTY " + code;
            Field field = new Field(code, Range.Start);
            _document.ReplaceText(Range.Start, Range.End, string.Empty);
            _document.FieldList.Add(field);
            _document.ShowResult(field);
            Range.Start = field.End;
            Range.End = field.End;
            return field;
        }

        /// <summary>Updates the results of the fields in the range; returns 0 when none failed, else the 1-based number of the first that failed.</summary>
        public int Update()
        {
            List<Field> inRange = _document.FieldList.FindAll(f => f.Start >= _range.Start && f.End <= _range.End);
            int failed = 0;
            for (int i = 0; i < inRange.Count; i++)
            {
                if (!_document.ShowResult(inRange[i]) && failed == 0)
                    failed = i + 1;
            }
            return failed;
        }
    }
}
