namespace Infragistics.SyntaxParsing.Samples
{
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows.Forms;
    using Infragistics.SyntaxParsing;
    using System;
    using System.Drawing;
    using System.Text.RegularExpressions;
	using System.Text;

    /// <summary>
    /// Encapsulates event-specific data for the <see cref="ParseTreeTextHighlighter.SwitchContext"/> event.
    /// </summary>
    [Serializable]        
    [System.Runtime.InteropServices.ComVisible(true)]
    public class ContextSwitchEventArgs : EventArgs
    {
        /// <summary>
        /// Gets the previous context node.
        /// </summary>
        public readonly ParseNode PreviousContext;

        /// <summary>
        /// Gets the new context node
        /// </summary>
        public readonly ParseNode NewContext;

        /// <summary>
        /// Initializes a new instance of the <see cref="ContextSwitchEventArgs"/> class.
        /// </summary>
        /// <param name="prevContext">The previous text box context.</param>
        /// <param name="nextContext">The new text box's context.</param>
        public ContextSwitchEventArgs(ParseNode prevContext, ParseNode nextContext)
        {
            this.PreviousContext = prevContext;
            this.NewContext = nextContext;
        }
    }

    /// <summary>
    /// Represents an object that assist in hilighting text elements presented in a <see cref="RichTextBox"/> given a well defined grammar structure.
    /// </summary>
    /// <remarks>
    /// <para class="note">
    /// <b>Note:</b> If you are seeing lag time between starts of typing vs. when the host text editor refreshes its UI as the user types in order to represent the new color for the applicable text, you can overcome this by assigning the <see cref="RichTextBox"/> instance to the <see cref="TextHighlighter"/> via the appropriate constructor.
    /// </para>
    /// </remarks>    
    public class ParseTreeTextHighlighter : TextHighlighter
    {
        #region Events

        #region SwitchContext
        /// <summary>
        /// Occurs when the context window, i.e., the <see cref="ParseNode"/> instance for the most recently changed newly selected text in the <see cref="RichTextBox"/>.
        /// </summary>
        public event ContextSwitchEventHandler SwitchContext;
        #endregion  // SwitchContext

        #region ParseComplete
        /// <summary>
        /// Occurs when the <see cref="ParseTree"/> has been populated with <see cref="ParseNode"/> instances.
        /// </summary>
        public event ParseCompleteHandler ParseComplete;
        #endregion  // ParseComplete
        #endregion  // Events

        #region Properties

        #region AllColors
        /// <summary>
        /// Terminal symbol colours come first, then group colours; this order decides which colour
        /// gets which RTF id.
        /// </summary>
        private IEnumerable<Color> AllColors
        {
            get
            {
                List<Color> list = new List<Color>();

                if (null != this.terminalSymbolColorTable)
                    foreach (Color color in this.terminalSymbolColorTable.Values)
                        list.Add(color);

                if (null != this.symbolGroupColorTable)
                    foreach (Color color in this.symbolGroupColorTable.Values)
                        list.Add(color);

                return list;
            }
        }
        #endregion  // AllColors
        #endregion  // Properties

        #region Private Variables
        private ParseNode currentContext = null;
        private Grammar grammar = null;
        private ParseTree parseTree;
        private Dictionary<TerminalSymbol, Color> terminalSymbolColorTable = null;
        private Dictionary<SymbolGroup, Color> symbolGroupColorTable = null;
        private Dictionary<Color, int> idTable = null;
        #endregion  // Private Variables

        #region Constructor
        /// <summary>
        /// Inits a new instance of the <see cref="ParseTreeTextHighlighter"/> class.
        /// </summary>
        /// <param name="textBox">The <see cref="RichTextBox"/> containing the text to highlight and changed text will be observed via the methodology of this class.</param>
        /// <param name="grammar">The <see cref="Grammar"/> instance that defines the grammar to be used when parsing the text in the text box.</param>
        /// <param name="parseTree">The <see cref="ParseTree"/> instance that resulted from a call to <see cref="Grammar.Parse(string)"/> where the <b>grammar</b> argument was of the <see cref="Grammar"/> type presented to this instance.</param>
        /// <remarks>
        /// <para class="note">
        /// <b>Note:</b> If you are seeing lag time between starts of typing vs. when the host text editor refreshes its UI as the user types in order to represent the new color for the applicable text, you can overcome this by assigning the <see cref="RichTextBox"/> instance to the <see cref="TextHighlighter"/> via the appropriate constructor.
        /// </para>
        /// </remarks>
        public ParseTreeTextHighlighter(RichTextBox textBox, Grammar grammar, ParseTree parseTree)
            : base(textBox)
        {
            this.grammar = grammar;
            this.parseTree = parseTree;
        }
        #endregion  // Constructor

        #region Methods

        #region Public

        #region AssignColorTables
        /// <summary>
        /// Assigns the color tables with from which to assign colors to tokens.
        /// </summary>
        /// <param name="terminalSymbolColorTable">Consists of keys that represent a <see cref="TerminalSymbol"/>, each paired with a value that will be assigned to tokens matching the applicable terminal symbol in the grammar.</param>
        /// <param name="symbolGroupColorTable">Consists of keys that represent a <see cref="SymbolGroup"/>, each paired with a value that will be assigned to tokens matching the applicable symbol group in the grammar.</param>
        /// <remarks>
        /// <para class="body">
        /// General precedence for color assignment is to add to the <b>symbolGroupColorTable</b> entries to represent high level token assignments and then specify <b>terminalSymbolColorTable</b> entries to override any associated <b>symbolGroupColorTable</b> entry.
        /// </para>
        /// </remarks>
        public void AssignColorTables(Dictionary<TerminalSymbol, Color> terminalSymbolColorTable, Dictionary<SymbolGroup, Color> symbolGroupColorTable)
        {
            this.terminalSymbolColorTable = terminalSymbolColorTable;
            this.symbolGroupColorTable = symbolGroupColorTable;

            this.InitializeIDTable(this.AllColors);
        }
        #endregion  // AssignColorTables

        #region GetCurrentContext
        /// <summary>
        /// Gets the <see cref="ParseNode"/> instance that represents the parsed text currently selected in the source <see cref="RichTextBox"/>.
        /// </summary>
        /// <param name="selectionStart">The character cursor position in the <see cref="RichTextBox"/> from which to match the requested context node.</param>
        public ParseNode GetCurrentContext(int selectionStart)
        {
            return this.FindNode(this.parseTree, selectionStart);
        }
        #endregion  // GetCurrentContext
        #endregion  // Public

        #region Internal

        #region InitializeIDTable
        /// <summary>
        /// Gives each distinct colour one id from 1 upward, so a colour used by several symbols
        /// shares one colour-table entry.
        /// </summary>
        private void InitializeIDTable(IEnumerable<Color> colors)
        {
            if (null == this.idTable)
                this.idTable = new Dictionary<Color, int>();
            else
                this.idTable.Clear();

            int id = 1;

            foreach (Color color in colors)
            {
                if (!this.idTable.ContainsKey(color))
                {
                    this.idTable.Add(color, id);
                    id++;
                }
            }
        }
        #endregion  // InitializeIDTable

        #region OnTextBoxSelectionChanged

        internal override void OnTextBoxSelectionChanged(int selectionStart)
        {
            // Nothing is reported while the text box state is locked.
            if (this.stateLocked != IntPtr.Zero)
                return;

            if (null == this.SwitchContext)
                return;

            ParseNode parseNode = this.GetCurrentContext(selectionStart);

            // The first call only records the starting context and raises no event.
            if (null == this.currentContext)
                this.currentContext = parseNode;

            if (null == parseNode)
                return;

            // Contexts are compared by token start position, so moving within the same element
            // raises no event.
            if (parseNode.Token.CharacterPosition != this.currentContext.Token.CharacterPosition)
            {
                this.SwitchContext(this, new ContextSwitchEventArgs(this.currentContext, parseNode));
                this.currentContext = parseNode;
            }
        }

        #endregion  // OnTextBoxSelectionChanged
        #endregion  // Internal

        #region Private

        #region FindNode
        private ParseNode FindNode(ParseTree tree, int startPos)
        {
            ParseNode pNode;

            foreach (ParseNode node in tree.Nodes)
            {
                pNode = this.FindNode(node, startPos);

                if (null != pNode)
                    return pNode;
            }

            return null;
        }

        /// <summary>
        /// Both ends are inclusive, so a cursor just after a token's last character still matches
        /// it. The first child that covers the position is searched further, and the deepest match
        /// is returned.
        /// </summary>
        private ParseNode FindNode(ParseNode node, int startPos)
        {
            if (null == node)
                return null;

            if (node.Token.CharacterPosition <= startPos && node.Token.CharacterPosition + node.Token.Text.Length >= startPos)
            {
                foreach (ParseNode n in node.Nodes)
                {
                    if (n.Token.CharacterPosition <= startPos && n.Token.CharacterPosition + n.Token.Text.Length >= startPos)
                        return this.FindNode(n, startPos);
                }

                return node;
            }

            return null;
        }
        #endregion  // FindNode

        #region HighlightTokens
        private void HighlightTokens(IEnumerable<ParseTreeTokenBase> tokens, StringBuilder sb)
        {
            int idx;
            string text;
            TerminalSymbol terminal;
            Color color = Color.Empty;
            SymbolGroup group;

            foreach (var t in tokens)
            {
                idx = 0;
                text = t.Text;

                terminal = t.TerminalSymbol;

                if (null != terminal)
                {
                    // A case-insensitive match is shown with the terminal's own spelling.
                    if (terminal.Value.Equals(text, StringComparison.InvariantCultureIgnoreCase))
                        text = terminal.Value;

                    color = Color.Empty;
                    group = terminal.Group;

                    // A terminal symbol's own colour overrides the colour of its group.
                    if (null != this.terminalSymbolColorTable)
                        this.terminalSymbolColorTable.TryGetValue(terminal, out color);

                    // Otherwise fall back to the color of the symbol's group.
                    if (color.IsEmpty && null != group && null != this.symbolGroupColorTable)
                        this.symbolGroupColorTable.TryGetValue(group, out color);

                    // Tokens with no colour keep id 0, the RTF default colour.
                    if (!color.IsEmpty)
                        this.idTable.TryGetValue(color, out idx);
                }

                if (idx > 0)
                    sb.Append(String.Format("{{\\cf{0} ", idx));

                this.NoteRun(t.CharacterPosition, text, idx > 0 ? color : Color.Empty);
                text = TextHighlighter.EscapeForRtf(text);

                sb.Append(text);

                if (idx > 0)
                    sb.Append("}");
            }
        }
        #endregion  // HighlightTokens

        #region AddRtfHeader
        /// <summary>
        /// The RTF colour table is built from the id table keys, so the \cf ids written in
        /// HighlightTokens line up with its entries.
        /// </summary>
        protected override void AddRtfHeader(StringBuilder sb)
        {
            string fontName = this.textBox != null ? this.textBox.Font.Name : "Lucida Console";

            IEnumerable<Color> colors = null != this.idTable ? this.idTable.Keys : null;
            string clrTable = TextHighlighter.SerializeColors(colors);
            string rtfHeader = RtfHeaderTemplate.Replace("{0}", fontName);
            rtfHeader = rtfHeader.Replace("{1}", clrTable);

            sb.Insert(0, rtfHeader);
        }
        #endregion  // AddRtfHeader

        #region HighlightTextCore
        /// <summary>
        /// When overridden in a derived class, assigns colors to text in the source <see cref="TextHighlighter.TextBox"/>
        /// </summary>
        protected override void HighlightTextCore()
        {
            // With no parsed nodes the text box is left as it is and ParseComplete is not raised.
            if (null == this.parseTree || null == this.parseTree.Nodes || this.parseTree.Nodes.Count == 0)
                return;

            StringBuilder sb = new StringBuilder();

            // The token text goes in first, and the header is inserted in front of it afterwards.
            this.HighlightTokens(this.parseTree.Tokens, sb);

            this.AddRtfHeader(sb);
            this.AddRtfEnd(sb);

            sb = this.VerifyEncoding(sb);

            this.textBox.Rtf = sb.ToString();

            if (null != this.parseTree && null != this.ParseComplete)
                this.ParseComplete(this, new ParseCompleteEventArgs(this.parseTree));
        }
        #endregion  // HighlightTextCore

        #region Parse
        /// <summary>
        /// When overridden in a derived class, performs the parsing operation against the text in the <see cref="TextHighlighter.TextBox"/>
        /// </summary>
        /// <param name="text">The text to be parsed in the text editor.</param>
        protected override object Parse(string text)
        {
            return this.grammar.Parse(text);
        }
        #endregion  // Parse

        #region AssignParseResult
        /// <summary>
        /// When overridden in a derived class coverts a value to the class's corresponding value type.
        /// </summary>
        /// <param name="value">The object to be converted.</param>
        protected override void AssignParseResult(object value)
        {
            this.parseTree = value as ParseTree;
        }
        #endregion  // AssignParseResult

        #region OnMessagesResumed

        protected override void OnMessagesResumed()
        {
            if (null != this.parseTree && this.parseTree.HasErrors)
            {
                IEnumerable<ErrorToken> errors = this.parseTree.Errors;
                int len;

                foreach (ErrorToken errToken in errors)
                {
                    // A zero-length error still gets one character underlined so that it can be
                    // seen.
                    len = errToken.Text.Length > 0 ? errToken.Text.Length : 1;
                    this.Underline(errToken.CharacterPosition, len, false);
                }
            }
        }

        #endregion // OnMessagesResumed
        #endregion  // Private
        #endregion  // Methods
    }
}
