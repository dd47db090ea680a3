// Stand-in for the grammar engine the samples were written against, written from its callers:
// the symbols and syntax rules an imported grammar is made of.
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Infragistics.SyntaxParsing
{
    /// <summary>How a terminal symbol's value is compared with the text.</summary>
    public enum TerminalSymbolComparison
    {
        CaseSensitive,
        CaseInsensitive,
        RegularExpression
    }

    /// <summary>The kind of a syntax rule.</summary>
    public enum SyntaxRuleType
    {
        Terminal,
        NonTerminal,
        Concatenation,
        Alternation,
        Conjunction,
        Negation,
        Optional,
        Repetition
    }

    /// <summary>A named symbol of a grammar.</summary>
    public abstract class Symbol
    {
        internal Symbol(string name)
        {
            this.Name = name;
        }

        /// <summary>The symbol's name.</summary>
        public string Name { get; private set; }

        public override string ToString()
        {
            return this.Name;
        }
    }

    /// <summary>A group of terminal symbols. The EBNF dialect has no syntax for groups, so none exist.</summary>
    public class SymbolGroup
    {
        private SymbolGroup()
        {
        }
    }

    /// <summary>A symbol matched directly against the text: a literal or a regular expression.</summary>
    public class TerminalSymbol : Symbol
    {
        internal TerminalSymbol(string name, string value, TerminalSymbolComparison comparison, bool isExplicitlyNamed)
            : base(name)
        {
            this.Value = value;
            this.Comparison = comparison;
            this.IsExplicitlyNamed = isExplicitlyNamed;
        }

        /// <summary>The declared text (or pattern).</summary>
        public string Value { get; private set; }

        /// <summary>How <see cref="Value"/> is compared with the text.</summary>
        public TerminalSymbolComparison Comparison { get; private set; }

        /// <summary>True when a statement names the symbol; false for a literal used inside a rule.</summary>
        public bool IsExplicitlyNamed { get; private set; }

        /// <summary>Always null: the dialect has no symbol groups.</summary>
        public SymbolGroup Group
        {
            get { return null; }
        }

        /// <summary>Compiled pattern (regular expressions only).</summary>
        internal System.Text.RegularExpressions.Regex Regex;
    }

    /// <summary>A symbol defined by syntax rules.</summary>
    public class NonTerminalSymbol : Symbol
    {
        private static readonly SyntaxRulesCollection NoRules = new SyntaxRulesCollection(new SyntaxRuleBase[0]);

        internal NonTerminalSymbol(string name)
            : base(name)
        {
            this.Rules = NoRules;
            this.SelfRule = new NonTerminalRule(this);
        }

        /// <summary>The rules of the symbol's statement (one root rule, none if the statement failed to import).</summary>
        public SyntaxRulesCollection Rules { get; internal set; }

        /// <summary>True for the grammar's start symbol (the first non-terminal statement).</summary>
        public bool IsStartSymbol { get; internal set; }

        /// <summary>The rule used for parse nodes of this symbol that no rule refers to (the root).</summary>
        internal NonTerminalRule SelfRule;

        /// <summary>The root rule, or null when there is none.</summary>
        internal SyntaxRuleBase Root
        {
            get { return this.Rules.Count > 0 ? this.Rules[0] : null; }
        }
    }

    /// <summary>A read-only list of syntax rules.</summary>
    public class SyntaxRulesCollection : ReadOnlyCollection<SyntaxRuleBase>
    {
        internal SyntaxRulesCollection(IList<SyntaxRuleBase> rules)
            : base(rules)
        {
        }
    }

    /// <summary>A node of a symbol's rule tree.</summary>
    public abstract class SyntaxRuleBase
    {
        private static int lastId;

        internal SyntaxRuleBase(SyntaxRuleType ruleType)
        {
            this.RuleType = ruleType;
            this.Id = System.Threading.Interlocked.Increment(ref lastId);
        }

        /// <summary>The kind of rule.</summary>
        public SyntaxRuleType RuleType { get; private set; }

        /// <summary>Identifies the rule in the parser's memo tables.</summary>
        internal readonly int Id;

        public override string ToString()
        {
            return this.RuleType.ToString();
        }
    }

    /// <summary>A rule made of child rules (concatenation, alternation, optional, repetition, ...).</summary>
    public class SyntaxRule : SyntaxRuleBase
    {
        private readonly SyntaxRulesCollection rules;

        internal SyntaxRule(SyntaxRuleType ruleType, IList<SyntaxRuleBase> rules)
            : base(ruleType)
        {
            this.rules = new SyntaxRulesCollection(rules);
        }

        /// <summary>The child rules, in order.</summary>
        public virtual SyntaxRulesCollection Rules
        {
            get { return this.rules; }
        }
    }

    /// <summary>A reference to a non-terminal symbol; its rules are the symbol's rules.</summary>
    public class NonTerminalRule : SyntaxRule
    {
        internal NonTerminalRule(NonTerminalSymbol symbol)
            : base(SyntaxRuleType.NonTerminal, new SyntaxRuleBase[0])
        {
            this.NonTerminalSymbol = symbol;
        }

        /// <summary>The symbol referred to.</summary>
        public NonTerminalSymbol NonTerminalSymbol { get; private set; }

        /// <summary>The referred symbol's rules.</summary>
        public override SyntaxRulesCollection Rules
        {
            get { return this.NonTerminalSymbol.Rules; }
        }

        public override string ToString()
        {
            return this.NonTerminalSymbol.Name;
        }
    }

    /// <summary>A reference to a terminal symbol: a leaf of the rule tree.</summary>
    public class TerminalRule : SyntaxRuleBase
    {
        internal TerminalRule(TerminalSymbol symbol)
            : base(SyntaxRuleType.Terminal)
        {
            this.TerminalSymbol = symbol;
        }

        /// <summary>The symbol referred to.</summary>
        public TerminalSymbol TerminalSymbol { get; private set; }

        public override string ToString()
        {
            return string.Format("{0} ('{1}')", this.TerminalSymbol.Name, this.TerminalSymbol.Value);
        }
    }
}
