/*
 * xUnit tests that create the main window afresh for each test and drive it through its menus,
 * dialogs, text box, error list and status strip. Test parallelization is turned off for the whole
 * assembly, because every test goes through the process-wide Application.OpenForms and clipboard.
 * A modal dialog is handled by arming a Dialog.When handler, clicking the menu item and then
 * checking the handler; ClickInto and OpenGrammar wrap these steps. TypeAndParse counts a parse as
 * finished only when the last parse tree's tokens spell the current text. Each test gets its own
 * temporary folder, which Dispose removes after it has disposed every open form.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Infragistics.SyntaxParsing.Samples.Tests
{
    /// <summary>
    /// Drives the main window as Program starts it, through its menus, dialogs and text box.
    /// </summary>
    public sealed class MainWindowTests : IDisposable
    {
        /// <summary>
        /// The sample grammar beside the application assembly is opened in place. The explicit
        /// saves in these tests all write to files in the temporary folder.
        /// </summary>
        private static readonly string GrammarFile = Path.Combine(Path.GetDirectoryName(typeof(frmMain).Assembly.Location), "Grammars", "Calculator.ebnf");

        private readonly string folder = Path.Combine(Path.GetTempPath(), "SyntaxParsingSamples.Tests." + Guid.NewGuid().ToString("N"));
        private readonly frmMain form;
        private readonly Dialog.Watchdog watchdog = new Dialog.Watchdog();

        public MainWindowTests()
        {
            Directory.CreateDirectory(this.folder);
            this.form = new frmMain();
            this.form.Show();
            Ui.Pump(100);
        }

        public void Dispose()
        {
            // The forms are copied to a list first, because disposing a form removes it from
            // Application.OpenForms during enumeration.
            foreach (Form open in Application.OpenForms.Cast<Form>().ToList())
                open.Dispose();
            Directory.Delete(this.folder, true);
            this.watchdog.Check();
        }

        #region Helpers

        private RichTextBox Code
        {
            // Looked up again on each use rather than cached.
            get { return Ui.Find<RichTextBox>(this.form); }
        }

        private ListViewItem[] Errors
        {
            get { return Ui.Find<ListView>(this.form).Items.Cast<ListViewItem>().ToArray(); }
        }

        private string Status()
        {
            // The panels are joined with " | ", so one substring check covers the whole strip and
            // a failure message shows all of it.
            return string.Join(" | ", Ui.Find<StatusStrip>(this.form).Items.Cast<ToolStripItem>().Select(i => i.Text));
        }

        private void AssertStatus(string expected)
        {
            Assert.True(this.Status().Contains(expected), "Status strip: " + this.Status());
        }

        private ToolStripMenuItem Menu(string name)
        {
            // Single makes a missing or duplicated name fail the test, unlike the first-match
            // search in the editor tests.
            return MenuItems(this.form.MainMenuStrip.Items).Single(i => i.Name == name);
        }

        private static System.Collections.Generic.IEnumerable<ToolStripMenuItem> MenuItems(ToolStripItemCollection items)
        {
            // Depth first and in pre-order: each item is yielded before the items in its
            // drop-down.
            foreach (ToolStripMenuItem item in items.OfType<ToolStripMenuItem>())
            {
                yield return item;
                foreach (ToolStripMenuItem child in MenuItems(item.DropDownItems))
                    yield return child;
            }
        }

        private void Click(string name)
        {
            this.Menu(name).PerformClick();
        }

        /// <summary>
        /// Clicks a menu item that opens a modal dialog, which <paramref name="act"/> then drives.
        /// </summary>
        private void ClickInto(string name, Func<Form, bool> dialog, Action<Form> act)
        {
            // Armed before the click, because PerformClick does not return while the modal dialog
            // is open.
            Dialog driver = Dialog.When(dialog, act);
            this.Click(name);
            driver.Check();
        }

        private void OpenGrammar(string file)
        {
            this.ClickInto("opengrammar", Dialog.IsFileDialog, Dialog.ChooseFile(file));
        }

        /// <summary>
        /// Types over the selection and waits until the new text is parsed and coloured.
        /// </summary>
        private void TypeAndParse(string text)
        {
            this.Code.SelectedText = text;
            Assert.True(Ui.WaitFor(() =>
            {
                // The tree is current only when the texts of its tokens, joined, equal the text
                // box's text exactly, so a tree from before the edit fails the check.
                ParseTree tree = Ui.Field<ParseTree>(this.form, "lastParseTree");
                return tree != null && string.Concat(tree.Tokens.Select(t => t.Text)) == this.Code.Text;
            }), "The text was not parsed.");
        }

        private int ColorAt(int position)
        {
            this.Code.Select(position, 1);
            // ARGB integers avoid Color equality, which also compares whether a colour is named.
            return this.Code.SelectionColor.ToArgb();
        }

        private static Form Modal()
        {
            return Application.OpenForms.Cast<Form>().Last(f => f.Modal && f.Visible);
        }

        #endregion //Helpers

        [Fact]
        public void OpenGrammar_ColoursAcceptedText_ListsAndExplainsRejectedText()
        {
            this.OpenGrammar(GrammarFile);
            Assert.Contains("Calculator", this.form.Text);

            this.TypeAndParse("x = 1 + 2;\nprint x;");
            Assert.Empty(this.Errors);
            Assert.Equal(Color.Blue.ToArgb(), this.ColorAt(this.Code.Text.IndexOf("print") + 1));
            // Offset 0 is the identifier x.
            Assert.Equal(Color.Teal.ToArgb(), this.ColorAt(0));
            Assert.Equal(Color.DarkRed.ToArgb(), this.ColorAt(this.Code.Text.IndexOf('+')));

            this.Code.SelectAll();
            this.TypeAndParse("x = 1 + * 2;\nprint \u00e9;");
            Assert.Equal(2, this.Errors.Length);
            ListViewItem error = this.Errors[0];
            Assert.Equal(new[] { "1", "9" }, new[] { error.SubItems[0].Text, error.SubItems[1].Text });
            string description = error.SubItems[2].Text;
            Assert.Contains("'*'", description);

            // The pointer hovers inside character 8, the stray '*', and the tooltip must carry the
            // first error's description.
            Point point = this.Code.GetPositionFromCharIndex(8);
            Cursor.Position = this.Code.PointToScreen(new Point(point.X + 2, point.Y + 4));
            Control tip = Ui.Field<Control>(Ui.Field<ToolTip>(this.form, "toolTip"), "tooltip_window");
            Assert.True(Ui.WaitFor(() => tip.Visible && tip.Text == description), "No tooltip on the error.");

            error.Selected = true;
            // OnDoubleClick is protected, so it is raised by name. Double-clicking the selected
            // error selects index 8 with length 1.
            Ui.Raise(Ui.Find<ListView>(this.form), "OnDoubleClick", EventArgs.Empty);
            Assert.Equal(new[] { 8, 1 }, new[] { this.Code.SelectionStart, this.Code.SelectionLength });
        }

        [Fact]
        public void MovingTheCaret_ShowsLineColumnAndContext()
        {
            this.OpenGrammar(GrammarFile);
            this.TypeAndParse("x = 1;\nprint x;");

            this.Code.Select(0, 0);
            this.Code.Select(this.Code.Text.IndexOf("print") + 2, 0);
            this.AssertStatus("Line 2, Column 3");
            this.AssertStatus("Context: print_keyword");

            // Index 4 of "x = 1;" is the 1, at column 5, inside a number.
            this.Code.Select(4, 0);
            this.AssertStatus("Line 1, Column 5");
            this.AssertStatus("Context: number");
        }

        [Fact]
        public void ParseTree_ShowsTheTree_AndDoubleClickingATokenShowsItsInfo()
        {
            this.OpenGrammar(GrammarFile);
            this.TypeAndParse("print 7;");

            string[] nodes = null;
            string infoTitle = null;
            object infoObject = null;
            this.ClickInto("parsetree", f => f is frmRuleTree, tree =>
            {
                Assert.Equal("Parse tree (program)", tree.Text);
                TreeView view = Ui.Find<TreeView>(tree);
                nodes = Ui.All(view.Nodes).Select(n => n.Text).ToArray();

                // Armed inside the parse tree handler, because the token window opens from that
                // modal window and ShowMe shows it with ShowDialog.
                Dialog info = Dialog.When(f => f is frmTokenInfo, f =>
                {
                    infoTitle = f.Text;
                    infoObject = Ui.Find<PropertyGrid>(f).SelectedObject;
                    f.Close();
                });
                TreeNode leaf = Ui.All(view.Nodes).First(n => n.Text == "'7'");
                // OnNodeMouseDoubleClick is protected, so it is raised by name. The leaf for 7 is
                // found by its quoted text.
                Ui.Raise(view, "OnNodeMouseDoubleClick", new TreeNodeMouseClickEventArgs(leaf, MouseButtons.Left, 2, 0, 0));
                info.Check();
                tree.Close();
            });

            Assert.Equal("program", nodes[0]);
            Assert.Contains("print", nodes);
            Assert.Contains("'print'", nodes);
            Assert.Equal("Token Info ('7')", infoTitle);
            // In "print 7;" the 7 is at character 6.
            Assert.Equal(6, Assert.IsAssignableFrom<Token>(infoObject).CharacterPosition);
        }

        [Fact]
        public void RuleTree_ShowsTheStartSymbolAndItsRules()
        {
            this.OpenGrammar(GrammarFile);

            string title = null;
            string[] nodes = null;
            this.ClickInto("ruletree", f => f is frmRuleTree, tree =>
            {
                title = tree.Text;
                nodes = Ui.All(Ui.Find<TreeView>(tree).Nodes).Select(n => n.Text).ToArray();
                tree.Close();
            });

            Assert.Equal("Rule tree (Calculator)", title);
            Assert.Equal("StartSymbol ('program')", nodes[0]);
            Assert.Contains("assignment", nodes);
            Assert.Contains("print_keyword ('print')", nodes);
            Assert.Contains("TerminalSymbol ('=')", nodes);
        }

        [Fact]
        public void FindReplaceAndReplaceAll_ActOnTheText_CopyAndPasteToo()
        {
            this.Code.Text = "One two one two";
            this.Code.Select(0, 0);

            this.Click("find");
            frmFind find = Application.OpenForms.OfType<frmFind>().Single();
            Ui.Find<TextBox>(find, t => t.Name == "txtFind").Text = "two";
            Ui.Find<Button>(find, b => b.Name == "cmdFindNext").PerformClick();
            // The first "two" is at index 4 with length 3, and the next one is at 12.
            Assert.Equal(new[] { 4, 3 }, new[] { this.Code.SelectionStart, this.Code.SelectionLength });

            this.Click("findnext");
            Assert.Equal(12, this.Code.SelectionStart);

            this.Code.Select(0, 0);
            this.Click("replace");
            Ui.Find<TextBox>(find, t => t.Name == "txtFind").Text = "two";
            Ui.Find<TextBox>(find, t => t.Name == "txtReplace").Text = "2";
            Ui.Find<Button>(find, b => b.Name == "cmdFindNext").PerformClick();
            // Find Next selects the match first, then Replace swaps only that match and leaves the
            // second two alone.
            Ui.Find<Button>(find, b => b.Name == "cmdReplace").PerformClick();
            Assert.Equal("One 2 one two", this.Code.Text);

            Ui.Find<Button>(find, b => b.Name == "cmdFindNext").PerformClick();
            Assert.Equal("two", this.Code.SelectedText);

            Ui.Find<TextBox>(find, t => t.Name == "txtFind").Text = "one";
            Ui.Find<TextBox>(find, t => t.Name == "txtReplace").Text = "1";
            Ui.Find<Button>(find, b => b.Name == "cmdReplaceAll").PerformClick();
            // Replace All also matches "One", so case is ignored: "One 2 one two" becomes "1 2 1
            // two".
            Assert.Equal("1 2 1 two", this.Code.Text);

            this.Code.Select(2, 1);
            this.Click("copy");
            this.Code.Select(this.Code.TextLength, 0);
            this.Click("paste");
            // Index 2 holds the 2, which is copied and then pasted at the end.
            Assert.Equal("1 2 1 two2", this.Code.Text);

            // Exit asks about the unsaved text. After the answer No, the find window must be gone
            // along with the main window.
            this.ClickInto("exit", Dialog.IsMessageBox, box => box.DialogResult = DialogResult.No);
            Assert.Empty(Application.OpenForms.OfType<frmFind>());
        }

        [Fact]
        public void FindNextAndReplace_AfterAnEdit_ActOnTheTextAsItStands()
        {
            this.Code.Text = "foo = 1;\nprint foo;\nbar = foo + 2;";
            this.Code.Select(0, 0);
            this.Click("replace");
            frmFind find = Application.OpenForms.OfType<frmFind>().Single();
            Ui.Find<TextBox>(find, t => t.Name == "txtReplace").Text = "baz";

            // Typing "zz " at the start moves the first foo from 0 to 3. Finding it at 3 shows
            // that the search reads the text as it is now, not as it was when the dialog opened.
            this.Code.SelectedText = "zz ";
            Ui.Find<Button>(find, b => b.Name == "cmdFindNext").PerformClick();
            Assert.Equal(new[] { 3, 3 }, new[] { this.Code.SelectionStart, this.Code.SelectionLength });
            Ui.Find<Button>(find, b => b.Name == "cmdReplace").PerformClick();
            Assert.Equal("zz baz = 1;\nprint foo;\nbar = foo + 2;", this.Code.Text);
        }

        [Fact]
        public void Find_OfMissingText_SaysSoInTheStatusStrip()
        {
            this.Code.Text = "one two";
            this.Click("find");
            frmFind find = Application.OpenForms.OfType<frmFind>().Single();
            Ui.Find<TextBox>(find, t => t.Name == "txtFind").Text = "three";
            Ui.Find<Button>(find, b => b.Name == "cmdFindNext").PerformClick();

            this.AssertStatus("'three' was not found.");
            // A repeated search for the missing text returns false.
            Assert.False(find.FindNext());
        }

        [Fact]
        public void FileCommands_WorkOnTextFiles()
        {
            string first = Path.Combine(this.folder, "first.txt");
            string second = Path.Combine(this.folder, "second.txt");
            File.WriteAllText(first, "alpha");

            this.ClickInto("open", Dialog.IsFileDialog, Dialog.ChooseFile(first));
            Assert.Equal("alpha", this.Code.Text);
            // Save stays disabled until the opened file has been changed.
            Assert.False(this.Menu("save").Enabled);

            this.Code.Select(this.Code.TextLength, 0);
            this.Code.SelectedText = " beta";
            this.AssertStatus("Modified");
            this.Click("save");
            Assert.Equal("alpha beta", File.ReadAllText(first));
            Assert.DoesNotContain("Modified", this.Status());

            this.ClickInto("saveas", Dialog.IsFileDialog, Dialog.ChooseFile(second));
            Assert.Equal("alpha beta", File.ReadAllText(second));

            this.Click("new");
            Assert.Equal(string.Empty, this.Code.Text);
            Assert.True(this.Code.Enabled);

            this.Code.Text = "gamma";
            // Close, with the answer No, empties the box and disables it, whereas New left it
            // empty but enabled.
            this.ClickInto("close", Dialog.IsMessageBox, box => box.DialogResult = DialogResult.No);
            Assert.Equal(string.Empty, this.Code.Text);
            Assert.False(this.Code.Enabled);

            this.Click("exit");
            // Exit is checked by the window hiding, since there is no return value to check.
            Assert.True(Ui.WaitFor(() => !this.form.Visible, 2000), "Exit left the window open.");
        }

        [Fact]
        public void OpenFile_WithCrLfLineEnds_ShowsEachLineOnce_AndSavesThem()
        {
            string file = Path.Combine(this.folder, "crlf.txt");
            string copy = Path.Combine(this.folder, "copy.txt");
            File.WriteAllText(file, "a = 1;\r\nprint a;\r\nb = ;\r\n");
            this.OpenGrammar(GrammarFile);

            this.ClickInto("open", Dialog.IsFileDialog, Dialog.ChooseFile(file));
            Assert.True(Ui.WaitFor(() => this.Errors.Length == 1), "The error was not listed.");
            ListViewItem error = this.Errors[0];
            Assert.Equal(new[] { "3", "5" }, new[] { error.SubItems[0].Text, error.SubItems[1].Text });
            Assert.Contains("line 3, column 5", error.SubItems[2].Text);

            this.ClickInto("saveas", Dialog.IsFileDialog, Dialog.ChooseFile(copy));
            // ReadAllLines would turn a doubled line end into an empty line, so three lines back
            // means no blank lines were written in between.
            Assert.Equal(new[] { "a = 1;", "print a;", "b = ;" }, File.ReadAllLines(copy));
        }

        [Fact]
        public void Exit_WithUnsavedChanges_AsksFirst()
        {
            this.Code.Text = "unsaved";

            string question = null;
            this.ClickInto("exit", Dialog.IsMessageBox, box =>
            {
                question = Ui.Field<string>(box, "msgbox_text");
                // Cancel aborts the exit, so the window stays open.
                box.DialogResult = DialogResult.Cancel;
            });

            Assert.Equal("Save the changes to the new text?", question);
            Assert.True(this.form.Visible);
        }

        [Fact]
        public void OpenGrammar_WithErrors_WarnsWithTheirDescriptions()
        {
            string broken = Path.Combine(this.folder, "broken.ebnf");
            // The rule refers to statement, which is never declared.
            File.WriteAllText(broken, "program = statement;");

            string warning = null;
            // Armed separately from OpenGrammar, because the warning box appears after the file
            // dialog, still during the same click.
            Dialog box = Dialog.When(Dialog.IsMessageBox, f =>
            {
                warning = Ui.Field<string>(f, "msgbox_text");
                f.DialogResult = DialogResult.OK;
            });
            this.OpenGrammar(broken);
            box.Check();

            Assert.Contains("statement", warning);
        }

        [Fact]
        public void EditGrammar_OpensTheScriptEditorOnTheGrammarFile()
        {
            this.OpenGrammar(GrammarFile);

            string title = null;
            string script = null;
            this.ClickInto("editgrammar", f => f is frmEBNFEditor, editor =>
            {
                title = editor.Text;
                script = Ui.Find<RichTextBox>(editor).Text;
                editor.Close();
            });

            Assert.Equal("Contoso EBNF script editor", title);
            Assert.Equal(File.ReadAllText(GrammarFile), script);
        }
    }
}
