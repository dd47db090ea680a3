/*
 * Colours EBNF grammar text in a RichTextBox on top of the base highlighter's background parse
 * cycle. On the worker thread, Parse loads the text into the shared GrammarImporter and returns
 * its token list, which AssignParseResult stores. On the UI thread, HighlightTextCore turns each
 * token into an RTF colour group and wraps the body in a header built from the colour scheme and
 * the box's font. It then replaces the box's Rtf. The importer's result from the same parse is
 * kept in lastResult, raised through CompileComplete after each recolouring, and used to underline
 * import errors once window messages resume.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using Infragistics.SyntaxParsing.Importing;

namespace Infragistics.SyntaxParsing.Samples
{
    public class EBNFTextHighlighter : TextHighlighter
    {
        #region Member Variables

        /// <summary>
        /// Never null after construction. It is also the lock object in Parse, so loads from here
        /// and from other holders of the same importer do not overlap.
        /// </summary>
        private GrammarImporter importer = null;
        /// <summary>
        /// Written on the worker thread by Parse and read on the UI thread by HighlightTextCore and
        /// OnMessagesResumed. It is null until the first parse.
        /// </summary>
        private ImportResult lastResult = null;
        /// <summary>
        /// Set by AssignParseResult from whatever Parse returned, and read by HighlightTokens when
        /// the Rtf is rebuilt.
        /// </summary>
        private List<StatementToken> visualTokens = null;
        private EBNFTokenColorScheme colorScheme = null;

        #endregion //Member Variables	

        #region Constructors

        internal EBNFTextHighlighter(RichTextBox textBox, GrammarImporter importer)
            : this(textBox, importer, null)
        {
        }

        /// <summary>
        /// A null scheme is replaced by a default built from the importer. Either way,
        /// InitializeImporter is called, so a scheme passed in is also tied to this importer.
        /// </summary>
        internal EBNFTextHighlighter(RichTextBox textBox, GrammarImporter importer, EBNFTokenColorScheme colorScheme)
            : base(textBox)
        {
            if (importer == null)
                throw new ArgumentNullException("importer");

            this.importer = importer;

            this.colorScheme = (colorScheme != null) ? colorScheme : new EBNFTokenColorScheme(importer);
            this.colorScheme.InitializeImporter(this.importer);
        }

        #endregion //Constructors

        #region Events	

        #region CompileComplete

        /// <summary>
        /// Raised on the UI thread after the new Rtf is in place, and only once some parse has
        /// produced a result.
        /// </summary>
        public event CompileCompleteHandler CompileComplete;

        #endregion //CompileComplete	
        
        #endregion //Events

        #region Properties

        #region ColorScheme

        public EBNFTokenColorScheme ColorScheme
        {
            get { return this.colorScheme; }
        }

        #endregion //ColorScheme	
        
        #endregion //Properties
        		
        #region Methods

        #region Overrides

        /// <summary>
        /// Caret moves are ignored by this highlighter.
        /// </summary>
        internal override void OnTextBoxSelectionChanged(int selectionStart)
        {
        }

        protected override void AssignParseResult(object value)
        {
            this.visualTokens = value as List<StatementToken>;
        }

        /// <summary>
        /// The body is built first and the header is inserted at index 0 afterwards, so the header
        /// can use the colour table as it stands now. VerifyEncoding then escapes non-ASCII
        /// characters unless the encoding is ASCII.
        /// </summary>
        protected override void HighlightTextCore()
        {
            StringBuilder sb = new StringBuilder();

            HighlightTokens(visualTokens, sb);
            AddRtfHeader(sb);
            AddRtfEnd(sb);
            sb = VerifyEncoding(sb);

            // Setting Rtf raises TextChanged, which the base handler ignores while the stateLocked
            // value saved by Lock is nonzero.
            textBox.Rtf = sb.ToString();
            if (this.lastResult != null)
            {
                if (this.CompileComplete != null)
                    this.CompileComplete(this, new CompileCompleteEventArgs(this.lastResult));
            }
        }

        /// <summary>
        /// Runs on the worker thread, locking the importer that the editor also compiles with when
        /// it closes. lastResult is read later on the UI thread.
        /// </summary>
        protected override object Parse(string text)
        {
            lock (this.importer)
            {
                this.lastResult = this.importer.Load(text);
                return importer.Tokens;
            }
        }

        /// <summary>
        /// A token with colour id 2 and text "rule" is written as {\cf2 rule}, while a negative id
        /// writes the text with no group. Referenced terminals and non-terminals are written under
        /// their symbol's Name rather than their token text. NoteRun sees the text before escaping,
        /// so "{" still counts as one character even though it becomes \{.
        /// </summary>
        private void HighlightTokens(List<StatementToken> tokens, StringBuilder sb)
        {
            foreach (var token in tokens)
            {
                int colorId = this.colorScheme.GetColorId(token);
                if (colorId >= 0)
                    sb.Append(String.Format(@"{{\cf{0} ", colorId));
                String text = token.Text;

                TerminalSymbolToken terminalSymbolToken = token as TerminalSymbolToken;
                NonTerminalSymbolToken nonTerminalSymbolToken = terminalSymbolToken == null ? token as NonTerminalSymbolToken : null;

                if (terminalSymbolToken != null && terminalSymbolToken.FromReference)
                    text = terminalSymbolToken.TerminalSymbol.Name;
                else if (nonTerminalSymbolToken != null)
                    text = nonTerminalSymbolToken.NonTerminalSymbol.Name;

                this.NoteRun(token.CharacterPosition, text, this.colorScheme.GetColor(colorId));
                text = TextHighlighter.EscapeForRtf(text);

                sb.Append(text);
                if (colorId >= 0)
                    sb.Append("}");
            }
        }

        /// <summary>
        /// Replace is used rather than String.Format because the template's literal RTF braces
        /// would break format parsing. "Lucida Console" is used only when there is no text box.
        /// </summary>
        protected override void AddRtfHeader(StringBuilder sb)
        {
            String name = (this.textBox != null) ? this.textBox.Font.Name : "Lucida Console";

            String serializedColors = this.colorScheme.SerializedColorTable;
            String header = TextHighlighter.RtfHeaderTemplate.Replace("{0}", name);
            header = header.Replace("{1}", serializedColors);
            sb.Insert(0, header);
        }

        /// <summary>
        /// Runs from Unlock after the event mask is restored but before redrawing resumes. An error
        /// with empty text still gets a one-character underline at its position, and positions at
        /// or past the end of the text are skipped by Underline.
        /// </summary>
        protected override void OnMessagesResumed()
        {
            if (lastResult != null && !lastResult.Success)
            {
                for (int i = 0; i < lastResult.Errors.Count; i++)
                {
                    ImportError error = lastResult.Errors[i];
                    int length = error.Text.Length > 0 ? error.Text.Length : 1;
                    Underline(error.CharacterPosition, length, false);
                }
            }
        }

        #endregion //Overrides	

        #endregion //Methods	
        
    }//eofc
}
