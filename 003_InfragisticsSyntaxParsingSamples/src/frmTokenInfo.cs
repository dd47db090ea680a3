/*
 * Modal tool window that shows one parse tree token in a property grid, with the token's text in
 * the title. ShowMe sets both before it blocks in ShowDialog.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Infragistics.SyntaxParsing.Samples
{
    /// <summary>
    /// Shows the properties of a parse tree token, modal.
    /// </summary>
    public class frmTokenInfo : Form
    {
        #region Private Members

        private PropertyGrid propertyGrid1;
        private Button cmdClose;

        #endregion //Private Members

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="frmTokenInfo"/> class.
        /// </summary>
        public frmTokenInfo()
        {
            this.InitializeComponent();
        }

        #endregion //Constructor

        #region InitializeComponent

        /// <summary>
        /// Unlike the options window, this one hides the grid toolbar and maps only Escape to
        /// Close, which returns DialogResult.Cancel.
        /// </summary>
        private void InitializeComponent()
        {
            this.propertyGrid1 = new PropertyGrid();
            this.propertyGrid1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.propertyGrid1.Location = new Point(12, 12);
            this.propertyGrid1.Size = new Size(352, 295);
            this.propertyGrid1.ToolbarVisible = false;

            this.cmdClose = new Button();
            this.cmdClose.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.cmdClose.Location = new Point(289, 317);
            this.cmdClose.Size = new Size(75, 23);
            this.cmdClose.Text = "Close";
            this.cmdClose.DialogResult = DialogResult.Cancel;

            this.ClientSize = new Size(376, 348);
            this.Controls.Add(this.propertyGrid1);
            this.Controls.Add(this.cmdClose);
            this.CancelButton = this.cmdClose;
            this.FormBorderStyle = FormBorderStyle.SizableToolWindow;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Token Info";
        }

        #endregion //InitializeComponent

        #region ShowMe

        /// <summary>
        /// Shows the properties of <paramref name="token"/> until the window is closed.
        /// </summary>
        public void ShowMe(IWin32Window owner, TokenBase token)
        {
            // For a token whose text is 7, the title becomes "Token Info ('7')".
            this.Text = string.Format("Token Info ('{0}')", token.Text);
            this.propertyGrid1.SelectedObject = token;
            this.ShowDialog(owner);
        }

        #endregion //ShowMe
    }
}
