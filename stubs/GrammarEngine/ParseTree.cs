// Stand-in for the grammar engine the samples were written against, written from its callers:
// the result of parsing text with a grammar (tokens, errors and the tree of parse nodes).
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Infragistics.SyntaxParsing
{
    /// <summary>An error found in a piece of text.</summary>
    public interface IErrorToken
    {
        /// <summary>Where the error starts.</summary>
        int CharacterPosition { get; }

        /// <summary>The text in error (may be empty, e.g. at the end of the text).</summary>
        string Text { get; }

        /// <summary>What went wrong and where.</summary>
        string Description { get; }
    }

    /// <summary>A span of text.</summary>
    public abstract class TokenBase
    {
        internal TokenBase(string text, int characterPosition)
        {
            this.Text = text;
            this.CharacterPosition = characterPosition;
        }

        /// <summary>The text of the token.</summary>
        public string Text { get; private set; }

        /// <summary>Zero-based position of the first character.</summary>
        public int CharacterPosition { get; private set; }

        /// <summary>Number of characters.</summary>
        public int Length
        {
            get { return this.Text.Length; }
        }

        public override string ToString()
        {
            return this.Text;
        }
    }

    /// <summary>
    /// A token of a parse tree. Instances of this class itself span the text of a non-terminal
    /// node; scanned text is a <see cref="Token"/> or an <see cref="ErrorToken"/>.
    /// </summary>
    public class ParseTreeTokenBase : TokenBase
    {
        internal ParseTreeTokenBase(string text, int characterPosition, TerminalSymbol terminalSymbol)
            : base(text, characterPosition)
        {
            this.TerminalSymbol = terminalSymbol;
        }

        /// <summary>The terminal symbol the text matched, or null (whitespace, non-terminal spans, unrecognised text).</summary>
        public TerminalSymbol TerminalSymbol { get; private set; }
    }

    /// <summary>Scanned text: a terminal symbol's match, or whitespace (no terminal symbol).</summary>
    public class Token : ParseTreeTokenBase
    {
        internal Token(string text, int characterPosition, TerminalSymbol terminalSymbol)
            : base(text, characterPosition, terminalSymbol)
        {
        }
    }

    /// <summary>Text no terminal symbol matches, or the token at which parsing failed.</summary>
    public class ErrorToken : ParseTreeTokenBase, IErrorToken
    {
        internal ErrorToken(string text, int characterPosition, TerminalSymbol terminalSymbol, string description)
            : base(text, characterPosition, terminalSymbol)
        {
            this.Description = description;
        }

        /// <summary>What went wrong and where, e.g. "Unexpected 'from' at line 1, column 8".</summary>
        public string Description { get; private set; }

        public override string ToString()
        {
            return this.Description;
        }
    }

    /// <summary>A read-only list of parse nodes.</summary>
    public class ParseNodesCollection : ReadOnlyCollection<ParseNode>
    {
        internal ParseNodesCollection(IList<ParseNode> nodes)
            : base(nodes)
        {
        }
    }

    /// <summary>
    /// A node of a parse tree: a non-terminal symbol (with child nodes), a token, or an error.
    /// </summary>
    public class ParseNode
    {
        internal ParseNode(ParseTreeTokenBase token, Symbol symbol, SyntaxRuleBase rule, IList<ParseNode> nodes)
        {
            this.Token = token;
            this.Symbol = symbol;
            this.Rule = rule;
            this.Nodes = new ParseNodesCollection(nodes);
        }

        /// <summary>The text of the node: a <see cref="SyntaxParsing.Token"/> for a leaf, an <see cref="ErrorToken"/> for an error, else a span.</summary>
        public ParseTreeTokenBase Token { get; private set; }

        /// <summary>The node's symbol (null for an error).</summary>
        public Symbol Symbol { get; private set; }

        /// <summary>A <see cref="NonTerminalRule"/> or <see cref="TerminalRule"/> (null for an error).</summary>
        public SyntaxRuleBase Rule { get; private set; }

        /// <summary>Child nodes (only non-terminal nodes have any).</summary>
        public ParseNodesCollection Nodes { get; private set; }

        public override string ToString()
        {
            return this.Symbol != null ? this.Symbol.Name : this.Token.ToString();
        }
    }

    /// <summary>The result of <see cref="Grammar.Parse"/>.</summary>
    public class ParseTree
    {
        internal ParseTree(IList<ParseTreeTokenBase> tokens, IList<ErrorToken> errors, IList<ParseNode> nodes)
        {
            this.Tokens = new ReadOnlyCollection<ParseTreeTokenBase>(tokens);
            this.Errors = new ReadOnlyCollection<ErrorToken>(errors);
            this.Nodes = new ParseNodesCollection(nodes);
        }

        /// <summary>Every token in text order, whitespace and errors included; together they are the whole text.</summary>
        public ReadOnlyCollection<ParseTreeTokenBase> Tokens { get; private set; }

        /// <summary>The errors in text order.</summary>
        public ReadOnlyCollection<ErrorToken> Errors { get; private set; }

        /// <summary>On success one node for the start symbol; otherwise one node per error.</summary>
        public ParseNodesCollection Nodes { get; private set; }

        /// <summary>True when there are errors.</summary>
        public bool HasErrors
        {
            get { return this.Errors.Count > 0; }
        }
    }
}
