// Stand-in for the grammar engine the samples were written against, written from its callers:
// line and column arithmetic shared by the importer and the parser.
using System;
using System.Collections.Generic;

namespace Infragistics.SyntaxParsing.Utilities
{
    /// <summary>Finds the one-based line and column of positions in a text.</summary>
    internal class LineMap
    {
        private readonly List<int> lineStarts = new List<int> { 0 };

        internal LineMap(string text, string newLine)
        {
            if (string.IsNullOrEmpty(newLine))
                return;
            for (int i = text.IndexOf(newLine, StringComparison.Ordinal); i >= 0; i = text.IndexOf(newLine, i, StringComparison.Ordinal))
            {
                i += newLine.Length;
                this.lineStarts.Add(i);
            }
        }

        /// <summary>Line and column of the character at <paramref name="position"/> (or just after the text).</summary>
        internal int GetLine(int position, out int column)
        {
            int index = this.lineStarts.BinarySearch(position);
            if (index < 0)
                index = ~index - 1;
            column = position - this.lineStarts[index] + 1;
            return index + 1;
        }

        /// <summary>"line L, column C" for <paramref name="position"/>.</summary>
        internal string Describe(int position)
        {
            int column;
            int line = this.GetLine(position, out column);
            return string.Format("line {0}, column {1}", line, column);
        }
    }
}
