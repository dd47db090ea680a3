namespace Infragistics.SyntaxParsing.Samples
{
    using System.Linq;
    using System.Text;

    /// <summary>
    /// Represents the containter to be used when the <see cref="frmStatementCompletion.Closed"/> event is fired.
    /// </summary>
    public class ClosedEventArgs
    {
        #region Properties

        #region CurrentText
        /// <summary>
        /// Gets the text value prior to the closing char being inserted.
        /// </summary>
        public string CurrentText
        {
            get
            {
                // Null is reported as an empty string, so callers never get null.
                return string.IsNullOrEmpty(this.currentText) ? string.Empty : this.currentText;
            }
        } 
        #endregion  // CurrentText

        #region Text
        /// <summary>
        /// Get the updated text value, including the closing char.
        /// </summary>
        /// <remarks>
        /// <para class="body">
        /// The value of the <see cref="CurrentText"/> property represents the text at the time the char was inserted but do not include anything positioned after the insertion point either due to user interaction or due to code executed in response to the <see cref="frmStatementCompletion.Closed"/> event.
        /// </para>
        /// </remarks>
        public string Text
        {
            get
            {
                // The new text, with any characters after the insertion point appended; null parts
                // count as empty.
                string value = this.newText != null ? this.newText : string.Empty;

                if (string.IsNullOrEmpty(this.additionalCharsAfter))
                    return value;

                StringBuilder sb = new StringBuilder();

                sb.Append(value);

                if (!string.IsNullOrEmpty(this.additionalCharsAfter))
                    sb.Append(this.additionalCharsAfter);

                return sb.ToString();
            }
        } 
        #endregion  // Text

        #region StartPos
        /// <summary>
        /// Gets the text cursor position of the text to be be inserted when the <see cref="frmStatementCompletion.Closed"/> event is fired.
        /// </summary>
        public int StartPos
        {
            get { return this.startPos; }
        } 
        #endregion  // StartPos
        #endregion Properties

        #region Private Variables
        private string currentText = null;
        private string newText = null;
        private string additionalCharsAfter = null;
        /// <summary>
        /// Stays -1 only if the constructor is never run.
        /// </summary>
        private int startPos = -1;
        #endregion  // Private Variables

        #region Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="ClosedEventArgs"/> class.
        /// </summary>
        /// <param name="currentText">The text as it was prior to typing in the current character.</param>
        /// <param name="newText">The full text as of the time of the char being typied.</param>
        /// <param name="startPos">The text cursor position of the text to be be inserted when the <see cref="frmStatementCompletion.Closed"/> event is fired.</param>
        /// <param name="additionalCharsAfter">The additional characters positioned after the current text position of the text editor's cursor..</param>
        /// <remarks>
        /// <para clas="body">
        /// The <b>newText</b> argument represents the text already in the editor, including the char just typed into the editor.  The <b>additionalCharsAfter</b> argument is optional and comes into playy when the user has positioned the text cursor in the middle of the currentText and is typing additional the characters.  In this instance the closing chars are insert just after the insertion point.
        /// </para>
        /// </remarks>
        internal ClosedEventArgs(string currentText, string newText, int startPos, string additionalCharsAfter)
        {
            this.currentText = currentText;
            this.newText = newText;
            this.startPos = startPos;
            this.additionalCharsAfter = additionalCharsAfter;
        }
        #endregion  // Constructor
    }
}
