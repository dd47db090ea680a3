// Stand-in for the grammar engine the samples were written against, written from its callers:
// the EBNF importer, its notation, the tokens it splits a script into, and its errors.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Infragistics.SyntaxParsing.Importing
{
    /// <summary>The kind of a <see cref="StatementToken"/>.</summary>
    public enum StatementTokenType
    {
        Whitespace,
        Comment,
        AssignmentSymbol,
        EndOfStatementSymbol,
        AlternationOperator,
        ConcatenationOperator,
        ConjunctionOperator,
        NegationOperator,
        RepetitionOperator,
        BlockSymbol,
        GroupingBlockSymbol,
        OptionalBlockSymbol,
        RepetitionBlockSymbol,
        SpecialSequenceSymbol,
        LiteralString,
        Integer,
        TerminalSymbolDeclaration,
        NonTerminalSymbolDeclaration,
        TerminalSymbolReference,
        NonTerminalSymbolReference,
        Invalid
    }

    /// <summary>The special sequences of the dialect.</summary>
    public enum SpecialSequenceType
    {
        IgnoreCase,
        RegularExpression
    }

    /// <summary>The symbols of the EBNF notation the importer reads.</summary>
    public class GrammarNotation
    {
        public GrammarNotation()
        {
            this.AssignmentSymbol = "=";
            this.EndOfStatementSymbol = ";";
            this.AlternationOperatorSymbol = "|";
            this.ConcatenationOperatorSymbol = ",";
            this.ConjunctionOperatorSymbol = "&";
            this.NegationOperatorSymbol = "-";
            this.RepetitionOperatorSymbol = "*";
            this.GroupingBlockOpeningSymbol = "(";
            this.GroupingBlockClosingSymbol = ")";
            this.OptionalBlockOpeningSymbol = "[";
            this.OptionalBlockClosingSymbol = "]";
            this.RepetitionBlockOpeningSymbol = "{";
            this.RepetitionBlockClosingSymbol = "}";
            this.CommentBlockOpeningSymbol = "(*";
            this.CommentBlockClosingSymbol = "*)";
            this.QuoteSymbol = "\"";
            this.SpecialSequenceSymbol = "?";
        }

        /// <summary>Separates a statement's name from its definition ("=").</summary>
        public string AssignmentSymbol { get; set; }

        /// <summary>Ends a statement (";").</summary>
        public string EndOfStatementSymbol { get; set; }

        /// <summary>Separates alternatives ("|").</summary>
        public string AlternationOperatorSymbol { get; set; }

        /// <summary>Separates the parts of a sequence (",").</summary>
        public string ConcatenationOperatorSymbol { get; set; }

        /// <summary>Both sides must match the same text ("&amp;").</summary>
        public string ConjunctionOperatorSymbol { get; set; }

        /// <summary>The left side, unless the right side matches the same text ("-").</summary>
        public string NegationOperatorSymbol { get; set; }

        /// <summary>A fixed number of repetitions, as in 3 * x ("*").</summary>
        public string RepetitionOperatorSymbol { get; set; }

        /// <summary>Opens a group ("(").</summary>
        public string GroupingBlockOpeningSymbol { get; set; }

        /// <summary>Closes a group (")").</summary>
        public string GroupingBlockClosingSymbol { get; set; }

        /// <summary>Opens an optional part ("[").</summary>
        public string OptionalBlockOpeningSymbol { get; set; }

        /// <summary>Closes an optional part ("]").</summary>
        public string OptionalBlockClosingSymbol { get; set; }

        /// <summary>Opens a part repeated zero or more times ("{").</summary>
        public string RepetitionBlockOpeningSymbol { get; set; }

        /// <summary>Closes a part repeated zero or more times ("}").</summary>
        public string RepetitionBlockClosingSymbol { get; set; }

        /// <summary>Opens a comment ("(*").</summary>
        public string CommentBlockOpeningSymbol { get; set; }

        /// <summary>Closes a comment ("*)").</summary>
        public string CommentBlockClosingSymbol { get; set; }

        /// <summary>Opens and closes a literal; doubled inside a literal it stands for itself ("\"").</summary>
        public string QuoteSymbol { get; set; }

        /// <summary>Opens and closes a special sequence such as ?IgnoreCase? ("?").</summary>
        public string SpecialSequenceSymbol { get; set; }
    }

    /// <summary>A piece of an EBNF script; the tokens of a script cover all of its text.</summary>
    public class StatementToken
    {
        internal StatementToken(string text, int characterPosition, StatementTokenType tokenType)
        {
            this.Text = text;
            this.CharacterPosition = characterPosition;
            this.TokenType = tokenType;
        }

        /// <summary>The token's text.</summary>
        public string Text { get; private set; }

        /// <summary>Zero-based position of the first character.</summary>
        public int CharacterPosition { get; private set; }

        /// <summary>Number of characters.</summary>
        public int Length
        {
            get { return this.Text.Length; }
        }

        /// <summary>The kind of token.</summary>
        public StatementTokenType TokenType { get; private set; }

        /// <summary>True for whitespace.</summary>
        public bool IsWhitespace
        {
            get { return this.TokenType == StatementTokenType.Whitespace; }
        }

        /// <summary>The symbol declared by the statement holding the token, if any.</summary>
        internal Symbol StatementSymbol;

        public override string ToString()
        {
            return this.Text;
        }
    }

    /// <summary>The assignment symbol of a statement.</summary>
    public class AssignmentToken : StatementToken
    {
        internal AssignmentToken(string text, int characterPosition)
            : base(text, characterPosition, StatementTokenType.AssignmentSymbol)
        {
        }
    }

    /// <summary>An opening or closing grouping, optional or repetition symbol.</summary>
    public class BlockSymbol : StatementToken
    {
        internal BlockSymbol(string text, int characterPosition)
            : base(text, characterPosition, StatementTokenType.BlockSymbol)
        {
        }
    }

    /// <summary>A comment, delimiters included.</summary>
    public class CommentBlock : StatementToken
    {
        internal CommentBlock(string text, int characterPosition)
            : base(text, characterPosition, StatementTokenType.Comment)
        {
        }
    }

    /// <summary>A special sequence such as ?IgnoreCase?, delimiters included.</summary>
    public class SpecialSequence : StatementToken
    {
        internal SpecialSequence(string text, int characterPosition)
            : base(text, characterPosition, StatementTokenType.SpecialSequenceSymbol)
        {
        }

        /// <summary>The text of a special sequence in the importer's notation, e.g. "?IgnoreCase?".</summary>
        public static string ToString(GrammarImporter importer, SpecialSequenceType type)
        {
            string symbol = importer.Notation.SpecialSequenceSymbol;
            return symbol + type.ToString() + symbol;
        }
    }

    /// <summary>A literal inside a non-terminal statement (an unnamed terminal symbol).</summary>
    public class LiteralStringToken : StatementToken
    {
        internal LiteralStringToken(string text, int characterPosition)
            : base(text, characterPosition, StatementTokenType.LiteralString)
        {
        }
    }

    /// <summary>A token that names or declares a symbol.</summary>
    public class SymbolToken : StatementToken
    {
        internal SymbolToken(string text, int characterPosition, StatementTokenType tokenType, Symbol symbol)
            : base(text, characterPosition, tokenType)
        {
            this.Symbol = symbol;
        }

        /// <summary>The symbol named or declared.</summary>
        public Symbol Symbol { get; private set; }
    }

    /// <summary>A reference to a terminal symbol, or the literal of a terminal statement.</summary>
    public class TerminalSymbolToken : SymbolToken
    {
        internal TerminalSymbolToken(string text, int characterPosition, StatementTokenType tokenType, TerminalSymbol symbol, bool fromReference)
            : base(text, characterPosition, tokenType, symbol)
        {
            this.FromReference = fromReference;
        }

        /// <summary>The terminal symbol.</summary>
        public TerminalSymbol TerminalSymbol
        {
            get { return (TerminalSymbol)this.Symbol; }
        }

        /// <summary>True for a name used on the right of a statement; false for a terminal statement's literal.</summary>
        public bool FromReference { get; private set; }
    }

    /// <summary>A reference to a non-terminal symbol.</summary>
    public class NonTerminalSymbolToken : SymbolToken
    {
        internal NonTerminalSymbolToken(string text, int characterPosition, StatementTokenType tokenType, NonTerminalSymbol symbol)
            : base(text, characterPosition, tokenType, symbol)
        {
        }

        /// <summary>The non-terminal symbol.</summary>
        public NonTerminalSymbol NonTerminalSymbol
        {
            get { return (NonTerminalSymbol)this.Symbol; }
        }
    }

    /// <summary>The name on the left of a non-terminal statement.</summary>
    public class NonTerminalSymbolDeclaration : NonTerminalSymbolToken
    {
        internal NonTerminalSymbolDeclaration(string text, int characterPosition, NonTerminalSymbol symbol)
            : base(text, characterPosition, StatementTokenType.NonTerminalSymbolDeclaration, symbol)
        {
        }
    }

    /// <summary>An error found while importing a script.</summary>
    public class ImportError : IErrorToken
    {
        internal ImportError(string text, int characterPosition, string description)
        {
            this.Text = text;
            this.CharacterPosition = characterPosition;
            this.Description = description;
        }

        /// <summary>Where the error starts.</summary>
        public int CharacterPosition { get; private set; }

        /// <summary>The text in error (may be empty).</summary>
        public string Text { get; private set; }

        /// <summary>What went wrong and where.</summary>
        public string Description { get; private set; }

        public override string ToString()
        {
            return this.Description;
        }
    }

    /// <summary>The outcome of importing a script.</summary>
    public class ImportResult
    {
        internal ImportResult(IList<ImportError> errors)
        {
            this.Errors = new ReadOnlyCollection<ImportError>(errors);
        }

        /// <summary>The errors in text order.</summary>
        public ReadOnlyCollection<ImportError> Errors { get; private set; }

        /// <summary>True when there are no errors.</summary>
        public bool Success
        {
            get { return this.Errors.Count == 0; }
        }
    }

    /// <summary>Imports EBNF scripts, written in its <see cref="Notation"/>, into a <see cref="Grammar"/>.</summary>
    public class GrammarImporter
    {
        private List<StatementToken> tokens = new List<StatementToken>();
        private Grammar grammar = new Grammar();

        public GrammarImporter()
        {
            this.Notation = new GrammarNotation();
        }

        /// <summary>The notation scripts are read in.</summary>
        public GrammarNotation Notation { get; private set; }

        /// <summary>The line break of scripts ("\n", as a RichTextBox has it).</summary>
        public string NewLine
        {
            get { return "\n"; }
        }

        /// <summary>The tokens of the last script loaded, covering all its text in order.</summary>
        public List<StatementToken> Tokens
        {
            get { return this.tokens; }
        }

        /// <summary>The grammar built from the last script loaded.</summary>
        public Grammar Grammar
        {
            get { return this.grammar; }
        }

        /// <summary>Imports a script; <see cref="Tokens"/> and <see cref="Grammar"/> then describe it.</summary>
        public ImportResult Load(string text)
        {
            ScriptReader reader = new ScriptReader(this.Notation, text);
            reader.Read();
            this.grammar = reader.Grammar;
            this.tokens = reader.Tokens;
            return new ImportResult(reader.Errors);
        }

        /// <summary>The token holding <paramref name="position"/>; at the very end of the text, the last token.</summary>
        public StatementToken FindToken(int position)
        {
            Symbol symbol;
            return this.FindToken(position, out symbol);
        }

        /// <summary>The token holding <paramref name="position"/>, and the symbol declared by the statement holding it.</summary>
        public StatementToken FindToken(int position, out Symbol symbol)
        {
            symbol = null;
            List<StatementToken> list = this.tokens;
            if (list.Count == 0 || position < 0)
                return null;
            StatementToken found = null;
            int lo = 0, hi = list.Count - 1;
            while (lo <= hi)
            {
                int mid = (lo + hi) / 2;
                StatementToken t = list[mid];
                if (position < t.CharacterPosition)
                    hi = mid - 1;
                else if (position >= t.CharacterPosition + t.Length)
                    lo = mid + 1;
                else
                {
                    found = t;
                    break;
                }
            }
            if (found == null)
            {
                StatementToken last = list[list.Count - 1];
                if (position != last.CharacterPosition + last.Length)
                    return null;
                found = last;
            }
            symbol = found.StatementSymbol;
            return found;
        }

        /// <summary>The name token on the left of the statement declaring <paramref name="symbol"/>, or null.</summary>
        public SymbolToken FindSymbolDeclaration(Symbol symbol)
        {
            if (symbol == null)
                return null;
            foreach (StatementToken t in this.tokens)
            {
                SymbolToken s = t as SymbolToken;
                if (s != null && s.Symbol == symbol &&
                    (s.TokenType == StatementTokenType.NonTerminalSymbolDeclaration || s.TokenType == StatementTokenType.TerminalSymbolDeclaration))
                    return s;
            }
            return null;
        }
    }
}
