/*
 * Adds a Grammar menu and a context label to the shared editor and ties it to a parse-tree
 * highlighter, created the first time a grammar is loaded or edited. A grammar imported from an
 * EBNF script, or accepted from the grammar editor, goes through OnGrammarChanged, which rebuilds
 * the terminal colour table and has the highlighter recolour the text. The highlighter's events
 * then drive the editor: Highlighting raises the suspended flag and starts a stopwatch,
 * HighlightComplete lowers the flag, ParseComplete stores the parse tree and fills the error list,
 * tooltip and timing, and SwitchContext shows the symbol at the caret.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;

using Infragistics.SyntaxParsing.Importing;

namespace Infragistics.SyntaxParsing.Samples
{
    /// <summary>
    /// The program's main window: a code editor that parses its text with a grammar loaded from an
    /// EBNF script, colours the terminals and lists the errors.
    /// </summary>
    public class frmMain : CodeEditorBase
    {
        #region Private Members

        private ToolStripMenuItem grammarToolStripMenuItem;
        private ToolStripMenuItem openGrammarToolStripMenuItem;
        private ToolStripMenuItem editGrammarToolStripMenuItem;
        private ToolStripMenuItem parseTreeToolStripMenuItem;
        private ToolStripStatusLabel lblContext;

        /// <summary>
        /// One grammar object for the window's life; LoadGrammar imports into it in place.
        /// </summary>
        private Grammar grammar = new Grammar();
        private string grammarFilename = null;
        /// <summary>
        /// Stays null until the first grammar; until then the Grammar and TextHighlighter overrides
        /// report null.
        /// </summary>
        private ParseTreeTextHighlighter highlighter = null;
        /// <summary>
        /// The latest tree from ParseComplete; the Parse Tree item stays disabled until one
        /// arrives.
        /// </summary>
        private ParseTree lastParseTree = null;
        /// <summary>
        /// Restarted on each Highlighting event and read in ParseComplete.
        /// </summary>
        private Stopwatch highlightStopwatch = new Stopwatch();

        #endregion //Private Members
        #region Constants

        internal const string APP_NAME = "Syntax Parsing Samples";
        private const string FILE_DIALOG_FILTER = "Text files (*.txt)|*.txt|All files (*.*)|*.*";

        #endregion //Constants
        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="frmMain"/> class.
        /// </summary>
        public frmMain()
        {
            // These extra controls must exist before InitializeUI, which adds them and names every
            // item.
            this.InitializeComponent();
            this.InitializeUI();
        }

        #endregion //Constructor
        #region InitializeComponent

        private void InitializeComponent()
        {
            this.openGrammarToolStripMenuItem = new ToolStripMenuItem("&Open Grammar...", null, this.OnMenuStripMenuItemClick);
            this.editGrammarToolStripMenuItem = new ToolStripMenuItem("&Edit Grammar...", null, this.OnMenuStripMenuItemClick);
            this.parseTreeToolStripMenuItem = new ToolStripMenuItem("&Parse Tree", null, this.OnMenuStripMenuItemClick);

            this.grammarToolStripMenuItem = new ToolStripMenuItem("&Grammar");
            this.grammarToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] {
                this.openGrammarToolStripMenuItem, this.editGrammarToolStripMenuItem, new ToolStripSeparator(), this.parseTreeToolStripMenuItem });

            this.lblContext = new ToolStripStatusLabel();
        }

        #endregion //InitializeComponent

        #region Base class overrides

        #region InitializeUI

        protected override void InitializeUI()
        {
            base.InitializeUI();

            this.Text = APP_NAME;

            this.menuStrip1.Items.Add(this.grammarToolStripMenuItem);
            // Inserted before the last label, the caret position, so the context shows just left
            // of it.
            this.statusStrip1.Items.Insert(this.statusStrip1.Items.Count - 1, this.lblContext);

            this.parseTreeToolStripMenuItem.Enabled = false;

            // Runs again because the base call named the items before the Grammar menu was added;
            // this gives names such as "opengrammar" and "editgrammar".
            this.RenameMenuItems(this.menuStrip1);
        }

        #endregion //InitializeUI

        #region OnMenuStripMenuItemClick

        protected override void OnMenuStripMenuItemClick(object sender, EventArgs e)
        {
            ToolStripMenuItem mi = sender as ToolStripMenuItem;

            // A null sender and every unmatched name go to the base dispatcher.
            switch (mi != null ? mi.Name : null)
            {
                case "opengrammar":
                    using (OpenFileDialog dialog = new OpenFileDialog())
                    {
                        dialog.Filter = frmEBNFEditor.FILE_DIALOG_FILTER;
                        dialog.InitialDirectory = PATH_GRAMMAR_DEF;
                        if (dialog.ShowDialog(this) == DialogResult.OK)
                            this.LoadGrammar(dialog.FileName);
                    }
                    break;

                case "editgrammar":
                    using (frmEBNFEditor frm = new frmEBNFEditor())
                    {
                        // The editor gets the current script file and grammar.
                        frm.ShowMe(this, this.grammarFilename, this.grammar);

                        // Only a grammar the editor reports as valid is taken, named after the
                        // file the editor last used.
                        if (frm.HasValidGrammar)
                        {
                            this.grammarFilename = frm.Filename;
                            this.grammar.Name = Path.GetFileNameWithoutExtension(frm.Filename);
                            this.OnGrammarChanged();
                        }
                    }
                    break;

                case "parsetree":
                    if (this.lastParseTree != null)
                    {
                        using (frmRuleTree frm = new frmRuleTree())
                            frm.ShowMe(this, this.lastParseTree);
                    }
                    break;

                default:
                    base.OnMenuStripMenuItemClick(sender, e);
                    break;
            }
        }

        #endregion //OnMenuStripMenuItemClick

        #region GetLineNumber

        protected override int GetLineNumber(string input, out int column)
        {
            // Counts lines with "\n", the break the NewLine override gives.
            return Infragistics.SyntaxParsing.Grammar.GetLineNumber(input, this.NewLine, out column);
        }

        #endregion //GetLineNumber

        #region NewLine

        protected override string NewLine
        {
            // RichTextBox keeps line breaks as "\n" in Text, so counting on it matches
            // SelectionStart offsets.
            get { return "\n"; }
        }

        #endregion //NewLine

        #region Grammar

        /// <summary>
        /// The grammar the text is parsed with; null until one is opened or edited.
        /// </summary>
        protected override Grammar Grammar
        {
            // Reports the grammar only once the highlighter exists, so the base Rule Tree command
            // does nothing before a grammar has been loaded or edited.
            get { return this.highlighter != null ? this.grammar : null; }
        }

        #endregion //Grammar

        #region TextHighlighter

        protected override TextHighlighter TextHighlighter
        {
            get { return this.highlighter; }
        }

        #endregion //TextHighlighter

        #region InitializeOpenFileDialog

        protected override void InitializeOpenFileDialog(OpenFileDialog dialog)
        {
            dialog.Filter = FILE_DIALOG_FILTER;
            // Cleared so the dialog opens without a name filled in.
            dialog.FileName = string.Empty;
        }

        #endregion //InitializeOpenFileDialog

        #region InitializeSaveFileDialog

        protected override void InitializeSaveFileDialog(SaveFileDialog dialog)
        {
            dialog.Filter = FILE_DIALOG_FILTER;
            dialog.FileName = string.Empty;
        }

        #endregion //InitializeSaveFileDialog

        #endregion //Base class overrides

        #region Grammar

        /// <summary>
        /// Imports the EBNF script in <paramref name="file"/>. A script with errors is still used
        /// as far as it imported, after a warning.
        /// </summary>
        private void LoadGrammar(string file)
        {
            // The grammar is used even when result.Success is false.
            ImportResult result = this.grammar.Import(File.ReadAllText(file, TextEncoding), GrammarDefinitionFormat.Ebnf);

            this.grammar.Name = Path.GetFileNameWithoutExtension(file);
            this.grammarFilename = file;
            this.OnGrammarChanged();

            if (!result.Success)
            {
                StringBuilder sb = new StringBuilder();
                sb.AppendFormat("The grammar {0} has errors:", this.grammar.Name).AppendLine();
                foreach (ImportError error in result.Errors)
                    sb.AppendLine(error.Description);
                sb.Append("Grammar > Edit Grammar... shows them in the script.");

                MessageBox.Show(this, sb.ToString(), APP_NAME, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Recolours the terminals of the (new or changed) grammar and parses the text again.
        /// </summary>
        private void OnGrammarChanged()
        {
            // The highlighter is created once; later grammar changes reuse it with a new colour
            // table.
            if (this.highlighter == null)
            {
                // Starting from a parse of the current text gives the caret a context at once.
                this.highlighter = new ParseTreeTextHighlighter(this.txtCode, this.grammar, this.grammar.Parse(this.txtCode.Text));
                this.highlighter.Highlighting += new EventHandler(this.highlighter_Highlighting);
                this.highlighter.HighlightComplete += new EventHandler(this.highlighter_HighlightComplete);
                this.highlighter.ParseComplete += new ParseCompleteHandler(this.highlighter_ParseComplete);
                this.highlighter.SwitchContext += new ContextSwitchEventHandler(this.highlighter_SwitchContext);
            }

            // The table is rebuilt on each change, since the grammar's terminals may have changed.
            this.highlighter.AssignColorTables(this.CreateColorTable(), null);
            this.highlighter.HighlightText();

            // The title shows the grammar name, e.g. "Syntax Parsing Samples - Json" for
            // Json.ebnf.
            this.Text = string.IsNullOrEmpty(this.grammar.Name) ? APP_NAME : string.Format("{0} - {1}", APP_NAME, this.grammar.Name);
        }

        /// <summary>
        /// Keywords (literals of letters only) are blue, regular expressions teal, other literals
        /// (operators, punctuation) dark red.
        /// </summary>
        private Dictionary<TerminalSymbol, Color> CreateColorTable()
        {
            Dictionary<TerminalSymbol, Color> table = new Dictionary<TerminalSymbol, Color>();

            foreach (TerminalSymbol ts in this.grammar.TerminalSymbols)
            {
                // Checked first, so a regular-expression terminal is teal even when its value is
                // all letters.
                if (ts.Comparison == TerminalSymbolComparison.RegularExpression)
                    table[ts] = Color.Teal;
                else if (IsKeyword(ts.Value))
                    table[ts] = Color.Blue;
                else
                    table[ts] = Color.DarkRed;
            }

            return table;
        }

        private static bool IsKeyword(string value)
        {
            // Null or empty values are not keywords and end up dark red.
            if (string.IsNullOrEmpty(value))
                return false;

            foreach (char c in value)
            {
                // Any non-letter disqualifies, e.g. "while" is a keyword but "<=" and "x1" are
                // not.
                if (!char.IsLetter(c))
                    return false;
            }

            return true;
        }

        #endregion //Grammar

        #region Highlighter events

        private void highlighter_Highlighting(object sender, EventArgs e)
        {
            // Recolouring replaces the text, which is not an edit.
            this.suspended = true;
            this.highlightStopwatch.Reset();
            this.highlightStopwatch.Start();
        }

        private void highlighter_HighlightComplete(object sender, EventArgs e)
        {
            this.suspended = false;
        }

        private void highlighter_ParseComplete(object sender, ParseCompleteEventArgs e)
        {
            // Also lets the Parse Tree item open this tree.
            this.lastParseTree = e.ParseTree;
            this.parseTreeToolStripMenuItem.Enabled = true;

            List<IErrorToken> errors = new List<IErrorToken>();
            // Copied into one list that both the error list and the tooltip use.
            foreach (ErrorToken error in e.ParseTree.Errors)
                errors.Add(error);

            this.LogResults(errors);
            this.toolTip.Enable(errors);
            this.SetTimeElapsed(this.highlightStopwatch.Elapsed.TotalMilliseconds);
        }

        private void highlighter_SwitchContext(object sender, ContextSwitchEventArgs e)
        {
            Symbol symbol = e.NewContext.Symbol;
            // A context without a symbol is shown as "error".
            this.lblContext.Text = string.Format("Context: {0}", symbol != null ? symbol.Name : "error");
        }

        #endregion //Highlighter events
    }
}
