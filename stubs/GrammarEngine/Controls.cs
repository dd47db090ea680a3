// Stand-in for the label, group box and panel controls that the Visual Basic designer files use.
// Written from those callers: plain Windows Forms controls with the few members they set.
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Infragistics.Win
{
    /// <summary>
    /// The border styles a panel can take; all draw as a plain fixed border here.
    /// </summary>
    public enum UIElementBorderStyle
    {
        Default,
        None,
        Solid,
        Rounded4
    }

    /// <summary>
    /// Font settings that an <see cref="Appearance"/> applies to its control.
    /// </summary>
    public class FontData
    {
        public bool Bold { get; set; }
        public float SizeInPoints { get; set; }
    }

    /// <summary>
    /// Visual settings of a control; the resx fills FontData through ApplyResources.
    /// </summary>
    public class Appearance : Component
    {
        private readonly FontData fontData = new FontData();

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public FontData FontData
        {
            get { return this.fontData; }
        }

        public string ForceApplyResources { get; set; }

        internal Font Apply(Font font)
        {
            FontStyle style = this.fontData.Bold ? font.Style | FontStyle.Bold : font.Style;
            float size = this.fontData.SizeInPoints > 0 ? this.fontData.SizeInPoints : font.SizeInPoints;
            return new Font(font.FontFamily, size, style);
        }
    }
}

namespace Infragistics.Win.Misc
{
    using Infragistics.Win;

    public class UltraLabel : Label
    {
        private Appearance appearance;

        public Appearance Appearance
        {
            get { return this.appearance; }
            set
            {
                this.appearance = value;
                if (value != null)
                    this.Font = value.Apply(this.Font);
            }
        }
    }

    public class UltraGroupBox : GroupBox, ISupportInitialize
    {
        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }
    }

    public class UltraPanel : Panel
    {
        private readonly Panel clientArea = new Panel();

        public UltraPanel()
        {
            this.clientArea.Dock = DockStyle.Fill;
            this.Controls.Add(this.clientArea);
        }

        public Panel ClientArea
        {
            get { return this.clientArea; }
        }

        public new UIElementBorderStyle BorderStyle
        {
            get { return base.BorderStyle == System.Windows.Forms.BorderStyle.None ? UIElementBorderStyle.None : UIElementBorderStyle.Solid; }
            set { base.BorderStyle = value == UIElementBorderStyle.None ? System.Windows.Forms.BorderStyle.None : System.Windows.Forms.BorderStyle.FixedSingle; }
        }
    }
}
