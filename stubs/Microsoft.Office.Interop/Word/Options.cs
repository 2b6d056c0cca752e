// Stand-in for the Word interop assembly (Microsoft.Office.Interop.Word): the proofing options of the
// word processor (kept as set; there is no proofing engine) and the selection a user types into.
namespace Microsoft.Office.Interop.Word
{
    public class Options
    {
        public bool CheckGrammarAsYouType { get; set; } = true;

        public bool CheckGrammarWithSpelling { get; set; } = true;

        public bool ContextualSpeller { get; set; } = true;

        public bool CheckSpellingAsYouType { get; set; } = true;
    }

    /// <summary>The insertion point of a document: typing inserts text there and moves it on.</summary>
    public class Selection
    {
        private readonly Document _document;
        private readonly Range _range;

        internal Selection(Document document)
        {
            _document = document;
            _range = new Range(document, 0, 0);
        }

        public Range Range
        {
            get { return _range; }
        }

        public Fields Fields
        {
            get { return _range.Fields; }
        }

        public void TypeText(string Text)
        {
            _range.Text = Text;
            _range.Start = _range.End;
        }
    }
}
