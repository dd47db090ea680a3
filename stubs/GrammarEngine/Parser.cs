// Stand-in for the grammar engine the samples were written against, written from its callers:
// the scanner and the context-free parser behind Grammar.Parse.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Infragistics.SyntaxParsing.Utilities;

namespace Infragistics.SyntaxParsing
{
    /// <summary>
    /// Parses one text. The scanner splits it into tokens (longest match; a literal beats a regular
    /// expression of the same length; then the earlier declared terminal). The parser computes, for
    /// each rule and token position, the set of positions where the rule can end (memoised), so every
    /// derivation is considered, then builds one parse tree from those sets.
    /// </summary>
    internal class TextParser
    {
        private static readonly int[] None = new int[0];
        private static readonly int[] InProgress = new int[0];

        private readonly string text;
        private readonly NonTerminalSymbol start;
        private readonly IList<TerminalSymbol> terminals;
        private readonly LineMap lines;
        private readonly List<ParseTreeTokenBase> tokens = new List<ParseTreeTokenBase>();
        private readonly List<int> input = new List<int>();
        private readonly List<ErrorToken> errors = new List<ErrorToken>();
        private readonly Dictionary<long, int[]> ends = new Dictionary<long, int[]>();
        private readonly Dictionary<Tuple<int, int, int>, int[]> suffixEnds = new Dictionary<Tuple<int, int, int>, int[]>();
        private int furthest;

        internal TextParser(string text, NonTerminalSymbol start, IList<TerminalSymbol> terminals)
        {
            this.text = text ?? string.Empty;
            this.start = start;
            this.terminals = terminals;
            this.lines = new LineMap(this.text, "\n");
        }

        internal ParseTree Parse()
        {
            this.Scan();
            List<ParseNode> nodes = new List<ParseNode>();
            if (this.start == null)
                this.errors.Insert(0, this.NewError(string.Empty, 0, null, "The grammar has no start symbol"));
            else
            {
                // Deep grammars recurse once per nesting level, so long inputs get a big stack.
                ParseNode root = null;
                if (this.input.Count < 200)
                    root = this.ParseInput();
                else
                {
                    Exception failure = null;
                    Thread thread = new Thread(() =>
                    {
                        try { root = this.ParseInput(); }
                        catch (Exception e) { failure = e; }
                    }, 256 * 1024 * 1024);
                    thread.Start();
                    thread.Join();
                    if (failure != null)
                        throw new InvalidOperationException(failure.Message, failure);
                }
                if (root != null && this.errors.Count == 0)
                    nodes.Add(root);
            }
            if (this.errors.Count > 0)
                nodes = this.errors.Select(e => new ParseNode(e, null, null, new ParseNode[0])).ToList();
            return new ParseTree(this.tokens, this.errors, nodes);
        }

        private ErrorToken NewError(string tokenText, int position, TerminalSymbol terminal, string description)
        {
            return new ErrorToken(tokenText, position, terminal, description);
        }

        #region Scanner

        private void Scan()
        {
            string text = this.text;
            int i = 0;
            while (i < text.Length)
            {
                int j = i;
                if (char.IsWhiteSpace(text[i]))
                {
                    while (j < text.Length && char.IsWhiteSpace(text[j]))
                        j++;
                    this.tokens.Add(new Token(text.Substring(i, j - i), i, null));
                }
                else
                {
                    int length;
                    TerminalSymbol terminal = this.Match(i, out length);
                    if (terminal != null)
                    {
                        j = i + length;
                        this.tokens.Add(new Token(text.Substring(i, length), i, terminal));
                    }
                    else
                    {
                        j = i + 1;
                        while (j < text.Length && !char.IsWhiteSpace(text[j]) && this.Match(j, out length) == null)
                            j++;
                        string bad = text.Substring(i, j - i);
                        ErrorToken error = this.NewError(bad, i, null, string.Format("Unrecognized text '{0}' at {1}", bad, this.lines.Describe(i)));
                        this.tokens.Add(error);
                        this.errors.Add(error);
                    }
                    this.input.Add(this.tokens.Count - 1);
                }
                i = j;
            }
        }

        /// <summary>The terminal that wins at <paramref name="position"/>, or null.</summary>
        private TerminalSymbol Match(int position, out int length)
        {
            TerminalSymbol best = null;
            length = 0;
            foreach (TerminalSymbol ts in this.terminals)
            {
                int m = this.MatchLength(ts, position);
                if (m > length || (m == length && m > 0 && best.Comparison == TerminalSymbolComparison.RegularExpression && ts.Comparison != TerminalSymbolComparison.RegularExpression))
                {
                    best = ts;
                    length = m;
                }
            }
            return best;
        }

        private int MatchLength(TerminalSymbol ts, int position)
        {
            string value = ts.Value;
            switch (ts.Comparison)
            {
                case TerminalSymbolComparison.RegularExpression:
                    if (ts.Regex == null)
                        return 0;
                    System.Text.RegularExpressions.Match m = ts.Regex.Match(this.text, position);
                    return m.Success ? m.Length : 0;
                case TerminalSymbolComparison.CaseInsensitive:
                    return value.Length > 0 && position + value.Length <= this.text.Length &&
                        string.Compare(this.text, position, value, 0, value.Length, StringComparison.OrdinalIgnoreCase) == 0 ? value.Length : 0;
                default:
                    return value.Length > 0 && position + value.Length <= this.text.Length &&
                        string.CompareOrdinal(this.text, position, value, 0, value.Length) == 0 ? value.Length : 0;
            }
        }

        /// <summary>
        /// Whether input token <paramref name="p"/> stands for <paramref name="ts"/>: the terminal it
        /// was scanned as, or another literal that matches exactly the same text.
        /// </summary>
        private bool Accepts(int p, TerminalSymbol ts)
        {
            ParseTreeTokenBase token = this.tokens[this.input[p]];
            if (token is ErrorToken)
                return false;
            if (token.TerminalSymbol == ts)
                return true;
            return ts.Comparison != TerminalSymbolComparison.RegularExpression && this.MatchLength(ts, token.CharacterPosition) == token.Length;
        }

        #endregion

        #region Recogniser

        private ParseNode ParseInput()
        {
            int n = this.input.Count;
            int[] result = this.SymbolEnds(this.start, 0);
            if (Array.BinarySearch(result, n) >= 0)
                return this.errors.Count == 0 ? this.BuildSymbol(this.start, this.start.SelfRule, 0, n) : null;

            // Fail at the furthest token reached, unless a scanner error already stands there.
            int at = Math.Max(this.furthest, result.Length > 0 ? result[result.Length - 1] : 0);
            if (at < n)
            {
                int index = this.input[at];
                ParseTreeTokenBase token = this.tokens[index];
                if (token is ErrorToken)
                    return null;
                ErrorToken error = this.NewError(token.Text, token.CharacterPosition, token.TerminalSymbol,
                    string.Format("Unexpected '{0}' at {1}", token.Text, this.lines.Describe(token.CharacterPosition)));
                this.tokens[index] = error;
                this.errors.Add(error);
                this.errors.Sort((a, b) => a.CharacterPosition.CompareTo(b.CharacterPosition));
            }
            else
                this.errors.Add(this.NewError(string.Empty, this.text.Length, null, "Unexpected end of text at " + this.lines.Describe(this.text.Length)));
            return null;
        }

        private int[] Ends(SyntaxRuleBase rule, int p)
        {
            if (rule.RuleType == SyntaxRuleType.Terminal)
            {
                this.furthest = Math.Max(this.furthest, p);
                return p < this.input.Count && this.Accepts(p, ((TerminalRule)rule).TerminalSymbol) ? new[] { p + 1 } : None;
            }
            if (rule.RuleType == SyntaxRuleType.NonTerminal)
                return this.SymbolEnds(((NonTerminalRule)rule).NonTerminalSymbol, p);

            long key = ((long)rule.Id << 32) | (uint)p;
            int[] result;
            if (this.ends.TryGetValue(key, out result))
                return result;
            SyntaxRulesCollection rules = ((SyntaxRule)rule).Rules;
            switch (rule.RuleType)
            {
                case SyntaxRuleType.Concatenation:
                    result = this.SuffixEnds((SyntaxRule)rule, 0, p);
                    break;
                case SyntaxRuleType.Alternation:
                    result = Union(rules.Select(r => this.Ends(r, p)).ToList());
                    break;
                case SyntaxRuleType.Conjunction:
                    result = rules.Skip(1).Aggregate(this.Ends(rules[0], p), (set, r) => set.Intersect(this.Ends(r, p)).ToArray());
                    break;
                case SyntaxRuleType.Negation:
                    result = this.Ends(rules[0], p).Except(this.Ends(rules[1], p)).ToArray();
                    break;
                case SyntaxRuleType.Optional:
                    result = Union(new[] { new[] { p }, this.Ends(rules[0], p) });
                    break;
                default:
                    // Repetition: every position reachable by repeating the inner rule.
                    HashSet<int> reached = new HashSet<int> { p };
                    Queue<int> queue = new Queue<int>(reached);
                    while (queue.Count > 0)
                        foreach (int e in this.Ends(rules[0], queue.Dequeue()))
                            if (reached.Add(e))
                                queue.Enqueue(e);
                    result = reached.OrderBy(e => e).ToArray();
                    break;
            }
            this.ends[key] = result;
            return result;
        }

        private int[] SymbolEnds(NonTerminalSymbol symbol, int p)
        {
            SyntaxRuleBase root = symbol.Root;
            if (root == null)
                return None;
            long key = ((long)symbol.SelfRule.Id << 32) | (uint)p;
            int[] result;
            if (this.ends.TryGetValue(key, out result))
                return result == InProgress ? None : result;
            this.ends[key] = InProgress;
            result = this.Ends(root, p);
            this.ends[key] = result;
            if (result.Length > 0)
                this.furthest = Math.Max(this.furthest, result[result.Length - 1]);
            return result;
        }

        /// <summary>Where rules <paramref name="i"/>.. of a concatenation can end when started at <paramref name="p"/>.</summary>
        private int[] SuffixEnds(SyntaxRule rule, int i, int p)
        {
            if (i == rule.Rules.Count)
                return new[] { p };
            Tuple<int, int, int> key = Tuple.Create(rule.Id, i, p);
            int[] result;
            if (!this.suffixEnds.TryGetValue(key, out result))
            {
                result = Union(this.Ends(rule.Rules[i], p).Select(k => this.SuffixEnds(rule, i + 1, k)).ToList());
                this.suffixEnds[key] = result;
            }
            return result;
        }

        /// <summary>Union of sorted sets, sorted.</summary>
        private static int[] Union(IEnumerable<int[]> sets)
        {
            int[] result = None;
            foreach (int[] set in sets)
            {
                if (set.Length == 0 || set == result)
                    continue;
                if (result.Length == 0)
                {
                    result = set;
                    continue;
                }
                int[] merged = new int[result.Length + set.Length];
                int a = 0, b = 0, count = 0;
                while (a < result.Length || b < set.Length)
                {
                    int next = b == set.Length || (a < result.Length && result[a] <= set[b]) ? result[a] : set[b];
                    if (a < result.Length && result[a] == next)
                        a++;
                    if (b < set.Length && set[b] == next)
                        b++;
                    merged[count++] = next;
                }
                Array.Resize(ref merged, count);
                result = merged;
            }
            return result;
        }

        private static bool Contains(int[] set, int value)
        {
            return Array.BinarySearch(set, value) >= 0;
        }

        #endregion

        #region Tree

        private ParseNode BuildSymbol(NonTerminalSymbol symbol, NonTerminalRule rule, int s, int e)
        {
            List<ParseNode> children = new List<ParseNode>();
            this.Build(symbol.Root, s, e, children);
            int position = s < this.input.Count ? this.tokens[this.input[s]].CharacterPosition : this.text.Length;
            int end = e > s ? this.tokens[this.input[e - 1]].CharacterPosition + this.tokens[this.input[e - 1]].Length : position;
            ParseTreeTokenBase span = new ParseTreeTokenBase(this.text.Substring(position, end - position), position, null);
            return new ParseNode(span, symbol, rule, children);
        }

        /// <summary>Adds the nodes of <paramref name="rule"/> matching input tokens s..e (which it can) to <paramref name="nodes"/>.</summary>
        private void Build(SyntaxRuleBase rule, int s, int e, List<ParseNode> nodes)
        {
            SyntaxRulesCollection rules = rule is SyntaxRule ? ((SyntaxRule)rule).Rules : null;
            switch (rule.RuleType)
            {
                case SyntaxRuleType.Terminal:
                    TerminalRule terminalRule = (TerminalRule)rule;
                    nodes.Add(new ParseNode(this.tokens[this.input[s]], terminalRule.TerminalSymbol, terminalRule, new ParseNode[0]));
                    break;
                case SyntaxRuleType.NonTerminal:
                    NonTerminalRule nonTerminalRule = (NonTerminalRule)rule;
                    nodes.Add(this.BuildSymbol(nonTerminalRule.NonTerminalSymbol, nonTerminalRule, s, e));
                    break;
                case SyntaxRuleType.Alternation:
                    this.Build(rules.First(r => Contains(this.Ends(r, s), e)), s, e, nodes);
                    break;
                case SyntaxRuleType.Conjunction:
                case SyntaxRuleType.Negation:
                    this.Build(rules[0], s, e, nodes);
                    break;
                case SyntaxRuleType.Optional:
                    if (e > s)
                        this.Build(rules[0], s, e, nodes);
                    break;
                case SyntaxRuleType.Repetition:
                    // Breadth-first from s over the inner rule's (memoised) ends, then back from e.
                    Dictionary<int, int> previous = new Dictionary<int, int> { { s, s } };
                    Queue<int> queue = new Queue<int>(previous.Keys);
                    while (queue.Count > 0 && !previous.ContainsKey(e))
                    {
                        int q = queue.Dequeue();
                        foreach (int m in this.Ends(rules[0], q))
                            if (m <= e && !previous.ContainsKey(m))
                            {
                                previous.Add(m, q);
                                queue.Enqueue(m);
                            }
                    }
                    List<int> path = new List<int>();
                    for (int m = e; m != s; m = previous[m])
                        path.Add(m);
                    path.Reverse();
                    foreach (int m in path)
                    {
                        this.Build(rules[0], s, m, nodes);
                        s = m;
                    }
                    break;
                case SyntaxRuleType.Concatenation:
                    for (int i = 0; i < rules.Count; i++)
                    {
                        int k = i == rules.Count - 1 ? e : this.Ends(rules[i], s).Reverse().First(m => Contains(this.SuffixEnds((SyntaxRule)rule, i + 1, m), e));
                        this.Build(rules[i], s, k, nodes);
                        s = k;
                    }
                    break;
            }
        }

        #endregion
    }
}
