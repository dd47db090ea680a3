namespace Infragistics.SyntaxParsing.Samples
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows.Forms;
    using System.Drawing;

    /// <summary>
    /// Represents a list of items to assign to the <see cref="AutoCompletePopup.Items"/> property.
    /// </summary>
    public class ImageListBox : ListBox
    {
        #region Private Variables
        /// <summary>
        /// Clears the type-ahead buffer 500 ms after the last key, so typed letters build one
        /// prefix only while they come in quick succession.
        /// </summary>
        private System.Windows.Forms.Timer keyPressTimer = null;
        private System.Text.StringBuilder keyBuffer = null;
        #endregion  // Private Variables

        #region Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="ImageListBox"/>
        /// </summary>
        public ImageListBox()
        {
            // Owner draw is needed so that each item can be painted with its colour swatch.
            this.DrawMode = DrawMode.OwnerDrawFixed;
            this.IntegralHeight = false;
            this.ItemHeight = this.FontHeight + 2;

            this.keyPressTimer = new System.Windows.Forms.Timer();

            this.keyPressTimer.Interval = 500;
            this.keyPressTimer.Tick += new EventHandler(keyPressTimer_Tick);
            this.keyPressTimer.Enabled = false;
        }
        #endregion  // Constructor

        #region Methods
        #region Private

        #region KeySearch
        /// <summary>
        /// Selects the first item whose text starts with the typed prefix, ignoring case. It
        /// searches from the current selection to the end, then wraps from the top; with 5 items
        /// and item 3 selected it checks 3, 4, 0, 1, 2.
        /// </summary>
        private void KeySearch(string value)
        {
            System.Diagnostics.Debug.WriteLine(value);

            ObjectCollection objs = this.Items;

            if (objs.Count == 0)
                return;

            // With no selection (-1) the search starts at item 0.
            int startIndex = System.Math.Max(this.SelectedIndex, 0);
            startIndex = System.Math.Min(startIndex, this.Items.Count - 1);

            for (int x = 1; x <= 2; x++)
            {
                int start = x == 1 ? startIndex : 0;
                int end = x == 1 ? objs.Count - 1 : startIndex - 1;

                for (int i = start; i <= end; i++)
                {
                    // Every item is expected to be an ImageListBox.Item.
                    ImageListBox.Item item = objs[i] as ImageListBox.Item;

                    if (item.Text.StartsWith(value, StringComparison.InvariantCultureIgnoreCase))
                    {
                        this.SelectedIndex = i;
                        return;
                    }
                }
            }
        }
        #endregion  // KeySearch
        #endregion  // Private
        #endregion  // Methods

        #region Methods
        #region Protected

        #region OnKeyPress
        /// <summary>
        /// Raisees the native <see cref="ListBox.KeyPress"/> event.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            base.OnKeyPress(e);

            // Only letters and digits feed the search; other keys keep their normal list box
            // handling.
            if (!e.Handled && char.IsLetterOrDigit(e.KeyChar))
            {
                e.Handled = true;

                if (null == this.keyBuffer)
                    this.keyBuffer = new System.Text.StringBuilder();

                this.keyBuffer.Append(e.KeyChar);

                this.KeySearch(this.keyBuffer.ToString());

                // Restarting the timer keeps the buffer alive while typing goes on.
                this.keyPressTimer.Stop();
                this.keyPressTimer.Start();
            }
        }
        #endregion  // OnKeyPress

        #region OnDrawItem
        /// <summary>
        /// Overridden. Draws an item as a color swatch followed by its text.
        /// </summary>
        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            // Index -1 (an empty list) has no item to draw.
            if (e.Index < 0)
            {
                base.OnDrawItem(e);
                return;
            }

            ImageListBox.Item item = this.Items[e.Index] as ImageListBox.Item;
            Rectangle bounds = e.Bounds;
            Rectangle imgRect = bounds;

            imgRect.Y += 2;
            imgRect.Height -= 4;
            imgRect.X += 1;
            // The swatch is square-ish and sits at the left: with a 15-pixel item it is 13 wide
            // and 11 tall.
            imgRect.Width = bounds.Height - 2;

            using (SolidBrush brush = new SolidBrush(item.Color))
            {
                e.Graphics.FillRectangle(brush, imgRect);
            }

            // The text and selection background are drawn to the right of the swatch, so the
            // swatch stays visible when the item is selected.
            bounds.X += imgRect.Width;
            bounds.Width -= imgRect.Width;

            bool hilited = (e.State & DrawItemState.Selected) == DrawItemState.Selected;
            Color backColor = hilited ? SystemColors.Highlight : SystemColors.Window;
            Color foreColor = hilited ? SystemColors.HighlightText : SystemColors.WindowText;
            Rectangle rect = bounds;

            rect.X += 2;
            rect.Width -= 2;
            using (SolidBrush backBrush = new SolidBrush(backColor))
            {
                e.Graphics.FillRectangle(backBrush, rect);
            }

            using (SolidBrush textBrush = new SolidBrush(foreColor))
            {
                Point p = bounds.Location;

                p.Offset(2, 1);
                e.Graphics.DrawString(
                    item.Text,
                    this.Font,
                    textBrush,
                    p);

            }
        }
        #endregion // OnDrawItem

        #region IsInputKey
        /// <summary>
        /// Overridden. Raisees the native <see cref="IsInputKey"/> method.
        /// </summary>
        protected override bool IsInputKey(Keys keyData)
        {
            // Tab is taken as an input key so the list gets it instead of moving focus.
            if (keyData == Keys.Tab)
                return true;

            return base.IsInputKey(keyData);
        }
        #endregion  // IsInputKey

        #region Dispose
        /// <summary>
        /// Overridden; 
        /// </summary>
        /// <remarks>
        /// <para class="body">
        /// Override: <see cref="Dispose(bool)"/>.
        /// </para>
        /// </remarks>
        /// <param name="disposing">True indicates called from Dispose(x) method, false called from finalizer.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                this.keyPressTimer.Dispose();
            }

            base.Dispose(disposing);
        }
        #endregion  // Dispose
        #endregion  // Protected

        #region Private
        /// <summary>
        /// Event Handler for the 'Tick' event of the keyPressTimer control
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
        private void keyPressTimer_Tick(object sender, EventArgs e)
        {
            System.Windows.Forms.Timer t = sender as System.Windows.Forms.Timer;

            // One tick is enough; the timer runs again only on the next key press.
            t.Stop();

            if (this.keyBuffer != null)
                this.keyBuffer.Remove(0, this.keyBuffer.Length);
        }
        #endregion  // Private
        #endregion  // Methods

        #region Item Class
        /// <summary>
        /// Represents an item in tthe <see cref="ImageListBox"/>
        /// </summary>
        public class Item
        {
            #region Private Varaibles

            #region Text
            private string text = null;
            #endregion  // Text

            #region Color
            private Color color = Color.Empty;
            #endregion  // Color
            #endregion  // Private Varaibles

            #region Constructor

            #region Item(string text, Color color)
            /// <summary>
            /// Initilizes a new instance of the <see cref="Item"/> class.
            /// </summary>
            /// <param name="text">The display text.</param>
            /// <param name="color">The associated color.</param>
            public Item(string text, Color color)
            {
                this.text = text;
                this.color = color;
            }
            #endregion  // Item(string text, Color color)
            #endregion  // Constructor

            #region Properties

            #region Color
            /// <summary>
            /// Gets the associated color.
            /// </summary>
            public Color Color
            {
                get { return this.color; }
            }
            #endregion  // Color

            #region Text
            /// <summary>
            /// Gets the display text.
            /// </summary>
            public string Text
            {
                get { return this.text; }
            }
            #endregion  // Text
            #endregion  // Properties

            #region Override

            #region ToString
            /// <summary>
            /// Overridden. Returns a string that represents this instance.
            /// </summary>
            public override string ToString()
            {
                return this.Text;
            }
            #endregion  // ToString
            #endregion  // Override
        }
        #endregion  // Item Class
    }
}
