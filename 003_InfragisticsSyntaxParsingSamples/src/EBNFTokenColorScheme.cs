namespace Infragistics.SyntaxParsing.Samples
{
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows.Forms;
    using Infragistics.SyntaxParsing;
    using Infragistics.SyntaxParsing.Importing;
    using System;
    using System.Drawing;

    /// <summary>
    /// Represents a color scheme for a EBNF grammar file so that tokens found within it can be assigned specific colors.
    /// </summary>
    public class EBNFTokenColorScheme
    {
        #region Properties

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the <see cref="GrammarNotation.AssignmentSymbol"/>.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color AssignmentSymbolForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the <see cref="GrammarNotation.EndOfStatementSymbol"/>.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color EndOfStatementSymbolForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the <see cref="GrammarNotation.AlternationOperator"/>.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color AlternationOperatorForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the <see cref="GrammarNotation.ConcatenationOperator"/>.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color ConcatenationOperatorForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the <see cref="GrammarNotation.ConjunctionOperator"/>.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color ConjunctionOperatorForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the <see cref="GrammarNotation.NegationOperator"/>.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color NegationOperatorForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the <see cref="GrammarNotation.RepetitionOperator"/>.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color RepetitionOperatorForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the <see cref="GrammarNotation.RepetitionBlockOpeningSymbol"/>.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color RepetitionBlockOpeningSymbolForeColor { get { return this.RepetitionBlockSymbolForeColor; } set { this.RepetitionBlockSymbolForeColor = value; } }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the <see cref="GrammarNotation.RepetitionBlockOpeningSymbol"/>.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color RepetitionBlockSymbolForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the <see cref="GrammarNotation.OptionalBlockOpeningSymbol"/>.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color OptionalBlockSymbolForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the <see cref="GrammarNotation.GroupingBlockOpeningSymbol"/>.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color GroupingBlockSymbolForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the special sequence symbol.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color SpecialSequenceSymbolForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from the comments.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color CommentBlockForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from a token representing a declared terminal symbol.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color TerminalSymbolDeclarationForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from a token representing a declared non-terminal symbol.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color NonTerminalSymbolDeclarationForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from a token representing a referenced terminal symbol.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color TerminalSymbolForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from a token representing a referenced non-terminal symbol.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color NonTerminalSymbolForeColor { get; set; }

        /// <summary>
        /// (Optional) Gets or sets the foreground color of the from a <see cref="LiteralString"/> token.
        /// </summary>
        /// <value>The color of the foreground.</value>
        /// <remarks>
        /// <para class="body">
        /// If <see cref="System.Drawing.Color.Empty"/> is assiged then the color will be based on the color sheme settings of the Windows environment in which the text box is rendered.
        /// </para>
        /// </remarks>
        public Color LiteralStringForeColor { get; set; }

        #endregion  // Properties

        #region Private Variables
        private GrammarImporter importer = null;
        private Dictionary<StatementTokenType, int> tokenTable = null;
        private Dictionary<int, Color> colorTable = null;
        private string serializedColorTable = null;
        #endregion  // Private Variables

        #region Constructor
        /// <summary>
        /// Initializes a new <see cref="EBNFTokenColorScheme"/> class.
        /// </summary>
        /// <param name="importer">The <see cref="GrammarImporter"/> instance whose contents is used to set up the color scheme.</param>
        public EBNFTokenColorScheme(GrammarImporter importer)
        {
            this.InitializeImporter(importer);
        }
        #endregion  // Constructor

        #region Methods
        #region Internal

        #region InitializeImporter

        internal void InitializeImporter(GrammarImporter importer)
        {
            this.importer = importer;
        }
        #endregion  // InitializeImporter
        #endregion  // Internal

        #region Public

        /// <summary>
        /// Returns the colour-table id for a token, or 0 when the token is null or its kind has no
        /// colour, so the caller can fall back to the text box's own colour.
        /// </summary>
        public int GetColorId(StatementToken token)
        {
            if (null == token)
                return 0;

            // Builds the tables on first use only; colour properties set after that are not picked
            // up.
            this.BuildColorTable();

            GrammarNotation notation = this.importer.Notation;
            StatementTokenType tokenType = token.TokenType;
            // Block symbols share one token kind, so the symbol text is matched against the
            // notation to tell grouping, repetition and optional blocks apart.
            if (StatementTokenType.BlockSymbol == tokenType)
            {
                BlockSymbol blkSym = token as BlockSymbol;
                if (blkSym.Text.Equals(notation.GroupingBlockOpeningSymbol) ||
                    blkSym.Text.Equals(notation.GroupingBlockClosingSymbol))
                {
                    tokenType = StatementTokenType.GroupingBlockSymbol;
                }
                else
                if (blkSym.Text.Equals(notation.RepetitionBlockOpeningSymbol) ||
                    blkSym.Text.Equals(notation.RepetitionBlockClosingSymbol))
                {
                    tokenType = StatementTokenType.RepetitionBlockSymbol;
                }
                else
                if (blkSym.Text.Equals(notation.OptionalBlockOpeningSymbol) ||
                    blkSym.Text.Equals(notation.OptionalBlockClosingSymbol))
                {
                    tokenType = StatementTokenType.OptionalBlockSymbol;
                }
            }

            // A kind left out of the table means neither a custom nor a default colour was set for
            // it.
            int colorId = 0;
            if (this.tokenTable.TryGetValue(tokenType, out colorId))
                return colorId;

            return 0;
        }

        /// <summary>
        /// Returns the colour of a colour-table id, or Color.Empty for 0 (the text box's colour).
        /// </summary>
        internal Color GetColor(int colorId)
        {
            Color color;
            this.colorTable.TryGetValue(colorId, out color);
            return color;
        }
		#endregion  // Public

		#region Generates the color table that maps colors to statement tokens, where it's indices represents the colorID.
		/// <summary>
		/// Gives each token kind with a colour a consecutive id from 1, and stores the colour under
		/// that same id.
		/// </summary>
		private void BuildColorTable()
        {
            // Runs once: a non-null token table means the tables are already built.
            if (null == this.tokenTable)
                this.tokenTable = new Dictionary<StatementTokenType, int>();
            else
                return;

            if (null == this.colorTable)
                this.colorTable = new Dictionary<int, Color>();
            else
                this.colorTable.Clear();

            Color color = Color.Empty;
            List<ColorPair> list = new List<ColorPair>();

            // The order of this list fixes the ids. With no custom colours only the last seven
            // defaults are set, so SpecialSequenceSymbol gets 1, Comment 2 and so on up to
            // LiteralString 7.
            list.Add(new ColorPair(StatementTokenType.AssignmentSymbol, this.AssignmentSymbolForeColor, DefaultAssignmentSymbolForeColor));
            list.Add(new ColorPair(StatementTokenType.EndOfStatementSymbol, this.EndOfStatementSymbolForeColor, DefaultEndOfStatementSymbolForeColor));
            list.Add(new ColorPair(StatementTokenType.AlternationOperator, this.AlternationOperatorForeColor, DefaultAlternationOperatorForeColor));
            list.Add(new ColorPair(StatementTokenType.ConcatenationOperator, this.ConcatenationOperatorForeColor, DefaultConcatenationOperatorForeColor));
            list.Add(new ColorPair(StatementTokenType.ConjunctionOperator, this.ConjunctionOperatorForeColor, DefaultConjunctionOperatorForeColor));
            list.Add(new ColorPair(StatementTokenType.NegationOperator, this.NegationOperatorForeColor, DefaultNegationOperatorForeColor));
            list.Add(new ColorPair(StatementTokenType.RepetitionOperator, this.RepetitionOperatorForeColor, DefaultRepetitionOperatorForeColor));
            list.Add(new ColorPair(StatementTokenType.RepetitionBlockSymbol, this.RepetitionBlockSymbolForeColor, DefaultRepetitionBlockSymbolForeColor));
            list.Add(new ColorPair(StatementTokenType.OptionalBlockSymbol, this.OptionalBlockSymbolForeColor, DefaultOptionalBlockSymbolForeColor));
            list.Add(new ColorPair(StatementTokenType.GroupingBlockSymbol, this.GroupingBlockSymbolForeColor, DefaultGroupingBlockSymbolForeColor));
            list.Add(new ColorPair(StatementTokenType.SpecialSequenceSymbol, this.SpecialSequenceSymbolForeColor, DefaultSpecialSequenceSymbolForeColor));
            list.Add(new ColorPair(StatementTokenType.Comment, this.CommentBlockForeColor, DefaultCommentBlockForeColor));
            list.Add(new ColorPair(StatementTokenType.TerminalSymbolDeclaration, this.TerminalSymbolDeclarationForeColor, DefaultTerminalSymbolDeclarationForeColor));
            list.Add(new ColorPair(StatementTokenType.NonTerminalSymbolDeclaration, this.NonTerminalSymbolDeclarationForeColor, DefaultNonTerminalSymbolDeclarationForeColor));
            list.Add(new ColorPair(StatementTokenType.TerminalSymbolReference, this.TerminalSymbolForeColor, DefaultTerminalSymbolForeColor));
            list.Add(new ColorPair(StatementTokenType.NonTerminalSymbolReference, this.NonTerminalSymbolForeColor, DefaultNonTerminalSymbolForeColor));
            list.Add(new ColorPair(StatementTokenType.LiteralString, this.LiteralStringForeColor, DefaultLiteralStringForeColor));

            // Ids start at 1 so that 0 can stand for "no colour" in GetColorId.
            int colorId = 1;

            foreach (ColorPair colorPair in list)
            {
                // A custom colour wins over the default, and kinds where both are Color.Empty get
                // no id at all.
                color = !colorPair.CustomColor.IsEmpty ? colorPair.CustomColor : colorPair.DefaultColor;
                if (!color.IsEmpty)
                {
                    this.tokenTable.Add(colorPair.TokenType, colorId);
                    this.colorTable.Add(colorId, color);
                    colorId++;
                }
            }
        }
        #endregion // Generates the color table that maps colors to statement tokens, where it's indices represents the colorID.

        #region Public

        #region SerializedColorTable

        /// <summary>
        /// Returns a string that represents this instance of <see cref="System.Drawing.Color"/>.
        /// </summary>
        public string SerializedColorTable
        {
            get
            {
                // Computed once and cached. An empty result is recomputed on each get, because the
                // check treats empty the same as null.
                if (string.IsNullOrEmpty(this.serializedColorTable))
                    this.serializedColorTable = this.SerializeColorTable();

                return this.serializedColorTable;
            }
        }
        #endregion  // SerializedColorTable

        #region SerializeColorTable
        /// <summary>
        /// Returns the colours in id order for the text highlighter, or an empty string when no
        /// kind has a colour.
        /// </summary>
        private string SerializeColorTable()
        {
            this.BuildColorTable();

            if (null != this.colorTable && this.colorTable.Count > 0)
            {
                return TextHighlighter.SerializeColors(this.colorTable.Values);
            }

            return string.Empty;
        }
        #endregion  // SerializeColorTable
        #endregion  // Public
        #endregion  // Methods

        #region Static Variables

        /// <summary>
        /// Represents the default foreground color of the <see cref="GrammarNotation.AssignmentSymbol"/>.
        /// </summary>
        public static readonly Color DefaultAssignmentSymbolForeColor = Color.Empty;

        /// <summary>
        /// Represents the default foreground color of the <see cref="GrammarNotation.EndOfStatementSymbol"/>.
        /// </summary>
        public static readonly Color DefaultEndOfStatementSymbolForeColor = Color.Empty;

        /// <summary>
        /// Represents the default foreground color of the <see cref="GrammarNotation.AlternationOperator"/>.
        /// </summary>
        public static readonly Color DefaultAlternationOperatorForeColor = Color.Empty;

        /// <summary>
        /// Represents the default foreground color of the <see cref="GrammarNotation.ConcatenationOperator"/>.
        /// </summary>
        public static readonly Color DefaultConcatenationOperatorForeColor = Color.Empty;

        /// <summary>
        /// Represents the default foreground color of the <see cref="GrammarNotation.ConjunctionOperator"/>.
        /// </summary>
        public static readonly Color DefaultConjunctionOperatorForeColor = Color.Empty;

        /// <summary>
        /// Represents the default foreground color of the <see cref="GrammarNotation.NegationOperator"/>.
        /// </summary>
        public static readonly Color DefaultNegationOperatorForeColor = Color.Empty;

        /// <summary>
        /// Represents the default foreground color of the <see cref="GrammarNotation.RepetitionOperator"/>.
        /// </summary>
        public static readonly Color DefaultRepetitionOperatorForeColor = Color.Empty;

        /// <summary>
        /// Represents the default foreground color of the repetition block symbols.
        /// </summary>
        public static readonly Color DefaultRepetitionBlockSymbolForeColor = Color.Empty;

        /// <summary>
        /// Represents the default foreground color of the optional block symbols.
        /// </summary>
        public static readonly Color DefaultOptionalBlockSymbolForeColor = Color.Empty;

        /// <summary>
        /// Represents the default foreground color of the grouping block symbols.
        /// </summary>
        public static readonly Color DefaultGroupingBlockSymbolForeColor = Color.Empty;

        /// <summary>
        /// Represents the default foreground color of the special sequence symbol.
        /// </summary>
        public static readonly Color DefaultSpecialSequenceSymbolForeColor = Color.DarkGray;

        /// <summary>
        /// Represents the default foreground color of the comments block.
        /// </summary>
        public static readonly Color DefaultCommentBlockForeColor = Color.DarkGreen;

        /// <summary>
        /// Represents the default foreground color of a declared terminal symbol.
        /// </summary>
        public static readonly Color DefaultTerminalSymbolDeclarationForeColor = Color.Magenta;

        /// <summary>
        /// Represents the default foreground color of a declared non-terminal symbol.
        /// </summary>
        public static readonly Color DefaultNonTerminalSymbolDeclarationForeColor = Color.Blue;

        /// <summary>
        /// Represents the default foreground color of a referenced terminal symbol.
        /// </summary>
        public static readonly Color DefaultTerminalSymbolForeColor = Color.Firebrick;

        /// <summary>
        /// Represents the default foreground color of a referenced non-terminal symbol.
        /// </summary>
        public static readonly Color DefaultNonTerminalSymbolForeColor = Color.FromArgb(85, 145, 189);

        /// <summary>
        /// Represents the default foreground color of a <see cref="LiteralString"/> token.
        /// </summary>
        public static readonly Color DefaultLiteralStringForeColor = DefaultTerminalSymbolForeColor;

        #endregion  // Static Variables

        #region ColorPair Class
        /// <summary>
        /// Holds a token kind with its custom colour and its default colour.
        /// </summary>
        private class ColorPair
        {
            #region Properties

            #region TokenType

            public StatementTokenType TokenType { get; set; }
            #endregion  // TokenType

            #region CustomColor
            public Color CustomColor { get; set; }
            #endregion  // CustomColor

            #region DefaultColor
            public Color DefaultColor { get; set; }
            #endregion  // DefaultColor

            #endregion  // Properties 

            #region Constructor
            public ColorPair(StatementTokenType tokenType, Color customColor, Color defaultColor)
            {
                this.TokenType = tokenType;
                this.CustomColor = customColor;
                this.DefaultColor = defaultColor;
            }
            #endregion  // Constructor

            public override string ToString()
            {
                return TokenType.ToString();
            }
        }
        #endregion  // ColorPair Class
    }
}
