/*
 * Modal tool window for editing an importer's notation symbols in a property grid. ShowMe points
 * the grid at the notation object, then blocks in ShowDialog until the window is closed with the
 * Close button, Enter or Escape.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using Infragistics.SyntaxParsing.Importing;

namespace Infragistics.SyntaxParsing.Samples
{
    /// <summary>
    /// Edits the symbols of an importer's EBNF notation, modal.
    /// </summary>
    public class frmOptions : Form
    {
        #region Private Members

        private PropertyGrid propertyGrid1;
        private Button cmdClose;

        #endregion //Private Members

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="frmOptions"/> class.
        /// </summary>
        public frmOptions()
        {
            this.InitializeComponent();
        }

        #endregion //Constructor

        #region InitializeComponent

        /// <summary>
        /// Enter and Escape both map to the Close button, and either way the window returns
        /// DialogResult.OK.
        /// </summary>
        private void InitializeComponent()
        {
            this.propertyGrid1 = new PropertyGrid();
            this.propertyGrid1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.propertyGrid1.Location = new Point(12, 12);
            this.propertyGrid1.Size = new Size(352, 395);

            this.cmdClose = new Button();
            this.cmdClose.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.cmdClose.Location = new Point(289, 417);
            this.cmdClose.Size = new Size(75, 23);
            this.cmdClose.Text = "Close";
            this.cmdClose.DialogResult = DialogResult.OK;

            this.ClientSize = new Size(376, 448);
            this.Controls.Add(this.propertyGrid1);
            this.Controls.Add(this.cmdClose);
            this.AcceptButton = this.cmdClose;
            this.CancelButton = this.cmdClose;
            this.FormBorderStyle = FormBorderStyle.SizableToolWindow;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Options (EBNF notation)";
        }

        #endregion //InitializeComponent

        #region ShowMe

        /// <summary>
        /// Shows the notation of <paramref name="importer"/> until the window is closed; changes
        /// apply to the importer at once.
        /// </summary>
        public void ShowMe(IWin32Window owner, GrammarImporter importer)
        {
            // Set before ShowDialog, because ShowDialog does not return until the window closes.
            this.propertyGrid1.SelectedObject = importer.Notation;
            this.ShowDialog(owner);
        }

        #endregion //ShowMe
    }
}
