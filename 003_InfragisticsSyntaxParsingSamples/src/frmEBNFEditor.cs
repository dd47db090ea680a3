/*
 * Runs an EBNF grammar script editor on top of CodeEditorBase. ShowMe loads a script into txtCode
 * and attaches an EBNFTextHighlighter that compiles the text through the shared GrammarImporter.
 * The highlighter's events store the newest ImportResult, report its errors and toggle the base
 * suspended flag. The context menu, double-click selection and statement completion find the token
 * at a character position through the importer, so they see the text of the last compile. ShowMe
 * must run before any of these, because it creates importer and highlighter. After the modal
 * dialog closes, ShowMe compiles the final text and can copy the grammar out.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.IO;
using System.Drawing;

using Infragistics.SyntaxParsing.Importing;

namespace Infragistics.SyntaxParsing.Samples
{
    /// <summary>
    /// Nothing here checks importer or highlighter for null before use, so OnActivated, the menu
    /// handlers, the mouse and key handlers and the base-class property overrides depend on the
    /// form being opened through ShowMe.
    /// </summary>
    public class frmEBNFEditor : CodeEditorBase
    {
        #region Private Members

        /// <summary>
        /// Created in InitializeComponent, then added to menuStrip1 and wired up in InitializeUI.
        /// </summary>
        private ToolStripMenuItem toolsToolStripMenuItem;
        private ToolStripMenuItem optionsToolStripMenuItem;

        /// <summary>
        /// Created on the first ShowMe and kept for later calls. The highlighter is given the same
        /// instance, so every token lookup in this form reads the tables of its compiles. ShowMe
        /// locks on it for its final compile.
        /// </summary>
        private GrammarImporter importer = null;
        /// <summary>
        /// Read only by OnActivated; while it is true, each activation of the form asks the
        /// highlighter to highlight the text again.
        /// </summary>
        private bool updatePending = true;
        /// <summary>
        /// Set by each CompileComplete and by the final Load in ShowMe. It stays null until the
        /// first compile, which makes HasValidGrammar false.
        /// </summary>
        private ImportResult lastResult = null;
        /// <summary>
        /// A new instance is built on every ShowMe call, subscribed to CompileComplete,
        /// Highlighting and HighlightComplete.
        /// </summary>
        private EBNFTextHighlighter highlighter = null;
        /// <summary>
        /// Created on first use by CreateStatementCompletionForm and reused after that, so its
        /// Closed handler is attached only once.
        /// </summary>
        private frmStatementCompletion statementCompletionForm = null;
        /// <summary>
        /// Built once from the importer's notation and passed to the completion form on every call.
        /// </summary>
        private List<string> statementCompletionExclusions = null;
        /// <summary>
        /// RightToLeft makes the first match the last non-whitespace character of the input. For
        /// example, on "abc  " the match index is 2, which locates what stands just before a
        /// terminal symbol.
        /// </summary>
        private Regex regexBackToNonWhitespace = new Regex("[^\\s\n\t]", RegexOptions.RightToLeft);
        #endregion //Private Members
        #region Constants

        /// <summary>
        /// Shown as the form's caption.
        /// </summary>
        internal const string APP_NAME = "Contoso EBNF script editor";
        /// <summary>
        /// Placed between the script name and a counter in backup names, e.g. "grammar.ebnf"
        /// becomes "grammar.ebnf_&lt;suffix&gt;_1".
        /// </summary>
        private const string BACKUP_SUFFIX = "64fd64fd-d115-4201-935f-7de572b7bf11";
        /// <summary>
        /// Standard file dialog filter: the display text, a '|', then the semicolon-separated
        /// patterns. Both the open and save dialogs use it.
        /// </summary>
        internal const string FILE_DIALOG_FILTER = "EBNF script files (*.bnf, *.ebnf)|*.bnf;*.ebnf";
        #endregion //Constants
        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="frmEBNFEditor"/> class.
        /// </summary>
        public frmEBNFEditor()
        {
            // InitializeComponent must come first, because InitializeUI adds the Tools menu and
            // hooks the Options click on the items it creates.
            InitializeComponent();
            InitializeUI();
        }

        #endregion //Constructor
        #region InitializeComponent

        /// <summary>
        /// The Name "options" is the key that OnMenuStripMenuItemClick switches on; the caption
        /// alone would not reach that case.
        /// </summary>
        private void InitializeComponent()
        {
            this.toolsToolStripMenuItem = new ToolStripMenuItem("&Tools");

            this.optionsToolStripMenuItem = new ToolStripMenuItem("&Options");
            this.optionsToolStripMenuItem.Name = "options";

            this.toolsToolStripMenuItem.DropDownItems.Add(this.optionsToolStripMenuItem);
        }
        #endregion //InitializeComponent    	

        #region Base class overrides

        #region InitializeUI

        /// <summary>
        /// Base setup runs first, then the editor gets its caption, empty text, Tools menu, event
        /// handlers and a context menu.
        /// </summary>
        protected override void InitializeUI()
        {
            base.InitializeUI();

            this.Text = APP_NAME;

            // Lets the form see key events before the focused control does.
            this.KeyPreview = true;

            // Starts with empty text; SetTextBoxText also clears the modified flag.
            this.SetTextBoxText(string.Empty);

            this.saveToolStripMenuItem.Enabled = false;

            // add new menus
            this.menuStrip1.Items.Add(this.toolsToolStripMenuItem);

            // Routed to the overridden OnMenuStripMenuItemClick, which matches the item's Name.
            this.optionsToolStripMenuItem.Click += new System.EventHandler(this.OnMenuStripMenuItemClick);

            // These handlers use importer lookups, so they rely on ShowMe having created the
            // importer.
            this.txtCode.MouseDown += new MouseEventHandler(this.txtCode_MouseDown);
            this.txtCode.MouseDoubleClick += new MouseEventHandler(this.txtCode_MouseDoubleClick);
            this.txtCode.KeyDown += new KeyEventHandler(this.txtCode_KeyDown);
            this.txtCode.KeyPress += new KeyPressEventHandler(this.txtCode_KeyPress);

            // Each item's Name is the key for the switch in OnCodeEditorMenuItemClicked and for
            // the lookups by name in txtCode_MouseDown. Renaming an item means changing all three
            // places.
            System.Windows.Forms.ContextMenu contextMenu = new ContextMenu();

            System.Windows.Forms.MenuItem menuItem = null;

            menuItem = contextMenu.MenuItems.Add("Copy", new System.EventHandler(this.OnCodeEditorMenuItemClicked));
            // For Copy and Paste the Name equals the caption.
            menuItem.Name = menuItem.Text;

            menuItem = contextMenu.MenuItems.Add("Paste", new System.EventHandler(this.OnCodeEditorMenuItemClicked));
            menuItem.Name = menuItem.Text;

            // A "-" caption makes a separator line.
            menuItem = contextMenu.MenuItems.Add("-");

            menuItem = contextMenu.MenuItems.Add("Go To Definition", new System.EventHandler(this.OnCodeEditorMenuItemClicked));
            menuItem.Name = "GoToDefinition";

            menuItem = contextMenu.MenuItems.Add("-");

            menuItem = contextMenu.MenuItems.Add("Ignore Case", new EventHandler(this.OnCodeEditorMenuItemClicked));
            menuItem.Name = "IgnoreCase";

            menuItem = contextMenu.MenuItems.Add("Make Regular Expression", new EventHandler(this.OnCodeEditorMenuItemClicked));
            menuItem.Name = "MakeRegularExpression";

            menuItem = contextMenu.MenuItems.Add("-");

            menuItem = contextMenu.MenuItems.Add("Rule Tree", new EventHandler(this.OnCodeEditorMenuItemClicked));
            menuItem.Name = "RuleTree";

            menuItem = contextMenu.MenuItems.Add("-");

            menuItem = contextMenu.MenuItems.Add("Add Comment", new EventHandler(this.OnCodeEditorMenuItemClicked));
            menuItem.Name = "AddComment";

            this.txtCode.ContextMenu = contextMenu;

            this.txtCode.Enabled = true;

            this.SetModified(false);

            this.RenameMenuItems(menuStrip1);
        }

        #endregion //InitializeUI

        #region ActiveX

        /// <summary>
        /// Null until the first ShowMe call.
        /// </summary>
        internal GrammarImporter Importer
        {
            get { return this.importer; }
        }

        /// <summary>
        /// True only when a compile has run and succeeded; a null result counts as invalid.
        /// </summary>
        public bool HasValidGrammar
        {
            get { return this.lastResult != null && this.lastResult.Success; }
        }

        /// <summary>
        /// Set by ShowMe when the given file exists.
        /// </summary>
        public string Filename
        {
            get { return this.filename; }
        }

        /// <summary>
        /// Opens the editor without a grammar to fill in. The final compile result is still kept in
        /// lastResult.
        /// </summary>
        public void ShowMe(frmMain mainForm, string filename)
        {
            this.ShowMe(mainForm, filename, null);
        }

        /// <summary>
        /// Loads the file if it exists, shows the editor modally, then compiles whatever text is
        /// left when it closes. The caller's grammar is filled only if that compile succeeds.
        /// </summary>
        public void ShowMe(frmMain mainForm, string filename, Grammar grammar)
        {
            // Reused on later calls, so importer state carries over from one session to the next.
            if (this.importer == null)
                this.importer = new GrammarImporter();

            // Built on txtCode and the shared importer, so its background compiles fill the token
            // tables that this form's lookups read.
            this.highlighter = new EBNFTextHighlighter(this.txtCode, this.importer);
            this.highlighter.CompileComplete += highlighter_CompileComplete;
            this.highlighter.Highlighting += highlighter_Highlighting;
            this.highlighter.HighlightComplete += highlighter_HighlightComplete;

            // If the file is missing, the text box keeps its current content and filename stays
            // unchanged.
            if (File.Exists(filename))
            {
                // A wait cursor is shown only while the file is read and placed in the text box.
                Cursor.Current = Cursors.WaitCursor;

                this.filename = filename;
                // Read with the base class's TextEncoding.
                string contents = File.ReadAllText(this.filename, TextEncoding);

                SetTextBoxText(contents);

                this.txtCode.Enabled = true;
                this.closeToolStripMenuItem.Enabled = true;

                this.SetModified(false);

                Cursor.Current = Cursors.Default;
            }

            // Blocks until the user closes the form; everything after this runs on close.
            this.ShowDialog(mainForm);

            // The last background compile may be of older text, so the text as it stands is
            // compiled; the lock keeps the highlighter's worker thread off the importer meanwhile.
            lock (this.importer)
            {
                this.lastResult = this.importer.Load(this.txtCode.Text);

                // A failed compile leaves the caller's grammar untouched.
                if (grammar != null && this.HasValidGrammar)
                    grammar.InitializeFrom(this.importer.Grammar);
            }
        }
        #endregion //ActiveX	

        #region OnActivated

        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);

            // Needs highlighter, which ShowMe creates before ShowDialog raises the first
            // activation.
            if (this.updatePending)
                this.highlighter.HighlightText();
        }
        #endregion //OnActivated	

        private void highlighter_CompileComplete(object sender, CompileCompleteEventArgs e)
        {
            // The stored result backs HasValidGrammar.
            this.lastResult = e.Result;

            // Copied into a list of IErrorToken, which is what LogResults and the tooltip receive.
            IEnumerable<IErrorToken> errors = GetErrors(e.Result);

            this.LogResults(errors);

            this.toolTip.Enable(errors);

            this.SetTimeElapsed(-1);
        }

        /// <summary>
        /// suspended is set for the span of a highlight pass and cleared by HighlightComplete, so
        /// the two events must come in pairs.
        /// </summary>
        private void highlighter_Highlighting(object sender, EventArgs e)
        {
            this.suspended = true;
        }

        private void highlighter_HighlightComplete(object sender, EventArgs e)
        {
            this.suspended = false;
        }

        protected override void OnMenuStripMenuItemClick(object sender, EventArgs e)
        {
            // The sender must be a ToolStripMenuItem; its Name picks the action.
            ToolStripMenuItem mi = sender as ToolStripMenuItem;

            string name = mi.Name;

            switch (name)
            {
                case "options":
                    frmOptions frm = new frmOptions();
                    // The options form is given the shared importer.
                    frm.ShowMe(this, this.importer);
                    break;

                default:
                    // Everything else, including the copy and paste that the context menu
                    // forwards, goes to the base handler.
                    base.OnMenuStripMenuItemClick(sender, e);
                    break;
            }
        }

        #endregion //Base class overrides

        #region FileBackup
        /// <summary>
        /// Backs up the file at filename; nothing happens if there is no such file.
        /// </summary>
        protected override void OnBeforeOverwrite(string filename)
        {
            this.BackupScript(filename);
        }

        /// <summary>
        /// Looks for the first free numbered backup name and copies the script there as a read-only
        /// file. Example: if "_1" and "_2" already exist, i goes 1, 2, 3 and the copy is written as
        /// "_3". Older backups are never overwritten.
        /// </summary>
        private void BackupScript(string filename)
        {
            // A new, never-saved script has no path, and a missing file has nothing to back up.
            if (string.IsNullOrEmpty(filename) || !File.Exists(filename))
                return;

            bool exists = true;
            int i = 0;
            string backupFile = null;

            // exists starts as true, so the body runs at least once and backupFile gets a name.
            while (exists)
            {
                i++;

                backupFile = string.Format("{0}_{1}_{2}", filename, BACKUP_SUFFIX, i);

                exists = File.Exists(backupFile);
            }

            if (!string.IsNullOrEmpty(backupFile))
            {
                // Copy without overwrite; the loop above has picked a name that is not taken.
                File.Copy(filename, backupFile);

                FileAttributes attr = File.GetAttributes(backupFile);

                // The OR keeps the attributes the copy already has.
                attr = attr | FileAttributes.ReadOnly;

                File.SetAttributes(backupFile, attr);
            }
        }
        #endregion //FileBackup    	

        #region SetTextBoxText

        /// <summary>
        /// The modified flag is cleared after the text is replaced, so text loaded by code is not
        /// counted as an edit.
        /// </summary>
        private void SetTextBoxText(string value)
        {
            this.txtCode.Text = value;

            this.SetModified(false);
        }
        #endregion //SetTextBoxText	

        #region OnCodeEditorMenuItemClicked

        /// <summary>
        /// Each item's Tag was set by txtCode_MouseDown for the position that was right-clicked, so
        /// these cases act on that token.
        /// </summary>
        private void OnCodeEditorMenuItemClicked(object sender, EventArgs e)
        {
            MenuItem menuItem = sender as MenuItem;

            switch (menuItem.Name)
            {
                case "Copy":
                    // Passes the matching main-menu item to the override, whose default case hands
                    // it to the base handler that the main menu also uses.
                    this.OnMenuStripMenuItemClick(this.copyToolStripMenuItem, EventArgs.Empty);
                    break;

                case "Paste":
                    this.OnMenuStripMenuItemClick(this.pasteToolStripMenuItem, EventArgs.Empty);
                    break;

                case "GoToDefinition":
                    {
                        // The Tag holds the symbol token under the caret, or null if there is
                        // none, in which case nothing happens.
                        SymbolToken symToken = menuItem.Tag as SymbolToken;
                        if (symToken != null)
                        {
                            // Selecting the declaration's whole span moves the caret to it. If no
                            // declaration is found, the selection does not change.
                            SymbolToken startToken = this.importer.FindSymbolDeclaration(symToken.Symbol);
                            if (startToken != null)
                            {
                                this.txtCode.SelectionStart = startToken.CharacterPosition;
                                this.txtCode.SelectionLength = startToken.Length;
                            }
                        }
                    }
                    break;

                case "RuleTree":
                    // The Tag holds the NonTerminalSymbol of the reference that was clicked.
                    NonTerminalSymbol nts = menuItem.Tag as NonTerminalSymbol;
                    if (nts != null)
                    {
                        var frm = new frmRuleTree();
                        frm.ShowMe(this, nts);
                    }
                    break;

                case "IgnoreCase":
                case "MakeRegularExpression":
                    {
                        // Puts the requested special sequence in front of the terminal. If a
                        // special sequence already sits just before it, with only whitespace
                        // between, that sequence is replaced instead of stacking a second one.
                        TerminalSymbolToken tsToken = menuItem.Tag as TerminalSymbolToken;
                        // Default is a pure insert: a zero-length selection at the start of the
                        // terminal.
                        int startPos = tsToken.CharacterPosition;
                        SpecialSequenceType ssType = (menuItem.Name == "IgnoreCase")
                            ? SpecialSequenceType.IgnoreCase : SpecialSequenceType.RegularExpression;

                        // The importer's notation decides how the sequence is spelled.
                        string specialSequenceText = SpecialSequence.ToString(this.importer, ssType);

                        int numSpecialSequenceCharsLeft = 0;

                        string preSymbolText = this.txtCode.Text.Substring(0, tsToken.CharacterPosition);
                        // Finds the last non-whitespace character before the terminal, then asks
                        // whether a special sequence covers it.
                        Match match = this.regexBackToNonWhitespace.Match(preSymbolText);
                        if (match.Success)
                        {
                            SpecialSequence specialSequence = this.importer.FindToken(match.Index) as SpecialSequence;
                            if (specialSequence != null)
                            {
                                // Example: a sequence at 10 with 6 characters and the terminal at
                                // 17 gives Select(10, 6), so the old sequence is replaced.
                                startPos = specialSequence.CharacterPosition;
                                numSpecialSequenceCharsLeft = specialSequence.Text.Length;
                            }
                        }

                        // Replacing SelectedText either inserts, for length 0, or overwrites the
                        // old sequence.
                        this.txtCode.Select(startPos, numSpecialSequenceCharsLeft);
                        this.txtCode.SelectedText = specialSequenceText;

                    }
                    break;

                case "AddComment":
                    {
                        // If the caret is inside a token that isn't whitespace, the comment moves
                        // to the token's start so the token is not split, and a space is added
                        // after it.
                        int docPos = this.txtCode.SelectionStart;
                        StatementToken statement = this.importer.FindToken(docPos);
                        string space = string.Empty;
                        if (statement != null && !statement.IsWhitespace)
                        {
                            docPos = statement.CharacterPosition;
                            space = " ";
                        }

                        string commentBlockOpeningSymbol = this.importer.Notation.CommentBlockOpeningSymbol;
                        string commentBlockClosingSymbol = this.importer.Notation.CommentBlockClosingSymbol;

                        string comment = "<comment>";

                        this.txtCode.SelectionStart = docPos;
                        this.txtCode.SelectionLength = 0;
                        // Inserted as opening symbol, space, placeholder, space, closing symbol
                        // and, when needed, the trailing space.
                        this.txtCode.SelectedText = string.Format("{0} {1} {2}{3}", new object[] { commentBlockOpeningSymbol, comment, commentBlockClosingSymbol, space });

                        // Skips the opening symbol and one space to reach the placeholder.
                        // Example: "(*" inserted at 40 puts the placeholder at 43, and its 9
                        // characters are selected so typing replaces them.
                        docPos += commentBlockOpeningSymbol.Length + 1;

                        this.txtCode.SelectionStart = docPos;
                        this.txtCode.SelectionLength = comment.Length;

                    }
                    break;
            }
        }
        #endregion //OnCodeEditorMenuItemClicked

        #region txtCode_MouseDown

        /// <summary>
        /// A right click prepares the context menu: which items are enabled and the token or symbol
        /// each one will act on.
        /// </summary>
        private void txtCode_MouseDown(object sender, MouseEventArgs e)
        {
            RichTextBox rtb = sender as RichTextBox;

            if (e.Button == System.Windows.Forms.MouseButtons.Right)
            {
                // Looked up by the Names set in InitializeUI.
                MenuItem copyMenuItem = rtb.ContextMenu.MenuItems["Copy"];
                MenuItem pasteMenuItem = rtb.ContextMenu.MenuItems["Paste"];
                MenuItem gotoMenuItem = rtb.ContextMenu.MenuItems["GoToDefinition"];
                MenuItem ruleTreeMenuItem = rtb.ContextMenu.MenuItems["RuleTree"];
                MenuItem ignoreCaseMenuItem = rtb.ContextMenu.MenuItems["IgnoreCase"];
                MenuItem regexMenuItem = rtb.ContextMenu.MenuItems["MakeRegularExpression"];
                MenuItem commentMenuItem = rtb.ContextMenu.MenuItems["AddComment"];

                // Reset on every right click; only the token checks below turn the two conversions
                // back on.
                commentMenuItem.Enabled = true;
                ignoreCaseMenuItem.Enabled = false;
                regexMenuItem.Enabled = false;

                int selStart = rtb.SelectionStart;
                int selLength = rtb.SelectionLength;

                int mouseCharPos = rtb.GetCharIndexFromPosition(e.Location);
                // The range is inclusive at both ends. With selStart 5 and length 3, clicks at
                // indices 5 through 8 keep the selection.
                bool mouseInSelection = mouseCharPos >= selStart && mouseCharPos <= selStart + selLength;
                if (!mouseInSelection)
                {
                    // Otherwise the caret moves to the clicked character, so the lookups below
                    // examine what was clicked.
                    rtb.SelectionStart = mouseCharPos;
                    rtb.SelectionLength = 0;
                }

                selStart = rtb.SelectionStart;
                selLength = rtb.SelectionLength;

                copyMenuItem.Enabled = selLength > 0;
                // Paste is offered only when the clipboard holds text.
                pasteMenuItem.Enabled = !string.IsNullOrEmpty(Clipboard.GetText());

                // get the symbol under the caret
                SymbolToken symToken = this.importer.FindToken(rtb.SelectionStart) as SymbolToken;

                NonTerminalSymbolToken ntsToken = null;
                bool enableGotoMenuItem = false;

                if (symToken != null)
                {
                    NonTerminalSymbolDeclaration decl = symToken as NonTerminalSymbolDeclaration;
                    ntsToken = symToken as NonTerminalSymbolToken;
                    TerminalSymbolToken tsToken = symToken as TerminalSymbolToken;

                    // A declaration has nowhere to go. Non-terminal references can jump, and so
                    // can terminal tokens that come from a reference.
                    if (decl != null)
                        enableGotoMenuItem = false;
                    else if (ntsToken != null)
                        enableGotoMenuItem = true;
                    else if (tsToken != null && tsToken.FromReference)
                        enableGotoMenuItem = true;

                    // no nested special sequences
                    if (tsToken != null && !tsToken.FromReference)
                    {
                        // Only a conversion to another form is offered. Case-sensitive terminals
                        // get both choices, case-insensitive ones only the regex, regex ones only
                        // ignore case.
                        TerminalSymbol ts = tsToken.TerminalSymbol;

                        switch (ts.Comparison)
                        {
                            case TerminalSymbolComparison.CaseSensitive:
                                {
                                    ignoreCaseMenuItem.Enabled = true;
                                    regexMenuItem.Enabled = true;
                                    ignoreCaseMenuItem.Tag = tsToken;
                                    regexMenuItem.Tag = tsToken;
                                }
                                break;

                            case TerminalSymbolComparison.CaseInsensitive:
                                {
                                    regexMenuItem.Enabled = true;
                                    regexMenuItem.Tag = tsToken;
                                }
                                break;

                            case TerminalSymbolComparison.RegularExpression:
                                {
                                    ignoreCaseMenuItem.Enabled = true;
                                    ignoreCaseMenuItem.Tag = tsToken;
                                }
                                break;
                        }
                    }
                }

                // The Tag is set even when the item is disabled; it may be null.
                gotoMenuItem.Enabled = enableGotoMenuItem;
                gotoMenuItem.Tag = symToken;

                ntsToken = symToken as NonTerminalSymbolToken;
                // The rule tree is offered only when a NonTerminalSymbolToken is under the caret.
                ruleTreeMenuItem.Enabled = (ntsToken != null);
                ruleTreeMenuItem.Tag = (ntsToken != null) ? ntsToken.NonTerminalSymbol : null;
            }
        }
        #endregion //txtCode_MouseDown

        #region txtCode_MouseDoubleClick

        /// <summary>
        /// Selects the whole token at the caret. Without a token it selects the word that
        /// GetCurrentWord returns. The -1 sentinels leave any part that wasn't found unchanged.
        /// </summary>
        private void txtCode_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            RichTextBox rtb = sender as RichTextBox;

            int start = -1;
            int length = -1;

            var token = this.importer.FindToken(rtb.SelectionStart);
            if (token != null)
            {
                start = token.CharacterPosition;
                length = token.Length;
            }
            else
            {
                string currentWord = this.GetCurrentWord(rtb.SelectionStart, out start);
                if (!string.IsNullOrEmpty(currentWord))
                    length = currentWord.Length;
            }

            if (start >= 0)
                rtb.SelectionStart = start;

            if (length >= 0)
                rtb.SelectionLength = length;
        }
        #endregion //txtCode_MouseDoubleClick

        #region txtCode_KeyDown
        private void txtCode_KeyDown(object sender, KeyEventArgs e)
        {
            RichTextBox rtb = sender as RichTextBox;

            // Ctrl+Space opens completion on request; marking the key as handled and suppressed
            // keeps the space out of the text.
            if (e.Control && e.KeyCode == Keys.Space)
            {
                // do statement completion
                e.Handled = true;
                e.SuppressKeyPress = true;

                this.HandleStatementCompletion(rtb.SelectionStart, false);
            }
        }
        #endregion //txtCode_KeyDown	

        #region txtCode_KeyPress

        private void txtCode_KeyPress(object sender, KeyPressEventArgs e)
        {
            RichTextBox rtb = sender as RichTextBox;

            char keyChar = e.KeyChar;

            bool isSpace = keyChar == ' ';

            int selStart = rtb.SelectionStart;

            // Example: typing a space right after an operator symbol passes selStart + 1, the
            // position after the new space, which HandleStatementCompletion treats as an automatic
            // request.
            if (isSpace)
            {
                // KeyPress runs before the space is inserted. That is why selStart - 1 is the
                // character typed just before the space, and why completion opens at selStart + 1,
                // after the space.
                if (selStart > 0 && this.IsOperator(rtb.Text[selStart - 1].ToString()))
                    this.HandleStatementCompletion(selStart + 1, true);
            }
        }
        #endregion //txtCode_KeyPress	

        #region GetErrors

        /// <summary>
        /// Copies each ImportError into a list typed as IErrorToken, sized up front from the error
        /// count.
        /// </summary>
        private IEnumerable<IErrorToken> GetErrors(ImportResult result)
        {
            List<IErrorToken> errors = new List<IErrorToken>(result.Errors.Count);
            foreach (ImportError error in result.Errors)
            {
                errors.Add(error);
            }

            return errors;
        }

        #endregion //GetErrors

        #region GetLineNumber

        protected override int GetLineNumber(string input, out int column)
        {
            // Uses the importer's NewLine, so line and column match the text as it was compiled.
            return Infragistics.SyntaxParsing.Grammar.GetLineNumber(input, this.importer.NewLine, out column);
        }
        #endregion //GetLineNumber	

        #region NewLine

        /// <summary>
        /// Like Grammar and TextHighlighter below, this forwards state that exists only after
        /// ShowMe.
        /// </summary>
        protected override string NewLine
        {
            get { return this.importer.NewLine; }
        }
        #endregion //NewLine

        #region Grammar

        protected override Grammar Grammar
        {
            get { return this.importer.Grammar; }
        }
        #endregion //Grammar

        #region TextHighlighter

        protected override TextHighlighter TextHighlighter
        {
            get { return this.highlighter; }
        }
        #endregion //TextHighlighter

        #region InitializeOpenFileDialog

        /// <summary>
        /// Open and save dialogs share the filter and start folder, and the file name is cleared
        /// each time.
        /// </summary>
        protected override void InitializeOpenFileDialog(OpenFileDialog dialog)
        {
            dialog.Filter = FILE_DIALOG_FILTER;
            dialog.FileName = string.Empty;
            dialog.InitialDirectory = PATH_GRAMMAR_DEF;
        }
        #endregion //InitializeOpenFileDialog	

        #region InitializeSaveFileDialog

        protected override void InitializeSaveFileDialog(SaveFileDialog dialog)
        {
            dialog.Filter = FILE_DIALOG_FILTER;
            dialog.FileName = string.Empty;
            dialog.InitialDirectory = PATH_GRAMMAR_DEF;
        }
        #endregion //InitializeSaveFileDialog

        #region HandleStatementCompletion

        /// <summary>
        /// auto is true when completion is triggered by typing a space after an operator and false
        /// for Ctrl+Space. The token at the position decides whether a list opens and what it
        /// contains. sym receives that token's symbol, which is left out of the list.
        /// </summary>
        private void HandleStatementCompletion(int selStart, bool auto)
        {
            Symbol sym = null;

            // Typing a space passes the position after it, which is not in the text yet, so the
            // token is looked up at the caret. Past the end of the last compiled text there is no
            // token, and the list still opens.
            StatementToken token = this.importer.FindToken(auto ? selStart - 1 : selStart, out sym);

            // Ctrl+Space with no token at the caret does nothing; the automatic case goes on.
            if (token == null && !auto)
                return;

            // No completion inside literal strings, special sequences or comments.
            if (token is LiteralStringToken || token is SpecialSequence || token is CommentBlock)
                return;

            // At or before the assignment token the caret is still on the left side of a
            // statement, where no list is offered.
            if (token is AssignmentToken && selStart <= token.CharacterPosition)
                return;

            // Inside a terminal's own definition, the choice is between special sequences, not
            // symbol names.
            TerminalSymbolToken tsToken = token as TerminalSymbolToken;
            if (tsToken != null && !tsToken.FromReference && sym is TerminalSymbol)
            {
                this.HandleStatementCompletion_TerminalSymbol(tsToken, tsToken.CharacterPosition, auto);
                return;
            }

            // The name being declared gets no list.
            NonTerminalSymbolDeclaration ntsDecl = token as NonTerminalSymbolDeclaration;
            if (ntsDecl != null)
            {
                return;
            }

            // With Ctrl+Space, the word at the caret is taken as the typed prefix, and caretPos
            // moves to its start so that word is what gets replaced. After a space, the prefix is
            // empty and the caret stays where it is.
            bool addMatchingSymbol = !auto;

            Grammar grammar = this.Grammar;

            int caretPos = selStart;
            string currentWord = addMatchingSymbol ? this.GetCurrentWord(selStart, out caretPos) : string.Empty;

            Symbol matchingSymbol = null;

            // If the color scheme leaves a color empty, the default for that kind of symbol is
            // used, so list entries are never shown uncolored.
            Color terminalSymbolColor = this.highlighter.ColorScheme.TerminalSymbolDeclarationForeColor;
            if (terminalSymbolColor.IsEmpty)
                terminalSymbolColor = EBNFTokenColorScheme.DefaultTerminalSymbolDeclarationForeColor;

            Color nonTerminalSymbolColor = this.highlighter.ColorScheme.NonTerminalSymbolDeclarationForeColor;
            if (nonTerminalSymbolColor.IsEmpty)
                nonTerminalSymbolColor = EBNFTokenColorScheme.DefaultNonTerminalSymbolDeclarationForeColor;

            // Sized for every symbol, even though some are skipped below.
            var items = new List<ImageListBox.Item>(grammar.TerminalSymbols.Count + grammar.NonTerminalSymbols.Count);

            foreach (TerminalSymbol ts in grammar.TerminalSymbols)
            {
                // Only terminals given an explicit name appear.
                if (!ts.IsExplicitlyNamed)
                    continue;

                if (addMatchingSymbol && matchingSymbol == null && ts.Name.Equals(currentWord, StringComparison.InvariantCultureIgnoreCase))
                    matchingSymbol = ts;

                items.Add(new ImageListBox.Item(ts.Name, terminalSymbolColor));
            }

            foreach (NonTerminalSymbol nts in grammar.NonTerminalSymbols)
            {
                // The start symbol is never offered.
                if (nts.IsStartSymbol)
                    continue;

                if (sym != null && sym == nts)
                    // we don't want to add a reference to a non terminal symbol in the definition of itself
                continue;

                if (addMatchingSymbol && matchingSymbol == null && nts.Name.Equals(currentWord, StringComparison.InvariantCultureIgnoreCase))
                    matchingSymbol = nts;

                items.Add(new ImageListBox.Item(nts.Name, nonTerminalSymbolColor));
            }

            // caretPos is where a chosen entry will be written.
            this.ShowStatementCompletionForm(caretPos, items, currentWord, auto);
        }

        /// <summary>
        /// Places the list one font height below the character at start and 16 pixels to the left,
        /// in screen coordinates.
        /// </summary>
        private void ShowStatementCompletionForm(int start, List<ImageListBox.Item> items, string currentWord, bool auto)
        {
            this.CreateStatementCompletionForm();

            Point location = this.txtCode.GetPositionFromCharIndex(start);
            location.Y += this.txtCode.Font.Height;
            location.X -= 16;

            location = this.txtCode.PointToScreen(location);

            this.statementCompletionForm.ShowMe(this, items, this.statementCompletionExclusions, currentWord, start, auto, location);
        }

        /// <summary>
        /// Creates the completion form on first use. Its Closed handler is attached only then, so
        /// one choice can't trigger two replacements.
        /// </summary>
        private void CreateStatementCompletionForm()
        {
            if (this.statementCompletionForm == null)
            {
                if (this.statementCompletionExclusions == null)
                    this.statementCompletionExclusions = GetStatementCompletionExclusions(this.importer.Notation);

                this.statementCompletionForm = new frmStatementCompletion();
                this.statementCompletionForm.Closed += new ClosedHandler(this.statementCompletionForm_Closed);
            }
        }


        #endregion //HandleStatementCompletion	

        #region HandleStatementCompletion_TerminalSymbol

        /// <summary>
        /// Offers the two special sequences, ignore case and regular expression, spelled as the
        /// importer's notation defines them and colored like special sequences.
        /// </summary>
        private void HandleStatementCompletion_TerminalSymbol(TerminalSymbolToken tsToken, int selStart, bool auto)
        {
            var items = new List<ImageListBox.Item>();

            Color specialSequenceColor = this.highlighter.ColorScheme.SpecialSequenceSymbolForeColor;
            if (specialSequenceColor.IsEmpty)
                specialSequenceColor = EBNFTokenColorScheme.DefaultSpecialSequenceSymbolForeColor;

            string specialSequence = SpecialSequence.ToString(this.importer, SpecialSequenceType.IgnoreCase);
            items.Add(new ImageListBox.Item(specialSequence, specialSequenceColor));

            specialSequence = SpecialSequence.ToString(this.importer, SpecialSequenceType.RegularExpression);
            items.Add(new ImageListBox.Item(specialSequence, specialSequenceColor));

            // No prefix is passed, so the list starts unfiltered.
            this.ShowStatementCompletionForm(selStart, items, null, auto);
        }
        #endregion //HandleStatementCompletion_TerminalSymbol

        #region statementCompletionForm_Closed

        /// <summary>
        /// Replaces the typed text with the chosen entry. Example: StartPos 20 and CurrentText "ex"
        /// select 20 to 22, which is replaced by e.Text.
        /// </summary>
        private void statementCompletionForm_Closed(object sender, ClosedEventArgs e)
        {
            this.txtCode.Select(e.StartPos, e.CurrentText.Length);
            this.txtCode.SelectedText = e.Text;
        }
        #endregion //statementCompletionForm_Closed	

        #region IsOperator

        /// <summary>
        /// The value must equal one of these notation symbols exactly. Closing blocks and the
        /// end-of-statement symbol are not on the list, so a space after them opens no completion.
        /// </summary>
        private bool IsOperator(string value)
        {
            if (string.IsNullOrEmpty(value))
                return false;

            var notation = this.importer.Notation;

            if (value.Equals(notation.AlternationOperatorSymbol) ||
                value.Equals(notation.ConcatenationOperatorSymbol) ||
                value.Equals(notation.ConjunctionOperatorSymbol) ||
                value.Equals(notation.NegationOperatorSymbol) ||
                value.Equals(notation.RepetitionOperatorSymbol) ||
                value.Equals(notation.GroupingBlockOpeningSymbol) ||
                value.Equals(notation.OptionalBlockOpeningSymbol) ||
                value.Equals(notation.RepetitionBlockOpeningSymbol) ||
                value.Equals(notation.AssignmentSymbol))
                return true;
            else
                return false;
        }
        #endregion //IsOperator	

        #region GetStatementCompletionExclusions

        /// <summary>
        /// Lists every symbol of the notation, operators and delimiters alike. The completion form
        /// receives this list each time it is shown.
        /// </summary>
        private List<string> GetStatementCompletionExclusions(GrammarNotation notation)
        {
            return new List<string>() {
                notation.AlternationOperatorSymbol,
                notation.AssignmentSymbol,
                notation.CommentBlockClosingSymbol,
                notation.CommentBlockOpeningSymbol,
                notation.ConcatenationOperatorSymbol,
                notation.ConjunctionOperatorSymbol,
                notation.EndOfStatementSymbol,
                notation.GroupingBlockClosingSymbol,
                notation.GroupingBlockOpeningSymbol,
                notation.NegationOperatorSymbol,
                notation.OptionalBlockClosingSymbol,
                notation.OptionalBlockOpeningSymbol,
                notation.QuoteSymbol,
                notation.RepetitionBlockClosingSymbol,
                notation.RepetitionBlockOpeningSymbol,
                notation.RepetitionOperatorSymbol,
                notation.SpecialSequenceSymbol
            };
        }
        #endregion //GetStatementCompletionExclusions
    }
}
