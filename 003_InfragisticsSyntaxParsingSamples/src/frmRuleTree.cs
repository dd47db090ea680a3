/*
 * Fills a tree view with either a grammar's rule structure or a parsed document's parse tree, then
 * shows it as a modal dialog. Each ShowMe overload sets the caption, fills the tree and calls
 * ShowDialog. For grammars, AddNodes walks the rules level by level. It uses a shared dictionary
 * so that each nonterminal symbol's rules are expanded only once. For parse trees, each node
 * carries its ParseNode in Tag, and double-clicking a token node opens frmTokenInfo for that
 * token.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Infragistics.SyntaxParsing.Samples
{
	public partial class frmRuleTree : Form
	{
		/// <summary>
		/// Pairs a tree node collection with the rules that still have to be added under it, so
		/// AddNodes can put off adding children until every sibling is in place.
		/// </summary>
		private class RuleTreePair
		{
			public SyntaxRulesCollection	Rules = null;
			public TreeNodeCollection		Nodes = null;

			public RuleTreePair( TreeNodeCollection nodes, SyntaxRulesCollection rules )
			{
				this.Nodes = nodes;
				this.Rules = rules;
			}
		}

		/// <summary>
		/// Set only by the ParseTree overload of ShowMe. While it is null, double-clicks do
		/// nothing.
		/// </summary>
		private ParseTree parseTree = null;

		public			frmRuleTree( )
		{
			InitializeComponent( );
			this.cmdClose.Click += new EventHandler( this.cmdClose_Click );
			this.treeView1.NodeMouseDoubleClick += new TreeNodeMouseClickEventHandler( treeView1_NodeMouseDoubleClick );
			this.CancelButton = this.cmdClose;
			this.Text = "Rule Tree";
		}

		private void treeView1_NodeMouseDoubleClick( object sender, TreeNodeMouseClickEventArgs e )
		{
			if ( this.parseTree != null )
			{
				// Only parse tree nodes hold a ParseNode in Tag. Nonterminal parse nodes may have
				// no token, so they open nothing.
				ParseNode parseNode = e.Node.Tag as ParseNode;
				TokenBase token = ( parseNode != null ? parseNode.Token : null );

				if ( token != null )
				{
					frmTokenInfo frm = new frmTokenInfo( );
					frm.ShowMe( this, token );
				}
			}
		}

		private void cmdClose_Click( object sender, EventArgs e )
		{
			this.Close( );
		}

		public void ShowMe( Form mainForm, Grammar grammar )
		{
			// An empty grammar name gives null, which string.Format writes as nothing: the caption
			// is "Rule tree" with no parentheses. A name of "Expr" gives "Rule tree (Expr)".
			string name = ( string.IsNullOrEmpty( grammar.Name ) ? null : string.Format( " ({0})", grammar.Name ) );
			this.Text = string.Format( "Rule tree{0}", name );
			
			PopulateSymbolTree( grammar, this.treeView1 );
			this.ShowDialog( mainForm );
		}

		public void ShowMe( Form mainForm, NonTerminalSymbol nonTerminalSymbol )
		{
			this.Text = string.Format( "Rule tree ({0})", nonTerminalSymbol );
			
			PopulateSymbolTree( nonTerminalSymbol, this.treeView1 );
			this.ShowDialog( mainForm );
		}

		public void ShowMe( Form mainForm, ParseTree parseTree )
		{
			// The caption uses the first root node's symbol, and only if that symbol is a
			// nonterminal.
			NonTerminalSymbol nonTerminalSymbol = ( parseTree.Nodes.Count > 0 ? parseTree.Nodes[ 0 ].Symbol as NonTerminalSymbol : null );
			string name = ( nonTerminalSymbol != null ? string.Format( " ({0})", nonTerminalSymbol.Name ) : null );
			this.Text = string.Format( "Parse tree{0}", name );
			
			this.parseTree = parseTree;
			this.PopulateParseTree( this.parseTree, this.treeView1 );
			this.ShowDialog( mainForm );
		}

		private void PopulateSymbolTree( Grammar grammar, TreeView tree )
		{
			tree.Nodes.Clear( );
			if ( grammar.StartSymbol == null )
				return;

			// Only the keys matter: they are the nonterminal symbols already expanded. This stops
			// recursive grammars from expanding without end.
			Dictionary<NonTerminalSymbol,object> alreadyProcessed = new Dictionary<NonTerminalSymbol, object>( );

			TreeNode node = tree.Nodes.Add( null, string.Format( "StartSymbol ('{0}')", grammar.StartSymbol.Name ) );
			node.Tag = grammar.StartSymbol;
			alreadyProcessed.Add( grammar.StartSymbol, null );
			AddNodes( node.Nodes, grammar.StartSymbol.Rules, alreadyProcessed );

			if ( grammar.PrioritySymbols.Count > 0 )
			{
				// Cleared so that each priority symbol is expanded in full, even if it already
				// showed up under the start symbol.
				alreadyProcessed.Clear( );
				TreeNode priorityNode = tree.Nodes.Add( null, "PrioritySymbols" );
				priorityNode.ForeColor = Color.DarkGreen;

				NonTerminalSymbol nonTerminalSymbol;
				foreach ( Symbol prioritySymbol in grammar.PrioritySymbols )
				{
					nonTerminalSymbol = prioritySymbol as NonTerminalSymbol;
					
					node = priorityNode.Nodes.Add( FormatSymbol( prioritySymbol ) );
					node.Tag = prioritySymbol;
					SetForeColor( prioritySymbol, node );
					
					if ( nonTerminalSymbol != null )
					{
						// The indexer is used instead of Add, so a symbol already recorded while
						// expanding an earlier priority symbol doesn't throw.
						alreadyProcessed[ nonTerminalSymbol ] = null;
						AddNodes( node.Nodes, nonTerminalSymbol.Rules, alreadyProcessed );
					}
				}
			}

			tree.ExpandAll( );
		}

		private void PopulateSymbolTree( NonTerminalSymbol nonTerminalSymbol, TreeView tree )
		{
			tree.Nodes.Clear( );
			if ( nonTerminalSymbol == null )
				return;

			Dictionary<NonTerminalSymbol, object> alreadyProcessed = new Dictionary<NonTerminalSymbol, object>( );

			TreeNode node = tree.Nodes.Add( null, nonTerminalSymbol.Name );
			node.Tag = nonTerminalSymbol;
			alreadyProcessed.Add( nonTerminalSymbol, null );
			AddNodes( node.Nodes, nonTerminalSymbol.Rules, alreadyProcessed );
			
			tree.ExpandAll( );
		}

		private static void AddNodes( TreeNodeCollection nodes, SyntaxRulesCollection rules, Dictionary<NonTerminalSymbol,object> alreadyProcessed )
		{
			// Every sibling is added and claimed in alreadyProcessed before any child is expanded.
			// As a result, a symbol found at this level is expanded here rather than at a deeper
			// repeat.
			List<RuleTreePair> rulesToProcessLater = new List<RuleTreePair>( );
			SyntaxRule			syntaxRule;
			TreeNode			node;
			NonTerminalRule		nonTerminalRule;
			RuleTreePair		pair;

			foreach ( SyntaxRuleBase rule in rules )
			{
				syntaxRule = rule as SyntaxRule;
			
				node = nodes.Add( FormatRule( rule ) );
				SetForeColor( rule.RuleType, node );

				nonTerminalRule = ( syntaxRule != null ? syntaxRule as NonTerminalRule : null );

				if ( nonTerminalRule != null )
				{
					// A repeated nonterminal still gets its own node, but no children, which keeps
					// the tree finite.
					if ( alreadyProcessed.ContainsKey( nonTerminalRule.NonTerminalSymbol ) )
						continue;

					alreadyProcessed.Add( nonTerminalRule.NonTerminalSymbol, null );
				}

				// Rules that are syntax rules but not nonterminal rules also have their sub-rules
				// expanded.
				if ( syntaxRule != null )
				{
					pair = new RuleTreePair( node.Nodes, syntaxRule.Rules );
					rulesToProcessLater.Add( pair );
				}
			}

			foreach ( RuleTreePair rulePair in rulesToProcessLater )
				AddNodes( rulePair.Nodes, rulePair.Rules, alreadyProcessed );
		}

		private static void SetForeColor( Symbol symbol, TreeNode node )
		{
			// Anything that is not a TerminalSymbol, null included, gets the nonterminal colour.
			SyntaxRuleType	ruleType = ( symbol is TerminalSymbol ? SyntaxRuleType.Terminal : SyntaxRuleType.NonTerminal );
			SetForeColor( ruleType, node );
		}

		private static void SetForeColor( SyntaxRuleType ruleType, TreeNode node )
		{
			Color	ruleColor = GetRuleColor( ruleType );

			if ( ruleColor.IsEmpty == false )
			{
				node.ForeColor = ruleColor;
			}
		}

		internal static Color GetRuleColor( SyntaxRuleType ruleType )
		{
			switch ( ruleType )
			{
				case SyntaxRuleType.Terminal:
					return Color.Firebrick;
				case SyntaxRuleType.NonTerminal:
					return Color.Blue;
				default:
					// Every other rule type gets the same blue-grey that PopulateParseTree uses
					// for nonterminal nodes.
					return Color.FromArgb( 85, 145, 189 );
			}
		}

		private static string FormatRule( SyntaxRuleBase rule )
		{
			TerminalRule		terminalRule = rule as TerminalRule;
			NonTerminalRule		nonTerminalRule = ( terminalRule != null ? null : rule as NonTerminalRule );

			if ( terminalRule != null )
				return FormatSymbol( terminalRule.TerminalSymbol );
			else if ( nonTerminalRule != null )
				return FormatSymbol( nonTerminalRule.NonTerminalSymbol );
			else
				return rule.ToString( );
		}

		private static string FormatSymbol( Symbol symbol )
		{
			if ( symbol == null )
				return string.Empty;
			
			TerminalSymbol		terminalSymbol = symbol as TerminalSymbol;
			NonTerminalSymbol	nonTerminalSymbol = symbol as NonTerminalSymbol;

			if ( terminalSymbol != null )
			{
				// When the name equals the value, a generic label is shown. A name "+" with value
				// "+" shows "TerminalSymbol ('+')", while a name "Plus" with value "+" shows "Plus
				// ('+')".
				string			name = ( terminalSymbol.Name.Equals( terminalSymbol.Value ) ? "TerminalSymbol" : terminalSymbol.Name );
				return string.Format( "{0} ('{1}')", name, terminalSymbol.Value );
			}
			else
				return nonTerminalSymbol.Name;
		}

		private void PopulateParseTree( ParseTree parseTree, TreeView treeView )
		{
			// The null check comes before Clear, so a null tree leaves the earlier contents
			// showing.
			if ( parseTree == null )
				return;

			treeView.Nodes.Clear( );
			PopulateParseTree( parseTree.Nodes, treeView.Nodes );
			treeView.ExpandAll( );
		}

		private void PopulateParseTree( ParseNodesCollection parseNodes, TreeNodeCollection treeNodes )
		{
			Token				token;
			ErrorToken			errorToken;
			NonTerminalRule		nonTerminalRule;
			string				text;
			TreeNode			node;

			foreach ( ParseNode parseNode in parseNodes )
			{
				token = parseNode.Token as Token;
				errorToken = parseNode.Token as ErrorToken;
				nonTerminalRule = parseNode.Rule as NonTerminalRule;
				// Error tokens come first, since an ErrorToken is tested before Token. Next come
				// tokens in quotes, and anything else is labelled with its nonterminal rule's
				// symbol name.
				text = ( errorToken != null ? string.Format( "ERROR: InvalidText = '{0}'", errorToken.Text ) :
						 token != null ? string.Format( "'{0}'", token.Text ) :
						 ( nonTerminalRule.NonTerminalSymbol ).Name );

				node = new TreeNode( text );
				
				node.Tag = parseNode;
				treeNodes.Add( node );

				// Only nonterminal nodes recurse, so token and error nodes are always leaves.
				if ( errorToken != null )
					node.ForeColor = Color.Red;
				else if ( token != null )
					node.ForeColor = Color.FromArgb( 64, 64, 64 );
				else if ( nonTerminalRule != null )
				{
					node.ForeColor = Color.FromArgb( 85, 145, 189 );
					PopulateParseTree( parseNode.Nodes, node.Nodes );
				}
			}
		}
	}
}
