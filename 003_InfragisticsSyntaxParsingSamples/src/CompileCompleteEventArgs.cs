namespace Infragistics.SyntaxParsing.Samples
{
    using System;
    using System.Linq;
    using Infragistics.SyntaxParsing.Importing;
	using Infragistics.SyntaxParsing;

    /// <summary>
    /// Represents a container for the result of compiling a grammar.
    /// </summary>
    public class CompileCompleteEventArgs : EventArgs
    {
        /// <summary>
        /// Holds the import result of a compile for handlers of the event.
        /// </summary>
        private ImportResult result = null;

        /// <summary>
        /// Initializes a new instance of the <see cref="CompileCompleteEventArgs"/> class.
        /// </summary>
        /// <param name="result">The <see cref="ImportResult"/> instance that resulted from the compile.</param>
        public CompileCompleteEventArgs(ImportResult result)
        {
            this.result = result;
        }

        /// <summary>
        /// Gets a reference to the <see cref="ImportResult"/>
        /// </summary>
        public ImportResult Result
        {
            get { return this.result; }
        }
    }
}
