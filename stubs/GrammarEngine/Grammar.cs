// Stand-in for the grammar engine the samples were written against, written from its callers:
// a grammar imported from EBNF text, and the scanner and parser that parse text with it.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Infragistics.SyntaxParsing.Importing;
using Infragistics.SyntaxParsing.Utilities;

namespace Infragistics.SyntaxParsing
{
    /// <summary>The formats a grammar can be imported from.</summary>
    public enum GrammarDefinitionFormat
    {
        Ebnf
    }

    /// <summary>A context-free grammar that parses text into a <see cref="ParseTree"/>.</summary>
    public class Grammar
    {
        private static readonly ReadOnlyCollection<Symbol> NoPrioritySymbols = new ReadOnlyCollection<Symbol>(new Symbol[0]);

        public Grammar()
        {
            this.TerminalSymbols = new ReadOnlyCollection<TerminalSymbol>(new TerminalSymbol[0]);
            this.NonTerminalSymbols = new ReadOnlyCollection<NonTerminalSymbol>(new NonTerminalSymbol[0]);
        }

        /// <summary>A name for display.</summary>
        public string Name { get; set; }

        /// <summary>The symbol a parse starts from (the first non-terminal statement), or null.</summary>
        public NonTerminalSymbol StartSymbol { get; private set; }

        /// <summary>Terminal symbols in declaration order.</summary>
        public ReadOnlyCollection<TerminalSymbol> TerminalSymbols { get; private set; }

        /// <summary>Non-terminal symbols in declaration order.</summary>
        public ReadOnlyCollection<NonTerminalSymbol> NonTerminalSymbols { get; private set; }

        /// <summary>Always empty: the EBNF dialect has no syntax for priority symbols.</summary>
        public ReadOnlyCollection<Symbol> PrioritySymbols
        {
            get { return NoPrioritySymbols; }
        }

        /// <summary>Imports a grammar definition; this grammar then parses with whatever imported, errors or not.</summary>
        public ImportResult Import(string text, GrammarDefinitionFormat format)
        {
            GrammarImporter importer = new GrammarImporter();
            ImportResult result = importer.Load(text);
            this.InitializeFrom(importer.Grammar);
            return result;
        }

        /// <summary>Makes this grammar parse as <paramref name="grammar"/> does.</summary>
        public void InitializeFrom(Grammar grammar)
        {
            if (grammar == null)
                throw new ArgumentNullException("grammar");
            lock (this)
            {
                this.StartSymbol = grammar.StartSymbol;
                this.TerminalSymbols = grammar.TerminalSymbols;
                this.NonTerminalSymbols = grammar.NonTerminalSymbols;
            }
        }

        internal void Initialize(NonTerminalSymbol startSymbol, IList<TerminalSymbol> terminals, IList<NonTerminalSymbol> nonTerminals)
        {
            this.StartSymbol = startSymbol;
            this.TerminalSymbols = new ReadOnlyCollection<TerminalSymbol>(terminals);
            this.NonTerminalSymbols = new ReadOnlyCollection<NonTerminalSymbol>(nonTerminals);
        }

        /// <summary>Parses <paramref name="text"/>.</summary>
        public ParseTree Parse(string text)
        {
            NonTerminalSymbol start;
            IList<TerminalSymbol> terminals;
            lock (this)
            {
                start = this.StartSymbol;
                terminals = this.TerminalSymbols;
            }
            return new TextParser(text, start, terminals).Parse();
        }

        /// <summary>One-based line and column of the end of <paramref name="input"/>.</summary>
        public static int GetLineNumber(string input, string newLine, out int column)
        {
            input = input ?? string.Empty;
            return new LineMap(input, newLine).GetLine(input.Length, out column);
        }
    }
}
