/*
 * xUnit tests that drive the grammar script editor the way a user reaches it from the main window.
 * Each test instance copies the sample Calculator grammar into its own temporary folder, opens the
 * main window and loads the copy through the Open Grammar menu and its file dialog. Edit opens the
 * editor, waits for the first compile, runs the test's action and then closes the editor,
 * declining to save. Compile, Append, RightClick and Complete wrap the text box, context menu and
 * completion popup. Dispose closes every form still open and deletes the folder, read-only backups
 * included.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Infragistics.SyntaxParsing.Importing;
using Xunit;

namespace Infragistics.SyntaxParsing.Samples.Tests
{
    /// <summary>
    /// Drives the EBNF script editor as the main window opens it, on a copy of the sample grammar.
    /// </summary>
    public sealed class EbnfEditorTests : IDisposable
    {
        /// <summary>
        /// The folder name gets a fresh GUID, and xUnit builds one instance per test, so the saves
        /// and backups of one test never meet those of another.
        /// </summary>
        private readonly string folder = Path.Combine(Path.GetTempPath(), "SyntaxParsingSamples.Tests." + Guid.NewGuid().ToString("N"));
        private readonly string script;
        private readonly frmMain form;
        private readonly Dialog.Watchdog watchdog = new Dialog.Watchdog();

        public EbnfEditorTests()
        {
            Directory.CreateDirectory(this.folder);
            this.script = Path.Combine(this.folder, "Calculator.ebnf");
            // The sample sits in a Grammars folder beside the application assembly. Tests work on
            // the copy, so saving never changes the shipped script.
            File.Copy(Path.Combine(Path.GetDirectoryName(typeof(frmMain).Assembly.Location), "Grammars", "Calculator.ebnf"), this.script);
            this.form = new frmMain();
            this.form.Show();
            Ui.Pump(100);
            // Armed before the click, since opening a grammar shows a file dialog.
            Dialog open = Dialog.When(Dialog.IsFileDialog, Dialog.ChooseFile(this.script));
            Menu(this.form, "opengrammar").PerformClick();
            open.Check();
        }

        public void Dispose()
        {
            // The forms are copied to a list first, because disposing a form removes it from
            // Application.OpenForms while that collection is being enumerated.
            foreach (Form open in Application.OpenForms.Cast<Form>().ToList())
                open.Dispose();
            // The save test leaves a read-only backup, and a recursive Directory.Delete throws on
            // read-only files, so each file is reset to Normal first.
            foreach (string backup in Directory.GetFiles(this.folder))
                File.SetAttributes(backup, FileAttributes.Normal);
            Directory.Delete(this.folder, true);
            // Checked last, so a failure here still leaves the temporary folder deleted.
            this.watchdog.Check();
        }

        // Grammar > Edit Grammar..., act once the script is compiled, then close without saving.
        private void Edit(Action<frmEBNFEditor, RichTextBox> act)
        {
            Dialog dialog = Dialog.When(f => f is frmEBNFEditor, f =>
            {
                frmEBNFEditor editor = (frmEBNFEditor)f;
                try
                {
                    // The test's action starts only once the freshly loaded script reports a valid
                    // grammar.
                    Assert.True(Ui.WaitFor(() => editor.HasValidGrammar), "The script was not compiled.");
                    act(editor, Ui.Find<RichTextBox>(editor));
                }
                finally
                {
                    // This sits in finally, so the editor closes even when act fails. The
                    // message-box handler is armed before Close, so any question about saving is
                    // answered No.
                    Dialog.When(Dialog.IsMessageBox, box => box.DialogResult = DialogResult.No, 2000);
                    f.Close();
                }
            });
            Menu(this.form, "editgrammar").PerformClick();
            dialog.Check();
        }

        private static ToolStripMenuItem Menu(Form owner, string name)
        {
            // Declared as null first so that the lambda can call itself. The search is depth
            // first: for each item it keeps either the item itself or the first match in its
            // drop-down, and it gives null when no item has the name. It searches the owner's main
            // menu, so it serves the editor as well as the main window.
            Func<ToolStripItemCollection, ToolStripMenuItem> find = null;
            find = items => items.OfType<ToolStripMenuItem>().Select(i => i.Name == name ? i : find(i.DropDownItems)).FirstOrDefault(i => i != null);
            return find(owner.MainMenuStrip.Items);
        }

        private static void Compile(frmEBNFEditor editor, Action edit)
        {
            RichTextBox code = Ui.Find<RichTextBox>(editor);
            string compiled = null;
            // Subscribed before the edit, so a compile that finishes at once is not missed. The
            // handler records the text as it stood at CompileComplete, so the condition below
            // holds only after a compile of exactly the current text, not of an earlier version.
            Ui.Field<EBNFTextHighlighter>(editor, "highlighter").CompileComplete += (s, e) => compiled = code.Text;
            edit();
            Assert.True(Ui.WaitFor(() => compiled == code.Text), "The script was not compiled.");
        }

        private static void Append(frmEBNFEditor editor, RichTextBox code, string text)
        {
            Compile(editor, () =>
            {
                // A zero-length selection at TextLength puts the caret at the end, and setting
                // SelectedText then inserts there without replacing anything.
                code.Select(code.TextLength, 0);
                code.SelectedText = text;
            });
        }

        private static MenuItem RightClick(RichTextBox code, int position, string name)
        {
            // OnMouseDown is protected, so it is raised by name. The menu item is read afterwards,
            // so its Enabled state matches the clicked position, which the GoToDefinition and
            // IgnoreCase tests rely on.
            Ui.Raise(code, "OnMouseDown", Mouse(code, position, MouseButtons.Right, 1));
            return code.ContextMenu.MenuItems[name];
        }

        private static MouseEventArgs Mouse(RichTextBox code, int position, MouseButtons button, int clicks)
        {
            // GetPositionFromCharIndex gives the character's top-left corner. Moving 2 right and 4
            // down puts the point inside the glyph, so it maps back to the same index.
            Point point = code.GetPositionFromCharIndex(position);
            return new MouseEventArgs(button, clicks, point.X + 2, point.Y + 4, 0);
        }

        private static void Click(MenuItem item)
        {
            Assert.True(item.Enabled, item.Text + " is disabled.");
            item.PerformClick();
        }

        private static void AssertColor(Color expected, RichTextBox code, int position)
        {
            code.Select(position, 1);
            // ARGB integers are compared because Color equality also weighs whether a colour is
            // named, so Color.Blue would not equal an unnamed colour with the same channels.
            Assert.Equal(expected.ToArgb(), code.SelectionColor.ToArgb());
        }

        // Ctrl+Space (or open) at position; chooses choice and returns the names listed, or null.
        private static string[] Complete(RichTextBox code, int position, string choice, Action open = null)
        {
            code.Select(position, 0);
            (open ?? (() => Ui.Raise(code, "OnKeyDown", new KeyEventArgs(Keys.Control | Keys.Space))))();
            // No visible popup means no list was shown, for example when exactly one name fits and
            // goes in at once. The caller then gets null.
            frmStatementCompletion popup = Application.OpenForms.OfType<frmStatementCompletion>().SingleOrDefault(f => f.Visible);
            if (popup == null)
                return null;
            ListBox list = Ui.Find<ListBox>(popup);
            string[] names = list.Items.Cast<ImageListBox.Item>().Select(i => i.Text).ToArray();
            // A choice that is not in the list gives index -1, which leaves nothing selected
            // before Return.
            list.SelectedIndex = Array.IndexOf(names, choice);
            Ui.Raise(list, "OnKeyDown", new KeyEventArgs(Keys.Return));
            // After Return the popup must be hidden and the text box focused again, so later
            // keystrokes reach the script.
            Assert.False(popup.Visible);
            Assert.True(code.Focused, "The text box did not get the keys back.");
            return names;
        }

        [Fact]
        public void Script_IsColouredByTheScheme_ErrorsAreListedAndTipped_CaretPositionShows()
        {
            this.Edit((editor, code) =>
            {
                string text = code.Text;
                AssertColor(Color.DarkGreen, code, 3);
                AssertColor(Color.Blue, code, text.IndexOf("program =") + 2);
                AssertColor(Color.FromArgb(85, 145, 189), code, text.IndexOf("{ statement") + 4);
                AssertColor(Color.Magenta, code, text.IndexOf("\nprint_keyword") + 3);
                AssertColor(Color.Firebrick, code, text.IndexOf("print_keyword,") + 3);
                AssertColor(Color.Firebrick, code, text.IndexOf("\"print\"") + 2);
                AssertColor(Color.DarkGray, code, text.IndexOf("?IgnoreCase?") + 3);

                code.Select(text.IndexOf("print =") + 2, 0);
                Assert.Contains("Line 5, Column 3", Ui.Find<StatusStrip>(editor).Items.Cast<ToolStripItem>().Select(i => i.Text));

                Append(editor, code, "bad = missing;");
                Assert.False(editor.HasValidGrammar);
                ListViewItem error = Ui.Find<ListView>(editor).Items.Cast<ListViewItem>().Single();
                Assert.Equal(new[] { "15", "7", "'missing' is not declared" }, error.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text));

                Point point = code.GetPositionFromCharIndex(code.Text.IndexOf("missing") + 2);
                Cursor.Position = code.PointToScreen(new Point(point.X + 2, point.Y + 4));
                // The ToolTip's own window is read from its fields, to check the text that is
                // actually shown.
                Control tip = Ui.Field<Control>(Ui.Field<ToolTip>(editor, "toolTip"), "tooltip_window");
                Assert.True(Ui.WaitFor(() => tip.Visible && tip.Text == "'missing' is not declared"), "No tooltip on the error.");
            });
        }

        [Fact]
        public void OneCharacterTokens_ShowTheirSchemeColours_NotThoseOfTheTokensBefore()
        {
            this.Edit((editor, code) =>
            {
                string text = code.Text;
                // Each offset lands on a one-character token: the '=' of "program =", the '|', the
                // ',' after identifier and the ';' after the closing brace.
                AssertColor(Color.Black, code, text.IndexOf("program =") + 8);
                AssertColor(Color.Black, code, text.IndexOf("assignment | print") + 11);
                AssertColor(Color.Black, code, text.IndexOf("identifier, ") + 10);
                AssertColor(Color.Black, code, text.IndexOf("statement };") + 11);
            });
        }

        [Fact]
        public void GoToDefinition_SelectsTheDeclaration_RuleTreeShowsTheNonTerminal()
        {
            string title = null;
            string[] nodes = null;
            this.Edit((editor, code) =>
            {
                int reference = code.Text.IndexOf("expression, \";\"") + 3;
                Click(RightClick(code, reference, "GoToDefinition"));
                Assert.Equal(code.Text.IndexOf("expression ="), code.SelectionStart);
                Assert.Equal("expression", code.SelectedText);

                // On a declaration itself there is nowhere to go.
                Assert.False(RightClick(code, code.SelectionStart + 2, "GoToDefinition").Enabled);

                // Armed before the click that shows the rule tree. The title and node texts are
                // copied out here and asserted only after the editor has closed.
                Dialog tree = Dialog.When(f => f is frmRuleTree, f =>
                {
                    title = f.Text;
                    nodes = Ui.All(Ui.Find<TreeView>(f).Nodes).Select(n => n.Text).ToArray();
                    f.Close();
                });
                Click(RightClick(code, reference, "RuleTree"));
                tree.Check();
            });

            Assert.Equal("Rule tree (expression)", title);
            Assert.Equal(new[] { "expression", "Concatenation", "term" }, nodes.Take(3));
            Assert.Contains("add_operator", nodes);
        }

        [Fact]
        public void IgnoreCaseAndMakeRegularExpression_PutTheSequenceBeforeTheLiteral_ReplacingOneThere()
        {
            this.Edit((editor, code) =>
            {
                Append(editor, code, "minus = \"-\";");
                // Right-clicking 1 character into the literal "-" targets that terminal, and
                // Compile waits for the script that contains the inserted sequence.
                Compile(editor, () => Click(RightClick(code, code.Text.LastIndexOf("\"-\"") + 1, "IgnoreCase")));
                Assert.EndsWith("minus = ?IgnoreCase?\"-\";", code.Text);

                // With ?IgnoreCase? already in front, IgnoreCase is disabled.
                // MakeRegularExpression, taken from the same menu opened on the same literal,
                // replaces the sequence instead of adding a second one.
                Assert.False(RightClick(code, code.Text.LastIndexOf("\"-\"") + 1, "IgnoreCase").Enabled);
                Compile(editor, () => Click(code.ContextMenu.MenuItems["MakeRegularExpression"]));
                Assert.EndsWith("minus = ?RegularExpression?\"-\";", code.Text);
            });
        }

        [Fact]
        public void AddComment_GoesBeforeTheToken_WithItsPlaceholderSelected_CopyAndPasteWork()
        {
            this.Edit((editor, code) =>
            {
                // The click is 2 characters into the first term of the expression rule, and the
                // comment plus a space go in before that token.
                Click(RightClick(code, code.Text.IndexOf("term,") + 2, "AddComment"));
                Assert.Contains("expression = (* <comment> *) term, {", code.Text);
                Assert.Equal("<comment>", code.SelectedText);

                code.Select(code.Text.IndexOf("factor"), "factor".Length);
                Click(RightClick(code, code.SelectionStart + 2, "Copy"));
                Assert.Equal("factor", Clipboard.GetText());
                // Offset 5 of "term };" is the '}', so the paste goes in just before it and the
                // space after term stays, giving "term factor};".
                Click(RightClick(code, code.Text.IndexOf("term };") + 5, "Paste"));
                Assert.Contains("term factor};", code.Text);
            });
        }

        [Fact]
        public void DoubleClick_SelectsTheTokenUnderTheMouse()
        {
            this.Edit((editor, code) =>
            {
                // The first click has put the caret under the mouse.
                code.Select(code.Text.IndexOf("\"[0-9]") + 3, 0);
                // The double click lands 3 characters into the regular-expression literal and
                // selects all of it, quotes included.
                Ui.Raise(code, "OnMouseDoubleClick", Mouse(code, code.SelectionStart, MouseButtons.Left, 2));
                Assert.Equal("\"[0-9]+([.][0-9]+)?\"", code.SelectedText);
            });
        }

        [Fact]
        public void CtrlSpace_ListsTheFittingNames_AndTypingAnOperatorAndSpaceOpensTheList()
        {
            this.Edit((editor, code) =>
            {
                Append(editor, code, "minus = \"-\";\nx = p;");
                // The caret goes right after the p of "x = p;". Choosing print_keyword from the
                // list replaces the p.
                string[] names = Complete(code, code.Text.LastIndexOf("p;") + 1, "print_keyword");
                Assert.Equal(new[] { "print", "print_keyword" }, names);
                Assert.EndsWith("x = print_keyword;", code.Text);

                // On the literal of a terminal: the special sequences.
                names = Complete(code, code.Text.LastIndexOf("\"-\"") + 1, "?IgnoreCase?");
                Assert.Equal(new[] { "?IgnoreCase?", "?RegularExpression?" }, names);
                Assert.Contains("minus = ?IgnoreCase?\"-\";", code.Text);

                // One name fits: it goes in without a list.
                Append(editor, code, "\ny = fa;");
                // The caret is after "fa". Only factor fits, so Complete finds no popup and
                // returns null, yet the name is still completed.
                Assert.Null(Complete(code, code.Text.LastIndexOf("fa;") + 2, null));
                Assert.EndsWith("y = factor;", code.Text);

                // KeyPress comes before the space is in the text.
                Action typeSpace = () =>
                {
                    Ui.Raise(code, "OnKeyPress", new KeyPressEventArgs(' '));
                    code.SelectedText = " ";
                };
                // A new line "z =" is put before the term rule and compiled. Typing a space after
                // "z =" then opens the list, and choosing term gives "z = term".
                Compile(editor, () => code.Text = code.Text.Replace("term =", "z =\nterm ="));
                names = Complete(code, code.Text.IndexOf("z =") + 3, "term", typeSpace);
                Assert.Contains("z = term\nterm =", code.Text);

                // At the end, what was just typed is not compiled yet.
                code.Select(code.TextLength, 0);
                code.SelectedText = "\nw =";
                names = Complete(code, code.TextLength, "factor", typeSpace);
                Assert.True(names != null, "Typing '= ' at the end opened no list.");
                Assert.Contains("expression", names);
                Assert.DoesNotContain("program", names);
                Assert.EndsWith("w = factor", code.Text);
            });
        }

        [Fact]
        public void ToolsOptions_ShowsTheNotation()
        {
            object shown = null, notation = null;
            this.Edit((editor, code) =>
            {
                // The notation is read from the editor's importer before the options window opens,
                // so Assert.Same proves the grid was given that very object.
                notation = Ui.Field<GrammarImporter>(editor, "importer").Notation;
                Dialog options = Dialog.When(f => f is frmOptions, f => { shown = Ui.Find<PropertyGrid>(f).SelectedObject; f.Close(); });
                Menu(editor, "options").PerformClick();
                options.Check();
            });
            Assert.Same(notation, shown);
        }

        [Fact]
        public void FileSave_OverTheScript_LeavesAReadOnlyBackupFirst()
        {
            string original = File.ReadAllText(this.script);
            this.Edit((editor, code) =>
            {
                Append(editor, code, "(* one *)");
                Menu(editor, "save").PerformClick();
                Append(editor, code, "(* two *)");
                Menu(editor, "save").PerformClick();
            });

            // Each backup is named after the script plus a fixed suffix and a counter. The first
            // save copies the untouched script to 1 and the second copies the once-saved text to
            // 2, while the script itself ends with both comments.
            string backup = this.script + "_64fd64fd-d115-4201-935f-7de572b7bf11_";
            Assert.Equal(original, File.ReadAllText(backup + "1"));
            Assert.Equal(original + "(* one *)", File.ReadAllText(backup + "2"));
            Assert.Equal(original + "(* one *)(* two *)", File.ReadAllText(this.script));
            // Only the first backup is checked for the read-only flag. Dispose clears that flag
            // before it deletes the folder.
            Assert.True(File.GetAttributes(backup + "1").HasFlag(FileAttributes.ReadOnly));
        }

        // Puts text into the main window and counts the errors of its parse.
        private int ErrorsIn(string text)
        {
            Ui.Find<RichTextBox>(this.form).Text = text;
            Func<ParseTree> tree = () => Ui.Field<ParseTree>(this.form, "lastParseTree");
            // A parse tree counts as current only when the texts of its tokens, joined, give back
            // the text set above. A tree left over from an earlier text fails this check.
            Assert.True(Ui.WaitFor(() => tree() != null && string.Concat(tree().Tokens.Select(t => t.Text)) == text), "The text was not parsed.");
            return tree().Errors.Count;
        }

        [Fact]
        public void Closing_AfterASuccessfulCompile_MakesTheMainWindowParseWithTheEditedGrammar()
        {
            // A script that does not compile leaves the grammar as it was.
            this.Edit((editor, code) =>
                Compile(editor, () => code.Text = code.Text.Replace("\"print\"", "\"show\"") + "broken ="));
            Assert.Equal(0, this.ErrorsIn("print 1;"));

            this.Edit((editor, code) =>
                Compile(editor, () => code.Text = code.Text.Replace("\"print\"", "\"show\"")));
            // Both checks are needed: show must parse, and print must now fail, which shows the
            // old grammar was replaced and not extended.
            Assert.Equal(0, this.ErrorsIn("show 1;"));
            Assert.NotEqual(0, this.ErrorsIn("print 1;"));
        }

        [Fact]
        public void Closing_RightAfterAnEdit_HandsBackTheGrammarOfTheTextAsItStands()
        {
            // There is no Compile wait here: the editor closes straight after the edit, yet the
            // main window must still use the grammar of the edited text.
            this.Edit((editor, code) => code.Text = code.Text.Replace("\"print\"", "\"show\""));
            Assert.Equal(0, this.ErrorsIn("show 1;"));
        }
    }
}
