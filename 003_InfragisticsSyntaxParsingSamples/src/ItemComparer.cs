/*
 * Orders image list box items by their display text, using culture-sensitive string comparison.
 */
namespace Infragistics.SyntaxParsing.Samples
{
    using System.Windows.Forms;
    using System.Collections.Generic;

    internal class ItemComparer : IComparer<ImageListBox.Item>
    {
        int IComparer<ImageListBox.Item>.Compare(ImageListBox.Item x, ImageListBox.Item y)
        {
            // A null on either side counts as equal, so it is never ordered.
            if (null == x || null == y)
                return 0;

            return x.Text.CompareTo(y.Text);
        }
    }
}
