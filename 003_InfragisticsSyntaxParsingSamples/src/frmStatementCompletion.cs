/*
 * A topmost popup that lists completion candidates for a word being typed. ShowMe sorts and
 * filters the items by the typed prefix, and preselects the text chosen last time. If exactly one
 * item matches, it reports that match through Closed without showing; otherwise it shows the list
 * at the given point. Keys pressed in the list end the session: Tab or Enter accept, whitespace or
 * an exclusion character accept and carry that character along, Back, Escape and Delete cancel,
 * and Left or Right close with no choice. Closing only hides the form, so one instance serves
 * later ShowMe calls and keeps lastSelection between them.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Infragistics.SyntaxParsing.Samples
{
    /// <summary>
    /// Simple statement completion form.
    /// </summary>
    public class frmStatementCompletion : Form
    {
        #region Member Variables

        private ImageListBox lstMembers;
        private System.ComponentModel.IContainer components = null;
        private ItemComparer itemComparer = new ItemComparer();
        /// <summary>
        /// The first ShowMe calls Show(owner), and later ones only set Visible, because OnClosing
        /// hides the form instead of closing it.
        /// </summary>
        private bool hasBeenShown = false;
        private String currentWord = null;
        private int startPos = 0;
        private bool auto = false;
        /// <summary>
        /// The first character of each entry ends the session when typed in the list.
        /// </summary>
        private List<string> exclusions = null;
        private String additionalChars = String.Empty;
        /// <summary>
        /// Set by the cancel keys and reset by ShowMe. While set, SelectedText gives null and
        /// SelectAndClose raises no Closed.
        /// </summary>
        private bool canceled = false;
        /// <summary>
        /// Kept across ShowMe calls. It is updated each time SelectedText is read and not canceled,
        /// including to null when nothing is selected.
        /// </summary>
        private string lastSelection = null;

        #endregion //Member Variables

        #region Constructor

        /// <summary>
        /// Constructor.
        /// </summary>
        public frmStatementCompletion()
        {
            InitializeComponent();
            // Manual placement lets ShowMe's location decide where the popup appears.
            this.StartPosition = FormStartPosition.Manual;
            this.TopMost = true;
            this.TopLevel = true;
            this.MinimizeBox = false;
            this.MaximizeBox = false;
            this.ControlBox = false;
            this.Text = String.Empty;
            lstMembers.KeyDown += new KeyEventHandler(lstMembers_KeyDown);
            lstMembers.KeyPress += new KeyPressEventHandler(lstMembers_KeyPress);
            lstMembers.MouseDoubleClick += new MouseEventHandler(lstMembers_MouseDoubleClick);
        }

        #endregion //Constructor	
        
        #region Private Methods

        #region InitializeComponent

        private void InitializeComponent()
        {
            this.lstMembers = new ImageListBox();
            this.SuspendLayout();
            // 
            // lstMembers
            // 
            this.lstMembers.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lstMembers.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.lstMembers.Location = new System.Drawing.Point(0, 0);
            this.lstMembers.Name = "lstMembers";
            this.lstMembers.Size = new System.Drawing.Size(281, 95);
            this.lstMembers.TabIndex = 0;
            // 
            // frmStatementCompletion
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(281, 98);
            this.ControlBox = false;
            this.Controls.Add(this.lstMembers);
            this.MaximizeBox = false;
            this.MinimizeBox = false; 
            this.Name = "frmStatementCompletion";
            this.ResumeLayout(false);

        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
                lstMembers.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion //InitializeComponent	

        #endregion //Private Methods	

        #region Event Handlers

        #region lstMembers_KeyPress

        /// <summary>
        /// Typing a space or a character matching the first character of an exclusion commits the
        /// selected item and passes that character as additionalChars. For example, with "("
        /// excluded, typing '(' commits and sends "(". Null or empty exclusions are skipped, and
        /// any other character leaves the list open.
        /// </summary>
        void lstMembers_KeyPress(object sender, KeyPressEventArgs e)
        {
            char keyChar = e.KeyChar;
            bool keepOpen = true;
            if (Char.IsWhiteSpace(keyChar))
                keepOpen = false;
            else if (exclusions != null)
            {
                foreach (String exclusion in exclusions)
                {
                    if (String.IsNullOrEmpty(exclusion))
                        continue;
                    if (exclusion[0] == keyChar)
                    {
                        keepOpen = false;
                        break;
                    }
                }
            }

            if (!keepOpen)
            {
                this.additionalChars = keyChar.ToString();
                SelectAndClose(SelectedText);
            }
        }

        #endregion //lstMembers_KeyPress	

        #region lstMembers_MouseDoubleClick

        void lstMembers_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            SelectAndClose(SelectedText);
        }

        #endregion //lstMembers_MouseDoubleClick	
        
        #region lstMembers_KeyDown

        /// <summary>
        /// Any key with Ctrl, Shift or Alt closes the popup with no selection; canceled stays
        /// false, so Closed is still raised with null. Handled keys are suppressed so KeyPress
        /// never sees them. Unlisted keys, such as Up and Down, go to the list as usual.
        /// </summary>
        void lstMembers_KeyDown(object sender, KeyEventArgs e)
        {
            bool handled = false;
            String selected = null;
            if (e.Control || e.Shift || e.Alt)
                handled = true;
            else
            {
                switch (e.KeyData)
                {
                    case Keys.Tab:
                    case Keys.Return:
                        selected = SelectedText;
                        handled = true; 
                        break;
                    case Keys.Back:
                    case Keys.Escape:
                    case Keys.Delete:
                        this.canceled = true;
                        selected = null;
                        handled = true; 
                        break;
                    case Keys.Left:
                    case Keys.Right:
                        selected = null;
                        handled = true;
                        break; 
                }
            }
            e.Handled = handled;
            e.SuppressKeyPress = handled;
            if (handled)
                SelectAndClose(selected);
        }

        #endregion //lstMembers_KeyDown	

        #endregion //Event Handlers

        #region Properties

        #region SelectedText

        /// <summary>
        /// Null when canceled or when nothing is selected. Reading it records the selection in
        /// lastSelection.
        /// </summary>
        private string SelectedText
        {
            get
            {
                if (this.canceled) 
                    return null;

                ImageListBox.Item selected = lstMembers.SelectedItems.Count > 0 ? lstMembers.SelectedItems[0] as ImageListBox.Item : null;
                this.lastSelection = (selected != null) ? selected.Text : null;
                return selected != null ? selected.Text : null;
            }
        }

        #endregion //SelectedText	
        
        #endregion //Properties	

        #region Methods

        #region SelectAndClose

        /// <summary>
        /// Raises Closed with the word, the choice (possibly null), the start position and any
        /// carried character, unless canceled. Close then only hides the form.
        /// </summary>
        private void SelectAndClose(String selected)
        {
            if (!this.canceled && Closed != null)
            {
                ClosedEventArgs e = new ClosedEventArgs(this.currentWord, selected, this.startPos, this.additionalChars);
                Closed(this, e);
            }
            this.Close();
        }

        #endregion //SelectAndClose	
        
        #region ShowMe

        /// <summary>
        /// Resets the per-session state. The caller's items list is sorted in place.
        /// </summary>
        public void ShowMe(Form owner, List<ImageListBox.Item> items, List<String> exclusions, String currentWord, int startPos, bool auto, Point location)
        {
            this.exclusions = exclusions;
            this.auto = auto;
            this.currentWord = currentWord;
            this.startPos = startPos;
            this.additionalChars = String.Empty;
            this.canceled = false;

            lstMembers.Items.Clear();
            items.Sort(itemComparer);

            int snappedIndex = -1;
            string charsToMatch = !string.IsNullOrEmpty(currentWord) ? currentWord : null;


            foreach (ImageListBox.Item item in items)
            {
                String text = item.Text;
                
                if (String.IsNullOrEmpty(text))
                    continue;

                // Prefix matching ignores case: with "se", the items "Select" and "set" are kept
                // and "Where" is dropped.
                if (!String.IsNullOrEmpty(charsToMatch))
                {
                    if (!text.StartsWith(charsToMatch, StringComparison.InvariantCultureIgnoreCase))
                        continue;
                }

                // The index is taken before the Add, so it is the item's position in the filtered
                // list. If nothing matches, it stays -1, which leaves the list with no selection.
                if (this.lastSelection != null && this.lastSelection.Equals(text, StringComparison.InvariantCultureIgnoreCase))
                    snappedIndex = lstMembers.Items.Count;

                lstMembers.Items.Add(item);
            }

            // A lone match is reported at once and the form is not shown. With zero matches, the
            // else branch shows an empty list.
            if (lstMembers.Items.Count == 1)
            {
                if (Closed != null)
                {
                    ImageListBox.Item selectedItem = lstMembers.Items[0] as ImageListBox.Item;
                    ClosedEventArgs e = new ClosedEventArgs(this.currentWord, selectedItem.Text, this.startPos, additionalChars);
                    Closed(this, e);
                }
            }
        	else
            {
                lstMembers.SelectedIndex = snappedIndex;
                lstMembers.TopIndex = snappedIndex;
                this.Location = location;
                if (!hasBeenShown)
                {
                    hasBeenShown = true;
                    // On the first showing, the bounds are set explicitly before Show so the popup
                    // opens at the location.
                    this.SetBoundsCore(location.X, location.Y, this.Width, this.Height, BoundsSpecified.Location);
                    Show(owner);
                }
                else
                    this.Visible = true;
            }
        }

        #endregion //ShowMe	
        
        #endregion //Methods	

        #region Event

        #region Closed
        
        public event ClosedHandler Closed;

        #endregion //Closed	
        
        #endregion Event

        #region Base class overrides        
		
        #region OnClosing

        protected override void OnClosing( CancelEventArgs e )
        {
            base.OnClosing( e );

            // Store this for future use and prevent the form from actually closing.
            if ( false == this.Disposing && false == this.IsDisposed )
            {
                this.Visible = false;
                // Mono leaves the focus on the hidden list, so it is handed back to the editor.
                if ( this.Owner != null )
                    this.Owner.Focus( );
                e.Cancel = true;
            }
        }
		
        #endregion //OnClosing
        
        #region OnDeactivate

        /// <summary>
        /// Losing activation, for example through a click elsewhere, hides the popup without
        /// raising Closed.
        /// </summary>
        protected override void OnDeactivate( EventArgs e )
        {
            base.OnDeactivate( e );

            // Just close.
            this.Close();
        }

        #endregion //OnDeactivate	
        
        #endregion //Base class overrides

    }//eofc
}
