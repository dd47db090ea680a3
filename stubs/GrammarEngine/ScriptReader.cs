// Stand-in for the grammar engine the samples were written against, written from its callers:
// reads an EBNF script into statement tokens, import errors and a grammar.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Infragistics.SyntaxParsing.Importing
{
    /// <summary>Does the work of <see cref="GrammarImporter.Load"/> for one script.</summary>
    internal class ScriptReader
    {
        private enum Kind { Whitespace, Comment, Literal, Special, Name, Integer, Operator, Invalid }

        private enum Op { Assign, End, Alt, Concat, Conj, Neg, Times, GroupOpen, GroupClose, OptOpen, OptClose, RepOpen, RepClose }

        /// <summary>A piece of the script before its role in a statement is known.</summary>
        private class Lexeme
        {
            public Kind Kind;
            public Op Op;
            public string Text;
            public int Pos;
            public int Index;
            public string Value;
            public Symbol Symbol;
            public Symbol Owner;
            public StatementToken Token;
            public bool Is(Op op) { return this.Kind == Kind.Operator && this.Op == op; }
        }

        private class Statement
        {
            public List<Lexeme> Items = new List<Lexeme>();
            public bool HasEnd;
            public bool IsDeclaration;
            public bool IsTerminal;
            public bool IsDuplicate;
            public Symbol Symbol;
            public List<Lexeme> Body;
        }

        private class SyntaxError : Exception
        {
            public readonly Lexeme At;
            public SyntaxError(Lexeme at, string message) : base(message) { this.At = at; }
        }

        private readonly GrammarNotation notation;
        private readonly string text;
        private readonly List<Lexeme> lexemes = new List<Lexeme>();
        private readonly List<ImportError> errors = new List<ImportError>();
        private readonly Dictionary<string, Symbol> declared = new Dictionary<string, Symbol>();
        private readonly Dictionary<string, NonTerminalSymbol> undefined = new Dictionary<string, NonTerminalSymbol>();
        private readonly Dictionary<string, TerminalSymbol> unnamed = new Dictionary<string, TerminalSymbol>();
        private readonly List<KeyValuePair<int, TerminalSymbol>> terminals = new List<KeyValuePair<int, TerminalSymbol>>();
        private readonly List<NonTerminalSymbol> nonTerminals = new List<NonTerminalSymbol>();

        internal ScriptReader(GrammarNotation notation, string text)
        {
            this.notation = notation;
            this.text = text ?? string.Empty;
        }

        internal List<StatementToken> Tokens { get; private set; }
        internal Grammar Grammar { get; private set; }
        internal List<ImportError> Errors { get; private set; }

        internal void Read()
        {
            this.Lex();
            List<Statement> statements = this.SplitStatements();
            foreach (Statement s in statements)
                this.Declare(s);
            this.Classify(statements);
            foreach (Statement s in statements)
                this.BuildRules(s);
            this.CheckLeftRecursion();

            NonTerminalSymbol start = this.nonTerminals.FirstOrDefault();
            if (start != null)
                start.IsStartSymbol = true;
            this.Grammar = new Grammar();
            this.Grammar.Initialize(start, this.terminals.OrderBy(p => p.Key).Select(p => p.Value).ToList(), this.nonTerminals);
            this.Tokens = this.lexemes.Select(l => l.Token).ToList();
            this.Errors = this.errors.OrderBy(e => e.CharacterPosition).ToList();
        }

        private void Error(Lexeme at, string description)
        {
            this.errors.Add(new ImportError(at.Text, at.Pos, description));
        }

        #region Lexing

        private bool StartsWith(int pos, string symbol)
        {
            return !string.IsNullOrEmpty(symbol) && string.CompareOrdinal(this.text, pos, symbol, 0, symbol.Length) == 0 && pos + symbol.Length <= this.text.Length;
        }

        private Lexeme Add(Kind kind, int start, int end)
        {
            Lexeme l = new Lexeme { Kind = kind, Pos = start, Text = this.text.Substring(start, end - start), Index = this.lexemes.Count };
            this.lexemes.Add(l);
            return l;
        }

        private void Lex()
        {
            GrammarNotation n = this.notation;
            var ops = new[]
            {
                Tuple.Create(n.AssignmentSymbol, Op.Assign), Tuple.Create(n.EndOfStatementSymbol, Op.End),
                Tuple.Create(n.AlternationOperatorSymbol, Op.Alt), Tuple.Create(n.ConcatenationOperatorSymbol, Op.Concat),
                Tuple.Create(n.ConjunctionOperatorSymbol, Op.Conj), Tuple.Create(n.NegationOperatorSymbol, Op.Neg),
                Tuple.Create(n.RepetitionOperatorSymbol, Op.Times),
                Tuple.Create(n.GroupingBlockOpeningSymbol, Op.GroupOpen), Tuple.Create(n.GroupingBlockClosingSymbol, Op.GroupClose),
                Tuple.Create(n.OptionalBlockOpeningSymbol, Op.OptOpen), Tuple.Create(n.OptionalBlockClosingSymbol, Op.OptClose),
                Tuple.Create(n.RepetitionBlockOpeningSymbol, Op.RepOpen), Tuple.Create(n.RepetitionBlockClosingSymbol, Op.RepClose)
            };
            string text = this.text;
            int i = 0;
            while (i < text.Length)
            {
                int j = i;
                char c = text[i];
                if (char.IsWhiteSpace(c))
                {
                    while (j < text.Length && char.IsWhiteSpace(text[j]))
                        j++;
                    this.Add(Kind.Whitespace, i, j);
                }
                else if (this.StartsWith(i, n.CommentBlockOpeningSymbol))
                {
                    int close = string.IsNullOrEmpty(n.CommentBlockClosingSymbol) ? -1 :
                        text.IndexOf(n.CommentBlockClosingSymbol, i + n.CommentBlockOpeningSymbol.Length, StringComparison.Ordinal);
                    j = close < 0 ? text.Length : close + n.CommentBlockClosingSymbol.Length;
                    Lexeme l = this.Add(Kind.Comment, i, j);
                    if (close < 0)
                        this.Error(l, "Unterminated comment");
                }
                else if (this.StartsWith(i, n.QuoteSymbol))
                {
                    string q = n.QuoteSymbol;
                    StringBuilder value = new StringBuilder();
                    bool terminated = false;
                    j = i + q.Length;
                    while (j < text.Length && text[j] != '\n')
                    {
                        if (this.StartsWith(j, q))
                        {
                            j += q.Length;
                            if (!this.StartsWith(j, q))
                            {
                                terminated = true;
                                break;
                            }
                            j += q.Length;
                            value.Append(q);
                        }
                        else
                            value.Append(text[j++]);
                    }
                    Lexeme l = this.Add(Kind.Literal, i, j);
                    l.Value = value.ToString();
                    if (!terminated)
                        this.Error(l, "Unterminated literal");
                }
                else if (this.StartsWith(i, n.SpecialSequenceSymbol))
                {
                    string s = n.SpecialSequenceSymbol;
                    j = i + s.Length;
                    while (j < text.Length && text[j] != '\n' && !this.StartsWith(j, s))
                        j++;
                    bool terminated = this.StartsWith(j, s);
                    string content = text.Substring(i + s.Length, j - i - s.Length).Trim();
                    if (terminated)
                        j += s.Length;
                    Lexeme l = this.Add(Kind.Special, i, j);
                    l.Value = content;
                    if (!terminated)
                        this.Error(l, "Unterminated special sequence");
                    else if (ParseSpecial(content) == null)
                        this.Error(l, string.Format("Unknown special sequence '{0}'", content));
                }
                else
                {
                    int opLength = 0;
                    Op op = Op.Assign;
                    foreach (var candidate in ops)
                    {
                        if (this.StartsWith(i, candidate.Item1) && candidate.Item1.Length > opLength)
                        {
                            opLength = candidate.Item1.Length;
                            op = candidate.Item2;
                        }
                    }
                    Kind kind = Kind.Invalid;
                    if (char.IsLetter(c))
                    {
                        kind = Kind.Name;
                        while (j < text.Length && (char.IsLetterOrDigit(text[j]) || text[j] == '_'))
                            j++;
                    }
                    else if (char.IsDigit(c))
                    {
                        kind = Kind.Integer;
                        while (j < text.Length && char.IsDigit(text[j]))
                            j++;
                    }
                    if (opLength > 0 && opLength >= j - i)
                        this.Add(Kind.Operator, i, i + opLength).Op = op;
                    else if (kind != Kind.Invalid)
                        this.Add(kind, i, j);
                    else
                        this.Error(this.Add(Kind.Invalid, i, i + 1), string.Format("Unexpected character '{0}'", c));
                }
                i = this.lexemes[this.lexemes.Count - 1].Pos + this.lexemes[this.lexemes.Count - 1].Text.Length;
            }
        }

        private static TerminalSymbolComparison? ParseSpecial(string content)
        {
            if (string.Equals(content, SpecialSequenceType.IgnoreCase.ToString(), StringComparison.OrdinalIgnoreCase))
                return TerminalSymbolComparison.CaseInsensitive;
            if (string.Equals(content, SpecialSequenceType.RegularExpression.ToString(), StringComparison.OrdinalIgnoreCase))
                return TerminalSymbolComparison.RegularExpression;
            return null;
        }

        #endregion

        #region Statements and symbols

        /// <summary>
        /// A statement ends at the end-of-statement symbol, or (when that is missing) just before a
        /// name followed by the assignment symbol.
        /// </summary>
        private List<Statement> SplitStatements()
        {
            List<Lexeme> significant = this.lexemes.Where(l => l.Kind != Kind.Whitespace && l.Kind != Kind.Comment && l.Kind != Kind.Invalid).ToList();
            List<Statement> statements = new List<Statement>();
            Statement current = null;
            for (int k = 0; k < significant.Count; k++)
            {
                Lexeme l = significant[k];
                bool startsDeclaration = l.Kind == Kind.Name && k + 1 < significant.Count && significant[k + 1].Is(Op.Assign);
                if (current != null && startsDeclaration)
                    current = null;
                if (current == null)
                    statements.Add(current = new Statement());
                current.Items.Add(l);
                if (l.Is(Op.End))
                {
                    current.HasEnd = true;
                    current = null;
                }
            }

            foreach (Statement s in statements)
            {
                List<Lexeme> items = s.Items;
                s.IsDeclaration = items.Count > 1 && items[0].Kind == Kind.Name && items[1].Is(Op.Assign);
                if (!s.IsDeclaration)
                {
                    if (items[0].Kind == Kind.Name)
                        this.Error(items[0], string.Format("Expected '{0}' after '{1}'", this.notation.AssignmentSymbol, items[0].Text));
                    else
                        this.Error(items[0], string.Format("Expected a symbol name but found '{0}'", items[0].Text));
                    continue;
                }
                s.Body = items.GetRange(2, items.Count - 2 - (s.HasEnd ? 1 : 0));
                s.IsTerminal = s.Body.Count > 0 && s.Body[s.Body.Count - 1].Kind == Kind.Literal &&
                    s.Body.Take(s.Body.Count - 1).All(l => l.Kind == Kind.Special);
                if (!s.HasEnd)
                {
                    Lexeme last = items[items.Count - 1];
                    this.Error(last, string.Format("Missing '{0}' after '{1}'", this.notation.EndOfStatementSymbol, last.Text));
                }
            }
            return statements;
        }

        private void Declare(Statement s)
        {
            if (!s.IsDeclaration)
                return;
            Lexeme name = s.Items[0];
            Symbol existing;
            if (this.declared.TryGetValue(name.Text, out existing))
            {
                this.Error(name, string.Format("'{0}' is already declared", name.Text));
                s.Symbol = existing;
                s.IsDuplicate = true;
                return;
            }
            if (!s.IsTerminal)
            {
                NonTerminalSymbol nts = new NonTerminalSymbol(name.Text);
                this.nonTerminals.Add(nts);
                s.Symbol = nts;
            }
            else
            {
                Lexeme literal = s.Body[s.Body.Count - 1];
                TerminalSymbolComparison comparison = TerminalSymbolComparison.CaseSensitive;
                for (int k = 0; k < s.Body.Count - 1; k++)
                {
                    if (k > 0)
                        this.Error(s.Body[k], "Only one special sequence may precede a literal");
                    else
                        comparison = ParseSpecial(s.Body[k].Value) ?? comparison;
                }
                s.Symbol = this.CreateTerminal(name.Text, literal, comparison, true, name.Pos);
            }
            this.declared.Add(name.Text, s.Symbol);
        }

        private TerminalSymbol CreateTerminal(string name, Lexeme literal, TerminalSymbolComparison comparison, bool named, int position)
        {
            TerminalSymbol ts = new TerminalSymbol(name, literal.Value, comparison, named);
            if (literal.Value.Length == 0)
                this.Error(literal, "A literal may not be empty");
            else if (comparison == TerminalSymbolComparison.RegularExpression)
            {
                try
                {
                    new Regex(literal.Value);
                    ts.Regex = new Regex(@"\G(?:" + literal.Value + ")", RegexOptions.CultureInvariant);
                }
                catch (ArgumentException e)
                {
                    this.Error(literal, "Invalid regular expression: " + e.Message);
                }
            }
            this.terminals.Add(new KeyValuePair<int, TerminalSymbol>(position, ts));
            return ts;
        }

        /// <summary>Gives every lexeme its statement token, and every name its symbol.</summary>
        private void Classify(List<Statement> statements)
        {
            foreach (Statement s in statements)
            {
                for (int k = 0; k < s.Items.Count; k++)
                {
                    Lexeme l = s.Items[k];
                    if (l.Kind == Kind.Name)
                    {
                        if (k == 0 && s.IsDeclaration)
                        {
                            l.Symbol = s.Symbol;
                            l.Token = s.Symbol is NonTerminalSymbol
                                ? new NonTerminalSymbolDeclaration(l.Text, l.Pos, (NonTerminalSymbol)s.Symbol)
                                : new SymbolToken(l.Text, l.Pos, StatementTokenType.TerminalSymbolDeclaration, s.Symbol);
                            continue;
                        }
                        Symbol symbol;
                        if (!this.declared.TryGetValue(l.Text, out symbol))
                        {
                            NonTerminalSymbol placeholder;
                            if (!this.undefined.TryGetValue(l.Text, out placeholder))
                                this.undefined.Add(l.Text, placeholder = new NonTerminalSymbol(l.Text));
                            symbol = placeholder;
                            this.Error(l, string.Format("'{0}' is not declared", l.Text));
                        }
                        l.Symbol = symbol;
                        l.Token = symbol is TerminalSymbol
                            ? (StatementToken)new TerminalSymbolToken(l.Text, l.Pos, StatementTokenType.TerminalSymbolReference, (TerminalSymbol)symbol, true)
                            : new NonTerminalSymbolToken(l.Text, l.Pos, StatementTokenType.NonTerminalSymbolReference, (NonTerminalSymbol)symbol);
                    }
                    else if (l.Kind == Kind.Literal && s.IsTerminal && k == s.Items.Count - (s.HasEnd ? 2 : 1) && s.Symbol is TerminalSymbol)
                        l.Token = new TerminalSymbolToken(l.Text, l.Pos, StatementTokenType.LiteralString, (TerminalSymbol)s.Symbol, false);
                }
                if (s.Symbol != null)
                {
                    for (int k = s.Items[0].Index; k <= s.Items[s.Items.Count - 1].Index; k++)
                        this.lexemes[k].Owner = s.Symbol;
                }
            }

            foreach (Lexeme l in this.lexemes)
            {
                if (l.Token != null)
                    continue;
                switch (l.Kind)
                {
                    case Kind.Whitespace: l.Token = new StatementToken(l.Text, l.Pos, StatementTokenType.Whitespace); break;
                    case Kind.Comment: l.Token = new CommentBlock(l.Text, l.Pos); break;
                    case Kind.Literal: l.Token = new LiteralStringToken(l.Text, l.Pos); break;
                    case Kind.Special: l.Token = new SpecialSequence(l.Text, l.Pos); break;
                    case Kind.Integer: l.Token = new StatementToken(l.Text, l.Pos, StatementTokenType.Integer); break;
                    case Kind.Invalid: l.Token = new StatementToken(l.Text, l.Pos, StatementTokenType.Invalid); break;
                    case Kind.Operator:
                        if (l.Op == Op.Assign)
                            l.Token = new AssignmentToken(l.Text, l.Pos);
                        else if (l.Op >= Op.GroupOpen)
                            l.Token = new BlockSymbol(l.Text, l.Pos);
                        else
                            l.Token = new StatementToken(l.Text, l.Pos, OperatorTokenType(l.Op));
                        break;
                }
            }
            foreach (Lexeme l in this.lexemes)
                l.Token.StatementSymbol = l.Owner;
        }

        private static StatementTokenType OperatorTokenType(Op op)
        {
            switch (op)
            {
                case Op.End: return StatementTokenType.EndOfStatementSymbol;
                case Op.Alt: return StatementTokenType.AlternationOperator;
                case Op.Concat: return StatementTokenType.ConcatenationOperator;
                case Op.Conj: return StatementTokenType.ConjunctionOperator;
                case Op.Neg: return StatementTokenType.NegationOperator;
                default: return StatementTokenType.RepetitionOperator;
            }
        }

        #endregion
        #region Rules

        private void BuildRules(Statement s)
        {
            NonTerminalSymbol nts = s.Symbol as NonTerminalSymbol;
            if (!s.IsDeclaration || s.IsDuplicate || nts == null)
                return;
            RuleParser parser = new RuleParser(this, s);
            try
            {
                SyntaxRuleBase root = parser.Alternation();
                if (parser.Position < s.Body.Count)
                    throw new SyntaxError(s.Body[parser.Position], string.Format("Unexpected '{0}'", s.Body[parser.Position].Text));
                nts.Rules = new SyntaxRulesCollection(new[] { root });
            }
            catch (SyntaxError e)
            {
                this.Error(e.At, e.Message);
            }
        }

        /// <summary>Recursive descent over a statement's definition; precedence from loosest: | &amp; , - and n *.</summary>
        private class RuleParser
        {
            private readonly ScriptReader reader;
            private readonly Statement statement;
            private readonly List<Lexeme> body;
            public int Position;

            public RuleParser(ScriptReader reader, Statement statement)
            {
                this.reader = reader;
                this.statement = statement;
                this.body = statement.Body;
            }

            private Lexeme Peek(int offset = 0)
            {
                return this.Position + offset < this.body.Count ? this.body[this.Position + offset] : null;
            }

            private SyntaxRuleBase List(SyntaxRuleType type, Op op, Func<SyntaxRuleBase> next)
            {
                List<SyntaxRuleBase> rules = new List<SyntaxRuleBase> { next() };
                while (this.Peek() != null && this.Peek().Is(op))
                {
                    this.Position++;
                    rules.Add(next());
                }
                return rules.Count == 1 ? rules[0] : new SyntaxRule(type, rules);
            }

            public SyntaxRuleBase Alternation()
            {
                return this.List(SyntaxRuleType.Alternation, Op.Alt, this.Conjunction);
            }

            private SyntaxRuleBase Conjunction()
            {
                return this.List(SyntaxRuleType.Conjunction, Op.Conj, this.Concatenation);
            }

            private SyntaxRuleBase Concatenation()
            {
                return this.List(SyntaxRuleType.Concatenation, Op.Concat, this.Negation);
            }

            private SyntaxRuleBase Negation()
            {
                SyntaxRuleBase rule = this.Factor();
                while (this.Peek() != null && this.Peek().Is(Op.Neg))
                {
                    this.Position++;
                    rule = new SyntaxRule(SyntaxRuleType.Negation, new[] { rule, this.Factor() });
                }
                return rule;
            }

            private SyntaxRuleBase Factor()
            {
                Lexeme count = this.Peek();
                if (count == null || count.Kind != Kind.Integer)
                    return this.Primary();
                this.Position++;
                this.Expect(Op.Times, this.reader.notation.RepetitionOperatorSymbol);
                int n;
                if (!int.TryParse(count.Text, out n) || n < 1 || n > 1000)
                    throw new SyntaxError(count, "A repetition count must be from 1 to 1000");
                SyntaxRuleBase rule = this.Primary();
                return n == 1 ? rule : new SyntaxRule(SyntaxRuleType.Concatenation, Enumerable.Repeat(rule, n).ToList());
            }

            private SyntaxRuleBase Primary()
            {
                Lexeme l = this.Peek();
                if (l == null)
                    throw this.Expected("a symbol name, literal or block");
                this.Position++;
                GrammarNotation n = this.reader.notation;
                switch (l.Kind)
                {
                    case Kind.Name:
                        TerminalSymbol ts = l.Symbol as TerminalSymbol;
                        return ts != null ? (SyntaxRuleBase)new TerminalRule(ts) : new NonTerminalRule((NonTerminalSymbol)l.Symbol);
                    case Kind.Literal:
                        TerminalSymbol literal;
                        if (!this.reader.unnamed.TryGetValue(l.Value, out literal))
                            this.reader.unnamed.Add(l.Value, literal = this.reader.CreateTerminal(l.Value, l, TerminalSymbolComparison.CaseSensitive, false, l.Pos));
                        return new TerminalRule(literal);
                    case Kind.Special:
                        throw new SyntaxError(l, "A special sequence may only come before the literal of a terminal statement");
                    case Kind.Operator:
                        SyntaxRuleBase inner;
                        switch (l.Op)
                        {
                            case Op.GroupOpen:
                                inner = this.Alternation();
                                this.Expect(Op.GroupClose, n.GroupingBlockClosingSymbol);
                                return inner;
                            case Op.OptOpen:
                                inner = this.Alternation();
                                this.Expect(Op.OptClose, n.OptionalBlockClosingSymbol);
                                return new SyntaxRule(SyntaxRuleType.Optional, new[] { inner });
                            case Op.RepOpen:
                                inner = this.Alternation();
                                this.Expect(Op.RepClose, n.RepetitionBlockClosingSymbol);
                                return new SyntaxRule(SyntaxRuleType.Repetition, new[] { inner });
                        }
                        break;
                }
                this.Position--;
                throw this.Expected("a symbol name, literal or block");
            }

            private void Expect(Op op, string symbol)
            {
                Lexeme l = this.Peek();
                if (l == null || !l.Is(op))
                    throw this.Expected("'" + symbol + "'");
                this.Position++;
            }

            private SyntaxError Expected(string what)
            {
                Lexeme l = this.Peek();
                if (l == null && this.statement.HasEnd)
                    l = this.statement.Items[this.statement.Items.Count - 1];
                if (l != null)
                    return new SyntaxError(l, string.Format("Expected {0} but found '{1}'", what, l.Text));
                l = this.statement.Items[this.statement.Items.Count - 1];
                return new SyntaxError(l, string.Format("Expected {0} after '{1}'", what, l.Text));
            }
        }

        /// <summary>A symbol that can start with itself can't be parsed; each one is reported.</summary>
        private void CheckLeftRecursion()
        {
            Dictionary<NonTerminalSymbol, bool> nullable = new Dictionary<NonTerminalSymbol, bool>();
            bool changed = true;
            while (changed)
            {
                changed = false;
                foreach (NonTerminalSymbol nts in this.nonTerminals)
                {
                    bool value = nts.Root != null && IsNullable(nts.Root, nullable);
                    bool old;
                    if (value && !(nullable.TryGetValue(nts, out old) && old))
                    {
                        nullable[nts] = true;
                        changed = true;
                    }
                }
            }

            Dictionary<NonTerminalSymbol, HashSet<NonTerminalSymbol>> starts = new Dictionary<NonTerminalSymbol, HashSet<NonTerminalSymbol>>();
            foreach (NonTerminalSymbol nts in this.nonTerminals)
            {
                HashSet<NonTerminalSymbol> set = new HashSet<NonTerminalSymbol>();
                if (nts.Root != null)
                    AddLeftSymbols(nts.Root, nullable, set);
                starts[nts] = set;
            }
            foreach (NonTerminalSymbol nts in this.nonTerminals)
            {
                HashSet<NonTerminalSymbol> seen = new HashSet<NonTerminalSymbol>();
                Stack<NonTerminalSymbol> stack = new Stack<NonTerminalSymbol>(starts[nts]);
                while (stack.Count > 0)
                {
                    NonTerminalSymbol next = stack.Pop();
                    if (next == nts)
                    {
                        Lexeme at = this.lexemes.First(l => l.Token is NonTerminalSymbolDeclaration && l.Symbol == nts);
                        this.Error(at, string.Format("'{0}' is left-recursive (it can start with itself)", nts.Name));
                        break;
                    }
                    HashSet<NonTerminalSymbol> more;
                    if (seen.Add(next) && starts.TryGetValue(next, out more))
                        foreach (NonTerminalSymbol m in more)
                            stack.Push(m);
                }
            }
        }

        private static bool IsNullable(SyntaxRuleBase rule, Dictionary<NonTerminalSymbol, bool> nullable)
        {
            bool value;
            switch (rule.RuleType)
            {
                case SyntaxRuleType.Terminal: return false;
                case SyntaxRuleType.NonTerminal: return nullable.TryGetValue(((NonTerminalRule)rule).NonTerminalSymbol, out value) && value;
                case SyntaxRuleType.Optional:
                case SyntaxRuleType.Repetition: return true;
                case SyntaxRuleType.Alternation: return ((SyntaxRule)rule).Rules.Any(r => IsNullable(r, nullable));
                case SyntaxRuleType.Negation: return IsNullable(((SyntaxRule)rule).Rules[0], nullable);
                default: return ((SyntaxRule)rule).Rules.All(r => IsNullable(r, nullable));
            }
        }

        private static void AddLeftSymbols(SyntaxRuleBase rule, Dictionary<NonTerminalSymbol, bool> nullable, HashSet<NonTerminalSymbol> set)
        {
            switch (rule.RuleType)
            {
                case SyntaxRuleType.Terminal:
                    return;
                case SyntaxRuleType.NonTerminal:
                    set.Add(((NonTerminalRule)rule).NonTerminalSymbol);
                    return;
                case SyntaxRuleType.Concatenation:
                    foreach (SyntaxRuleBase r in ((SyntaxRule)rule).Rules)
                    {
                        AddLeftSymbols(r, nullable, set);
                        if (!IsNullable(r, nullable))
                            break;
                    }
                    return;
                default:
                    foreach (SyntaxRuleBase r in ((SyntaxRule)rule).Rules)
                        AddLeftSymbols(r, nullable, set);
                    return;
            }
        }

        #endregion
    }
}
