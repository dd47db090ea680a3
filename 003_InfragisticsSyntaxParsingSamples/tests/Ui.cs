/*
 * Test helpers for Windows Forms. Ui pumps the message loop until a condition holds, walks control
 * and tree-node hierarchies depth-first, and reads non-public fields or calls non-public methods
 * through reflection. Dialog starts a Windows Forms timer before the test makes the blocking call
 * that opens a modal dialog. The timer ticks inside that dialog's own message loop, runs an action
 * on the dialog, and stores any exception for Check to report once the call returns. Watchdog
 * cancels any modal form left open for more than about 30 seconds and reports it from its own
 * Check.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace Infragistics.SyntaxParsing.Samples.Tests
{
    /// <summary>
    /// Pumps messages, finds controls and reads what the forms keep to themselves.
    /// </summary>
    internal static class Ui
    {
        /// <summary>
        /// Pumps messages until <paramref name="condition"/> holds or the time runs out.
        /// </summary>
        public static bool WaitFor(Func<bool> condition, int timeoutMs = 15000)
        {
            Stopwatch watch = Stopwatch.StartNew();
            while (true)
            {
                // Messages are processed before each test of the condition, and the condition is
                // tested before the timeout, so a condition that turns true on the last pass still
                // returns true.
                Application.DoEvents();
                if (condition())
                    return true;
                if (watch.ElapsedMilliseconds > timeoutMs)
                    return false;
                // The sleep keeps the loop from spinning, so the timeout is only accurate to about
                // 20 ms plus the cost of one condition call.
                Thread.Sleep(20);
            }
        }

        public static void Pump(int ms)
        {
            // The condition never holds, so this pumps for the whole time and then discards the
            // false result.
            WaitFor(() => false, ms);
        }

        public static IEnumerable<T> All<T>(Control root) where T : Control
        {
            foreach (Control child in root.Controls)
            {
                if (child is T)
                    yield return (T)child;
                // The traversal is pre-order and recurses even below a match, so nested controls
                // of type T follow their ancestor.
                foreach (T grandChild in All<T>(child))
                    yield return grandChild;
            }
        }

        public static T Find<T>(Control root, Func<T, bool> match = null) where T : Control
        {
            // First throws when nothing matches; a null match returns the first T in depth-first
            // order.
            return All<T>(root).First(c => match == null || match(c));
        }

        public static IEnumerable<TreeNode> All(TreeNodeCollection nodes)
        {
            foreach (TreeNode node in nodes)
            {
                yield return node;
                foreach (TreeNode child in All(node.Nodes))
                    yield return child;
            }
        }

        public static T Field<T>(object o, string name)
        {
            // The loop climbs the base types because private fields declared on a base class are
            // not returned for the derived type, and the most derived field with the name wins.
            for (Type type = o.GetType(); type != null; type = type.BaseType)
            {
                FieldInfo field = type.GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
                if (field != null)
                    return (T)field.GetValue(o);
            }
            throw new MissingFieldException(o.GetType().Name, name);
        }

        /// <summary>
        /// Raises an event the way the control does, through its protected On… method.
        /// </summary>
        public static void Raise(Control control, string method, EventArgs e)
        {
            // The method is looked up by its name and a single parameter of e's runtime type.
            control.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { e.GetType() }, null).Invoke(control, new object[] { e });
        }
    }

    /// <summary>
    /// Drives the next modal dialog that matches from a timer, while the test is blocked in the
    /// call that opened it. <see cref="Check"/> rethrows what failed inside.
    /// </summary>
    internal sealed class Dialog
    {
        private Exception error;
        private bool shown;

        private Dialog(Func<Form, bool> match, Action<Form> act, int timeoutMs)
        {
            Stopwatch watch = Stopwatch.StartNew();
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                // LastOrDefault takes the most recently opened matching dialog, which is the
                // topmost one when dialogs are nested.
                Form form = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible && f.Modal && match(f));
                if (form == null && watch.ElapsedMilliseconds < timeoutMs)
                    return;

                // Disposing here runs the action at most once; on timeout with no form, shown
                // stays false and Check fails.
                timer.Dispose();
                if (form == null)
                    return;

                this.shown = true;
                try
                {
                    // The short pump lets the dialog finish showing before the action touches its
                    // controls.
                    Ui.Pump(100);
                    act(form);
                }
                catch (Exception ex)
                {
                    this.error = ex;
                    // Cancelling closes the dialog, so the blocked call returns and the test can
                    // reach Check.
                    form.DialogResult = DialogResult.Cancel;
                }
            };
            timer.Start();
        }

        public static Dialog When(Func<Form, bool> match, Action<Form> act, int timeoutMs = 10000)
        {
            return new Dialog(match, act, timeoutMs);
        }

        public static bool IsFileDialog(Form form)
        {
            return form.GetType().Name == "DialogForm";
        }

        public static bool IsMessageBox(Form form)
        {
            return form.GetType().Name == "MessageBoxForm";
        }

        /// <summary>
        /// Types <paramref name="path"/> as the file name and presses Open or Save.
        /// </summary>
        public static Action<Form> ChooseFile(string path)
        {
            return form =>
            {
                // The exact-type test skips ComboBox subclasses, leaving the plain editable
                // file-name box.
                Ui.Find<ComboBox>(form, c => c.DropDownStyle == ComboBoxStyle.DropDown && c.GetType() == typeof(ComboBox)).Text = path;
                Ui.Find<Button>(form, b => b.Text == "Open" || b.Text == "Save").PerformClick();
                // A failure here is caught by the tick handler, so the dialog is cancelled and the
                // error is raised from Check.
                Assert.True(form.DialogResult == DialogResult.OK, "The file dialog did not take " + path);
            };
        }

        /// <summary>
        /// Cancels a modal dialog nothing drives, so that a test fails instead of hanging.
        /// </summary>
        public sealed class Watchdog
        {
            private readonly System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
            private readonly Stopwatch shownFor = new Stopwatch();
            private string stuck;

            public Watchdog()
            {
                this.timer.Interval = 1000;
                this.timer.Tick += delegate
                {
                    // The stopwatch starts on the first tick that sees a modal form, so with a 1 s
                    // tick a form is cancelled about 31 s after it appears.
                    Form form = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible && f.Modal);
                    if (form == null)
                        this.shownFor.Reset();
                    else if (!this.shownFor.IsRunning)
                        this.shownFor.Start();
                    else if (this.shownFor.ElapsedMilliseconds > 30000)
                    {
                        this.stuck = form.GetType().Name + " '" + form.Text + "'";
                        // The reset gives the next modal form its own 30 seconds; stuck keeps only
                        // the most recent offender.
                        this.shownFor.Reset();
                        form.DialogResult = DialogResult.Cancel;
                    }
                };
                this.timer.Start();
            }

            public void Check()
            {
                // Disposing the timer stops the watchdog, so call Check once, after the test's
                // last dialog.
                this.timer.Dispose();
                Assert.True(this.stuck == null, "A dialog was left open: " + this.stuck);
            }
        }

        public void Check()
        {
            // A stored error is reported before the not-shown check, because a set error implies
            // the dialog was shown.
            if (this.error != null)
                throw new Xunit.Sdk.XunitException("In the dialog: " + this.error);
            Assert.True(this.shown, "The dialog did not show.");
        }
    }
}
