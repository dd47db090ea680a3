/*
 * Builds a shared editor window around a rich text box and wires each menu item's Click to one
 * dispatcher that switches on the item's lowercase name. Text reaches the box through SetText, the
 * Open command or the find dialog. Each TextChanged marks the text modified unless the suspended
 * flag is up, and it resends the text to an open find dialog. Subclasses supply line counting, the
 * grammar, the highlighter and the dialog settings, and they must call InitializeUI once their
 * controls exist so the items get the names the dispatcher expects. The modified flag enables Save
 * and decides whether New, Open, Close or closing the window first asks to save.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace Infragistics.SyntaxParsing.Samples
{
    /// <summary>
    /// The code editor both sample windows are built on: a text box with File, Edit and View
    /// menus, an error list and a status strip. Subclasses supply the grammar, the highlighter and
    /// the file dialogs' settings, and call <see cref="InitializeUI"/> from their constructor.
    /// </summary>
    public abstract class CodeEditorBase : Form
    {
        #region Constants

        /// <summary>
        /// The encoding files are read and written with.
        /// </summary>
        public static readonly Encoding TextEncoding = new UTF8Encoding(false);

        /// <summary>
        /// The Grammars folder beside the exe, which holds the sample grammars.
        /// </summary>
        protected static readonly string PATH_GRAMMAR_DEF = Path.Combine(Path.GetDirectoryName(typeof(CodeEditorBase).Assembly.Location), "Grammars");

        #endregion //Constants

        #region Protected Members

        /// <summary>
        /// Every line and column shown in the status strip and the error list is counted from this
        /// box's Text through GetLineNumber.
        /// </summary>
        protected RichTextBox txtCode;
        protected MenuStrip menuStrip1;
        protected StatusStrip statusStrip1;
        protected ToolStripMenuItem saveToolStripMenuItem;
        protected ToolStripMenuItem closeToolStripMenuItem;
        protected ToolStripMenuItem copyToolStripMenuItem;
        protected ToolStripMenuItem pasteToolStripMenuItem;
        /// <summary>
        /// Built over txtCode in InitializeComponent; a subclass hands it the current error tokens.
        /// </summary>
        protected ErrorTokenToolTip toolTip;

        /// <summary>
        /// The file being edited, or null for new text.
        /// </summary>
        protected string filename = null;

        /// <summary>
        /// While true, text changes are not edits (loading, highlighting).
        /// </summary>
        protected bool suspended = false;

        #endregion //Protected Members

        #region Private Members

        private ToolStripMenuItem fileToolStripMenuItem;
        private ToolStripMenuItem newToolStripMenuItem;
        private ToolStripMenuItem openToolStripMenuItem;
        private ToolStripMenuItem saveAsToolStripMenuItem;
        private ToolStripMenuItem exitToolStripMenuItem;
        private ToolStripMenuItem editToolStripMenuItem;
        private ToolStripMenuItem findToolStripMenuItem;
        private ToolStripMenuItem replaceToolStripMenuItem;
        private ToolStripMenuItem findNextToolStripMenuItem;
        private ToolStripMenuItem viewToolStripMenuItem;
        private ToolStripMenuItem ruleTreeToolStripMenuItem;
        private Splitter splitter1;
        private ListView lvErrors;
        private ToolStripStatusLabel lblStatus;
        private ToolStripStatusLabel lblModified;
        private ToolStripStatusLabel lblTimeElapsed;
        private ToolStripStatusLabel lblPosition;
        /// <summary>
        /// Created on the first Find, Replace or Find Next and kept for the editor's life, so its
        /// handlers are attached only once; it is disposed in OnFormClosed.
        /// </summary>
        private frmFind findForm = null;
        /// <summary>
        /// Changed only through SetModified, which also toggles the Save item and the status label.
        /// </summary>
        private bool modified = false;

        #endregion //Private Members

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="CodeEditorBase"/> class.
        /// </summary>
        protected CodeEditorBase()
        {
            // Runs before the subclass constructor body, so the subclass can add to menuStrip1 and
            // statusStrip1 and then call InitializeUI.
            this.InitializeComponent();
        }

        #endregion //Constructor

        #region InitializeComponent

        /// <summary>
        /// Menu items built here get no Name; the dispatcher only matches them after
        /// RenameMenuItems has run from InitializeUI.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();

            this.txtCode = new RichTextBox();
            this.txtCode.Dock = DockStyle.Fill;
            this.txtCode.Font = new Font(FontFamily.GenericMonospace, 10F);
            this.txtCode.AcceptsTab = true;
            this.txtCode.HideSelection = false;
            this.txtCode.WordWrap = false;
            this.txtCode.DetectUrls = false;
            this.txtCode.TextChanged += new EventHandler(this.txtCode_TextChanged);
            this.txtCode.SelectionChanged += new EventHandler(this.txtCode_SelectionChanged);

            this.lvErrors = new ListView();
            this.lvErrors.Dock = DockStyle.Bottom;
            this.lvErrors.Height = 130;
            this.lvErrors.View = View.Details;
            this.lvErrors.FullRowSelect = true;
            this.lvErrors.MultiSelect = false;
            this.lvErrors.HideSelection = false;
            this.lvErrors.Columns.Add("Line", 50);
            this.lvErrors.Columns.Add("Column", 60);
            this.lvErrors.Columns.Add("Description", 600);
            this.lvErrors.DoubleClick += new EventHandler(this.lvErrors_DoubleClick);

            this.splitter1 = new Splitter();
            this.splitter1.Dock = DockStyle.Bottom;

            this.newToolStripMenuItem = this.CreateMenuItem("&New", Keys.Control | Keys.N);
            this.openToolStripMenuItem = this.CreateMenuItem("&Open...", Keys.Control | Keys.O);
            this.saveToolStripMenuItem = this.CreateMenuItem("&Save", Keys.Control | Keys.S);
            this.saveAsToolStripMenuItem = this.CreateMenuItem("Save &As...", Keys.None);
            this.closeToolStripMenuItem = this.CreateMenuItem("&Close", Keys.None);
            this.exitToolStripMenuItem = this.CreateMenuItem("E&xit", Keys.None);
            this.fileToolStripMenuItem = new ToolStripMenuItem("&File");
            this.fileToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] {
                this.newToolStripMenuItem, this.openToolStripMenuItem, this.saveToolStripMenuItem, this.saveAsToolStripMenuItem,
                this.closeToolStripMenuItem, new ToolStripSeparator(), this.exitToolStripMenuItem });

            this.copyToolStripMenuItem = this.CreateMenuItem("&Copy", Keys.Control | Keys.C);
            this.pasteToolStripMenuItem = this.CreateMenuItem("&Paste", Keys.Control | Keys.V);
            this.findToolStripMenuItem = this.CreateMenuItem("&Find...", Keys.Control | Keys.F);
            this.replaceToolStripMenuItem = this.CreateMenuItem("&Replace...", Keys.Control | Keys.H);
            this.findNextToolStripMenuItem = this.CreateMenuItem("Find &Next", Keys.F3);
            this.editToolStripMenuItem = new ToolStripMenuItem("&Edit");
            this.editToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] {
                this.copyToolStripMenuItem, this.pasteToolStripMenuItem, new ToolStripSeparator(),
                this.findToolStripMenuItem, this.replaceToolStripMenuItem, this.findNextToolStripMenuItem });

            this.ruleTreeToolStripMenuItem = this.CreateMenuItem("&Rule Tree", Keys.None);
            this.viewToolStripMenuItem = new ToolStripMenuItem("&View");
            this.viewToolStripMenuItem.DropDownItems.Add(this.ruleTreeToolStripMenuItem);

            this.menuStrip1 = new MenuStrip();
            this.menuStrip1.Items.AddRange(new ToolStripItem[] { this.fileToolStripMenuItem, this.editToolStripMenuItem, this.viewToolStripMenuItem });

            this.lblStatus = new ToolStripStatusLabel();
            this.lblStatus.Spring = true;
            this.lblStatus.TextAlign = ContentAlignment.MiddleLeft;
            this.lblModified = new ToolStripStatusLabel();
            this.lblTimeElapsed = new ToolStripStatusLabel();
            this.lblPosition = new ToolStripStatusLabel();
            this.statusStrip1 = new StatusStrip();
            this.statusStrip1.Items.AddRange(new ToolStripItem[] { this.lblStatus, this.lblModified, this.lblTimeElapsed, this.lblPosition });

            this.toolTip = new ErrorTokenToolTip(this.txtCode);

            this.ClientSize = new Size(800, 600);
            // Docking runs from the last control added to the first, so the text box fills what is left.
            this.Controls.Add(this.txtCode);
            this.Controls.Add(this.splitter1);
            this.Controls.Add(this.lvErrors);
            this.Controls.Add(this.statusStrip1);
            this.Controls.Add(this.menuStrip1);
            this.MainMenuStrip = this.menuStrip1;
            this.StartPosition = FormStartPosition.CenterScreen;

            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// Every item made here sends its Click to the virtual OnMenuStripMenuItemClick, so a
        /// subclass override sees these items too and can pass unknown names back to the base.
        /// </summary>
        private ToolStripMenuItem CreateMenuItem(string text, Keys shortcutKeys)
        {
            ToolStripMenuItem item = new ToolStripMenuItem(text);
            item.ShortcutKeys = shortcutKeys;
            item.Click += new EventHandler(this.OnMenuStripMenuItemClick);
            return item;
        }

        #endregion //InitializeComponent

        #region Abstract members

        /// <summary>
        /// Gets the 1-based line and column of the end of <paramref name="input"/>.
        /// </summary>
        protected abstract int GetLineNumber(string input, out int column);

        /// <summary>
        /// Gets the line break the text box uses.
        /// </summary>
        protected abstract string NewLine { get; }

        /// <summary>
        /// Gets the grammar the text is parsed with, or null when there is none.
        /// </summary>
        protected abstract Grammar Grammar { get; }

        /// <summary>
        /// Gets the highlighter colouring <see cref="txtCode"/>, or null when there is none.
        /// </summary>
        protected abstract TextHighlighter TextHighlighter { get; }

        protected abstract void InitializeOpenFileDialog(OpenFileDialog dialog);

        protected abstract void InitializeSaveFileDialog(SaveFileDialog dialog);

        #endregion //Abstract members

        #region InitializeUI

        /// <summary>
        /// Sets the start state of the editor: empty new text, nothing to save or close.
        /// </summary>
        protected virtual void InitializeUI()
        {
            this.txtCode.Enabled = true;
            this.closeToolStripMenuItem.Enabled = false;
            this.SetModified(false);
            // A negative value clears the elapsed-time label.
            this.SetTimeElapsed(-1);
            // This must run after every item exists, because items without a Name match no case in
            // the dispatcher.
            this.RenameMenuItems(this.menuStrip1);
        }

        #endregion //InitializeUI

        #region OnMenuStripMenuItemClick

        /// <summary>
        /// Runs the command of a menu item, by the name <see cref="RenameMenuItems"/> gave it.
        /// </summary>
        protected virtual void OnMenuStripMenuItemClick(object sender, EventArgs e)
        {
            // Clicks from anything other than a menu item are ignored.
            ToolStripMenuItem mi = sender as ToolStripMenuItem;
            if (mi == null)
                return;

            // Names come from the item text, e.g. "&Open..." gives "open" and "Find &Next" gives
            // "findnext", so changing an item's text also changes the case it needs.
            switch (mi.Name)
            {
                case "new":
                    // New goes ahead only if ConfirmDiscardChanges agrees; Cancel, or a cancelled
                    // save, leaves the text as it is.
                    if (this.ConfirmDiscardChanges())
                        this.ClearText(true);
                    break;

                case "open":
                    if (this.ConfirmDiscardChanges())
                        this.OpenFile();
                    break;

                case "save":
                    // For new text filename is null, so SaveFile falls through to the Save As
                    // dialog.
                    this.SaveFile(this.filename);
                    break;

                case "saveas":
                    this.SaveFile(null);
                    break;

                case "close":
                    // Close clears the text and disables both the box and the Close item until New
                    // or Open.
                    if (this.ConfirmDiscardChanges())
                        this.ClearText(false);
                    break;

                case "exit":
                    this.Close();
                    break;

                case "copy":
                    this.txtCode.Copy();
                    break;

                case "paste":
                    // Plain text: the highlighter does the colouring.
                    this.txtCode.Paste(DataFormats.GetFormat(DataFormats.UnicodeText));
                    break;

                case "find":
                case "replace":
                    // Both commands open the same dialog, and the flag tells it that Replace was
                    // chosen.
                    this.ShowFindForm(mi.Name == "replace");
                    break;

                case "findnext":
                    // Pressing F3 before any search opens the dialog, seeded the same way as Find.
                    if (this.findForm == null)
                        this.ShowFindForm(false);
                    else
                        this.findForm.FindNext();
                    break;

                case "ruletree":
                    // Grammar is null while no grammar is loaded, and then the command does
                    // nothing.
                    if (this.Grammar != null)
                    {
                        // The using block disposes the window once ShowMe returns.
                        using (frmRuleTree frm = new frmRuleTree())
                            frm.ShowMe(this, this.Grammar);
                    }
                    break;
            }
        }

        #endregion //OnMenuStripMenuItemClick

        #region Files

        /// <summary>
        /// Empties the text box and forgets the file. New text stays editable; a closed one does not.
        /// </summary>
        private void ClearText(bool editable)
        {
            // Going through SetText keeps the clearing from counting as an edit.
            this.SetText(string.Empty);
            this.filename = null;
            this.txtCode.Enabled = editable;
            this.closeToolStripMenuItem.Enabled = editable;
            // Null empties the error list and the status text.
            this.LogResults(null);
            // Earlier edits may have left modified set; this clears it and disables Save.
            this.SetModified(false);
        }

        private void OpenFile()
        {
            using (OpenFileDialog dialog = new OpenFileDialog())
            {
                this.InitializeOpenFileDialog(dialog);
                // Cancelling keeps the current text and filename.
                if (dialog.ShowDialog(this) != DialogResult.OK)
                    return;

                string contents = File.ReadAllText(dialog.FileName, TextEncoding);
                this.SetText(contents);
                this.filename = dialog.FileName;
                this.txtCode.Enabled = true;
                this.closeToolStripMenuItem.Enabled = true;
                // Freshly loaded text counts as unmodified, so Save stays disabled until the first
                // edit.
                this.SetModified(false);
            }
        }

        /// <summary>
        /// Sets the text without counting it as an edit. The highlighter is suspended meanwhile,
        /// so the new text is queued for highlighting at once.
        /// </summary>
        private void SetText(string text)
        {
            // Read once, because a subclass may return null when no grammar is loaded.
            TextHighlighter highlighter = this.TextHighlighter;

            // While this is set, txtCode_TextChanged does not mark the new text as an edit.
            this.suspended = true;
            if (highlighter != null)
                highlighter.Suspend();

            // Assigning Text raises TextChanged right away, while both the flag and the
            // highlighter are still suspended.
            this.txtCode.Text = text;

            if (highlighter != null)
                highlighter.Resume();
            this.suspended = false;
        }

        /// <summary>
        /// Saves the text to <paramref name="file"/>, asking for a name when it is null.
        /// </summary>
        /// <returns>False when the user cancelled.</returns>
        private bool SaveFile(string file)
        {
            // Null or empty means new text or Save As, so the user is asked for a name.
            if (string.IsNullOrEmpty(file))
            {
                using (SaveFileDialog dialog = new SaveFileDialog())
                {
                    this.InitializeSaveFileDialog(dialog);
                    // Returning false here lets ConfirmDiscardChanges abort the action that asked
                    // for the save.
                    if (dialog.ShowDialog(this) != DialogResult.OK)
                        return false;

                    file = dialog.FileName;
                }
            }

            if (File.Exists(file))
                this.OnBeforeOverwrite(file);

            // Written as UTF-8 without a byte order mark, the same encoding OpenFile reads with.
            File.WriteAllText(file, this.txtCode.Text, TextEncoding);

            this.filename = file;
            this.closeToolStripMenuItem.Enabled = true;
            // A successful save clears modified, which disables Save again.
            this.SetModified(false);
            return true;
        }

        /// <summary>
        /// Called before a save overwrites the existing <paramref name="filename"/>.
        /// </summary>
        protected virtual void OnBeforeOverwrite(string filename)
        {
        }

        /// <summary>
        /// Asks whether modified text is to be saved first.
        /// </summary>
        /// <returns>False when the user cancelled (or cancelled the save).</returns>
        private bool ConfirmDiscardChanges()
        {
            // Unmodified text needs no prompt.
            if (!this.modified)
                return true;

            // The prompt names the file, or "the new text" when there is none.
            string name = string.IsNullOrEmpty(this.filename) ? "the new text" : Path.GetFileName(this.filename);
            DialogResult result = MessageBox.Show(this, string.Format("Save the changes to {0}?", name), this.Text, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);

            // Yes saves, and the action goes on only if that save was not cancelled; No discards
            // the changes; Cancel returns false.
            if (result == DialogResult.Yes)
                return this.SaveFile(this.filename);

            return result == DialogResult.No;
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // The base raises FormClosing first, so a close another handler already cancelled does
            // not prompt.
            base.OnFormClosing(e);

            if (!e.Cancel && !this.ConfirmDiscardChanges())
                e.Cancel = true;
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            // The find dialog only hides when closed, so it goes with its editor.
            if (this.findForm != null)
                this.findForm.Dispose();

            base.OnFormClosed(e);
        }

        #endregion //Files

        #region Find and Replace

        private void ShowFindForm(bool replace)
        {
            // Handlers are attached only when the dialog is created, so repeated searches do not
            // attach them twice.
            if (this.findForm == null)
            {
                this.findForm = new frmFind();
                this.findForm.Find += new FindHandler(this.findForm_Find);
                this.findForm.Replace += new ReplaceHandler(this.findForm_Replace);
                this.findForm.ReplaceAll += new ReplaceAllHandler(this.findForm_ReplaceAll);
            }

            int start;
            // Selected text seeds the search; with no selection the word around the caret is used,
            // e.g. a caret inside "foo_bar1" gives "foo_bar1", and between non-word characters it
            // is empty.
            string find = this.txtCode.SelectionLength > 0 ? this.txtCode.SelectedText : this.GetCurrentWord(this.txtCode.SelectionStart, out start);

            this.findForm.ShowMe(this, this.txtCode.Text, find, replace, this.txtCode.SelectionStart);
        }

        private void findForm_Find(object sender, FindEventArgs e)
        {
            if (e.Success)
            {
                // Selects the match and scrolls it into view; the status text is cleared after an
                // earlier miss.
                this.txtCode.Select(e.CharPos, e.Text.Length);
                this.txtCode.ScrollToCaret();
                this.lblStatus.Text = string.Empty;
            }
            else
                this.lblStatus.Text = string.Format("'{0}' was not found.", e.Text);
        }

        private void findForm_Replace(object sender, ReplaceEventArgs e)
        {
            // Selecting the match and assigning SelectedText replaces only those characters; the
            // TextChanged this raises marks the text modified.
            this.txtCode.Select(e.CharPos, e.FindText.Length);
            this.txtCode.SelectedText = e.ReplaceText;
        }

        private void findForm_ReplaceAll(object sender, ReplaceEventArgsBase e)
        {
            // The whole contents are replaced in one assignment; TextChanged then marks the text
            // modified and resends it to the find dialog.
            this.txtCode.Text = this.findForm.ReplaceAllIn(this.txtCode.Text, e.FindText, e.ReplaceText);
        }

        #endregion //Find and Replace

        #region Error list

        /// <summary>
        /// Lists <paramref name="errors"/> with their line and column; null or none empties the list.
        /// </summary>
        protected void LogResults(IEnumerable<IErrorToken> errors)
        {
            string text = this.txtCode.Text;
            int count = 0;

            this.lvErrors.BeginUpdate();
            this.lvErrors.Items.Clear();

            if (errors != null)
            {
                foreach (IErrorToken error in errors)
                {
                    int column;
                    // Positions past the end are clamped to the text length, e.g. an error at 50
                    // in a 20-character text is counted from all 20 characters.
                    int line = this.GetLineNumber(text.Substring(0, Math.Min(error.CharacterPosition, text.Length)), out column);

                    ListViewItem item = new ListViewItem(new string[] { line.ToString(), column.ToString(), error.Description });
                    // The token is kept in Tag so a double-click can jump to it.
                    item.Tag = error;
                    item.ForeColor = Color.Red;
                    this.lvErrors.Items.Add(item);
                    count++;
                }
            }

            this.lvErrors.EndUpdate();

            // The count shows in the status bar, e.g. "3 error(s)"; with none the text is cleared.
            this.lblStatus.Text = (count == 0) ? string.Empty : string.Format("{0} error(s)", count);
        }

        private void lvErrors_DoubleClick(object sender, EventArgs e)
        {
            if (this.lvErrors.SelectedItems.Count == 0)
                return;

            IErrorToken error = this.lvErrors.SelectedItems[0].Tag as IErrorToken;
            // Clamped so a token past the end still selects from a valid position.
            int start = Math.Min(error.CharacterPosition, this.txtCode.TextLength);

            this.txtCode.Focus();
            // The length is clamped to what is left after start, e.g. a 6-character token at 18 in
            // a 20-character text selects 2 characters.
            this.txtCode.Select(start, Math.Min(error.Text.Length, this.txtCode.TextLength - start));
            this.txtCode.ScrollToCaret();
        }

        #endregion //Error list

        #region Status

        /// <summary>
        /// Shows how long the last highlighting took; a negative value clears it.
        /// </summary>
        protected void SetTimeElapsed(double milliseconds)
        {
            // "{0:0}" rounds to whole milliseconds, e.g. 12.6 shows "Highlighted in 13 ms".
            this.lblTimeElapsed.Text = (milliseconds < 0) ? string.Empty : string.Format("Highlighted in {0:0} ms", milliseconds);
        }

        /// <summary>
        /// Sets the modified flag: only modified text can be saved.
        /// </summary>
        protected void SetModified(bool modified)
        {
            this.modified = modified;
            // Save is enabled only while there are changes; Save As stays available.
            this.saveToolStripMenuItem.Enabled = modified;
            this.lblModified.Text = modified ? "Modified" : string.Empty;
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);

            // SelectionChanged was skipped while the form was hidden, so the position label is
            // filled once it is shown.
            this.txtCode_SelectionChanged(this.txtCode, e);
        }

        private void txtCode_TextChanged(object sender, EventArgs e)
        {
            // Loads and highlighting raise suspended, so only typing, pasting and find or replace
            // changes mark the text modified.
            if (!this.suspended)
                this.SetModified(true);

            if (this.findForm != null)
                this.findForm.SetText(this.txtCode.Text, this.txtCode.SelectionStart);
        }

        private void txtCode_SelectionChanged(object sender, EventArgs e)
        {
            // A subclass may not be ready to count lines before it is shown.
            if (!this.Visible)
                return;

            int column;
            // The text before the caret gives the caret's line and column.
            int line = this.GetLineNumber(this.txtCode.Text.Substring(0, this.txtCode.SelectionStart), out column);
            this.lblPosition.Text = string.Format("Line {0}, Column {1}", line, column);
        }

        #endregion //Status

        #region Helpers

        /// <summary>
        /// Names each menu item from its text: "&amp;Save As..." becomes "saveas".
        /// </summary>
        protected void RenameMenuItems(MenuStrip menuStrip)
        {
            this.RenameMenuItems(menuStrip.Items);
        }

        private void RenameMenuItems(ToolStripItemCollection items)
        {
            foreach (ToolStripItem item in items)
            {
                ToolStripMenuItem menuItem = item as ToolStripMenuItem;
                if (menuItem == null)
                    continue;

                // Only letters and digits are kept, lowercased; ampersands, spaces and dots are
                // dropped. Two items with the same letters get the same name and run the same
                // case.
                StringBuilder name = new StringBuilder();
                foreach (char c in menuItem.Text)
                {
                    if (char.IsLetterOrDigit(c))
                        name.Append(char.ToLowerInvariant(c));
                }

                menuItem.Name = name.ToString();
                // Recurses into submenus; separators fail the cast and are skipped.
                this.RenameMenuItems(menuItem.DropDownItems);
            }
        }

        /// <summary>
        /// Gets the whole word (letters, digits, '_') around <paramref name="pos"/>.
        /// </summary>
        /// <param name="start">The word's start, or <paramref name="pos"/> when there is none.</param>
        protected string GetCurrentWord(int pos, out int start)
        {
            string text = this.txtCode.Text;
            // Clamps pos to the range 0 to Length, so a caret at the very end is still valid.
            pos = Math.Max(0, Math.Min(pos, text.Length));

            start = pos;
            // Walks left while the previous character is part of a word.
            while (start > 0 && IsWordChar(text[start - 1]))
                start--;

            int end = pos;
            // Walks right from pos while characters are part of a word.
            while (end < text.Length && IsWordChar(text[end]))
                end++;

            // E.g. "a+bc" with pos 3 gives start 2 and end 4, so "bc"; with no word characters on
            // either side start equals end and the result is empty.
            return text.Substring(start, end - start);
        }

        private static bool IsWordChar(char c)
        {
            return char.IsLetterOrDigit(c) || c == '_';
        }

        #endregion //Helpers
    }
}
