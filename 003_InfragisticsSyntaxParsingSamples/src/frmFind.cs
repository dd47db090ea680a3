using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace Infragistics.SyntaxParsing.Samples
{
	/// <summary>
	/// When Success is false, CharPos is -1.
	/// </summary>
	public class FindEventArgs : EventArgs
	{
		private bool success = false;
		private string text = null;
		private int charPos = 0;

		internal FindEventArgs( string text, int charPos, bool success )
		{
			this.text = text;
			this.charPos = charPos;
			this.success = success;
		}

		public string Text { get { return this.text; } }
		public int CharPos { get { return this.charPos; } }
		public bool Success { get { return this.success; } }
	}

	public class ReplaceEventArgsBase : EventArgs
	{
		private string findText = null;
		private string replaceText = null;

		internal ReplaceEventArgsBase( string findText, string replaceText )
		{
			this.findText = findText;
			this.replaceText = replaceText;
		}

		public string FindText { get { return this.findText; } }
		public string ReplaceText { get { return this.replaceText; } }
	}

	public class ReplaceEventArgs : ReplaceEventArgsBase
	{
		private int charPos = 0;

		internal ReplaceEventArgs( string findText, string replaceText, int charPos )
			: base( findText, replaceText )
		{
			this.charPos = charPos;
		}

		public int CharPos { get { return this.charPos; } }
	}

	public partial class frmFind : Form
	{
		public event FindHandler Find = null;
		public event ReplaceHandler Replace = null;
		public event ReplaceAllHandler ReplaceAll = null;

		/// <summary>
		/// A copy of the editor text taken in ShowMe and kept current by SetText. All searching
		/// runs against this copy.
		/// </summary>
		private string text = null;
		/// <summary>
		/// Index where the next search starts: just past the last match, or 0 after wrapping or
		/// Replace All.
		/// </summary>
		private int currentPos = 0;

		public			frmFind( )
		{
			InitializeComponent( );
			// Enter runs Find Next. KeyPreview lets OnKeyDown see Escape even while a text box has
			// focus.
			this.AcceptButton = this.cmdFindNext;
			this.KeyPreview = true;
			
			this.cmdFindNext.Click += new EventHandler( OnButtonClick );
			this.cmdReplace.Click += new EventHandler( OnButtonClick );
			this.cmdReplaceAll.Click += new EventHandler( OnButtonClick );

			this.txtFind.TextChanged += new EventHandler( OnTextBoxTextChanged );
			this.txtReplace.TextChanged += new EventHandler( OnTextBoxTextChanged );
		}

		/// <summary>
		/// Find Next needs find text. Both replace buttons follow only the replace box.
		/// </summary>
		private void OnTextBoxTextChanged( object sender, EventArgs e )
		{
			TextBox				textBox = sender as TextBox;
			bool				hasText = textBox.TextLength > 0;

			if ( sender == this.txtReplace )
			{
				this.cmdReplace.Enabled = hasText;
				this.cmdReplaceAll.Enabled = hasText;
			}
			else if ( sender == this.txtFind )
			{
				this.cmdFindNext.Enabled = hasText;
			}
		}

		public void ShowMe( Form owner, string text, string find, bool replace, int currentPos )
		{
			this.currentPos = currentPos;
			this.text = text;
			this.txtFind.Text = find;
			this.txtReplace.Text = null;
			this.txtFind.SelectAll();
			this.txtFind.Select ();
			// This runs after txtReplace is cleared, so these controls end up following the
			// replace flag.
			this.lblReplace.Enabled = this.txtReplace.Enabled = this.cmdReplace.Enabled = this.cmdReplaceAll.Enabled = replace;

			// The dialog is reused between calls and shown only if hidden.
			if ( this.Visible == false )
				this.Show( owner );
		}

		/// <summary>
		/// Takes the editor text as it stands after an edit, so that searching goes on in it from
		/// the caret. Text that did not change (recolouring) keeps the search position.
		/// </summary>
		internal void SetText( string text, int currentPos )
		{
			if ( text == this.text )
				return;

			this.text = text;
			this.currentPos = currentPos;
		}

		private bool MatchCase
		{
			get
			{
				return this.chkMatchCase.Checked;
			}
		}

		private void OnButtonClick( object sender, EventArgs e )
		{
			if ( sender == this.cmdFindNext )
			{
				this._FindNext(this.currentPos, true);
				txtFind.SelectAll();
				txtFind.Select();
			}
			else if ( sender == this.cmdReplace )
			{
				this._Replace(this.currentPos);
				// Re-enabled only when the replace text changes.
				this.cmdReplace.Enabled = false;
			}
			else if ( sender == this.cmdReplaceAll )
			{
				this._ReplaceAll( );
				this.cmdReplace.Enabled = false;
				this.cmdReplaceAll.Enabled = false;
			}
		}

		/// <summary>
		/// Find next occurrence starting at the current position.
		/// </summary>
		/// <returns>True if something to find else false.</returns>
		public bool FindNext()
		{
			return this._FindNext(this.currentPos, true) >= 0;
		}

		/// <summary>
		/// Internal method to find the next occurrence.
		/// </summary>
		private int _FindNext( int startAt, bool fireEvent )
		{
			return this._FindNext( startAt, false, fireEvent );
		}

		/// <summary>
		/// Internal method to do the actual work of finding.
		/// </summary>
		private int _FindNext( int startAt, bool secondAttempt, bool fireEvent )
		{
			string				textToFind = this.txtFind.Text;
			// Empty find text returns -1 without raising Find.
			if ( string.IsNullOrEmpty( textToFind ) )
				return -1;

			// Match case switches between ordinal and ordinal ignore-case. Culture rules never
			// apply.
			StringComparison	cmp = ( this.MatchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase );
			// startAt must lie within 0..text.Length or Substring throws. Example: text "abcabc",
			// find "bc", startAt 2 gives "cabc" and charPos 2.
			string				textAfterStart = this.text.Substring( startAt );
			int					charPos = textAfterStart.IndexOf( textToFind, cmp );
			FindEventArgs		args = null;

			if ( charPos >= 0 )
			{
				// Converts back to an index in the whole text: 2 + 2 = 4, so currentPos becomes 6.
				int			foundCharPos = startAt + charPos;

				// Increment the current position.
				this.currentPos = foundCharPos + textToFind.Length;

				// Raise the find event.
				if ( fireEvent && this.Find != null )
				{
					args = new FindEventArgs( textToFind, foundCharPos, true );
					this.Find( this, args );
					return foundCharPos;
				}
				else
					return foundCharPos;
			}
			else if ( secondAttempt == false )
			{
				// Not found and first time done. Try again from the start.
				this.currentPos = 0;
				// secondAttempt allows exactly one wrap, so text that is not found ends in a
				// single failure event.
				return this._FindNext( this.currentPos, true, fireEvent );
			}
			else
			{
				// Raise the find event.
				if ( fireEvent && this.Find != null )
				{
					args = new FindEventArgs( textToFind, -1, false );
					this.Find( this, args );
				}

				return -1;
			}
		}

		private void _Replace( int startAt )
		{
			string		textToFind = this.txtFind.Text;

			if ( string.IsNullOrEmpty( textToFind ) )
				return;

			string		textToReplaceWith = this.txtReplace.Text;
			
			// An empty replacement returns silently, so a match is never replaced by nothing here.
			if ( string.IsNullOrEmpty( textToReplaceWith ) )
				return;

			// The match that ends at startAt (the one Find Next selected) or the next one, or -1.
			int			foundAt = this._FindNext( Math.Max( 0, startAt - textToFind.Length ), false );

			if ( this.Replace != null && foundAt >= 0 )
			{
				ReplaceEventArgs	args = new ReplaceEventArgs( textToFind, textToReplaceWith, foundAt );

				// Let the outer world take care of this one. Assume the replacement has been done there.
				this.text = this.text.Remove( foundAt, textToFind.Length ).Insert( foundAt, textToReplaceWith );
				this.currentPos = foundAt + textToReplaceWith.Length;

				this.Replace( this, args );
			}
		}

		private void _ReplaceAll( )
		{
			string		textToFind = this.txtFind.Text;

			if ( string.IsNullOrEmpty( textToFind ) )
				return;

			string		textToReplaceWith = this.txtReplace.Text;

			if ( string.IsNullOrEmpty( textToReplaceWith ) )
				return;

			// replace all; the search starts again at the top of the new text
			this.text = this.ReplaceAllIn( this.text, textToFind, textToReplaceWith );
			this.currentPos = 0;
			
			// The copy is already replaced before listeners hear of it. Without a subscriber only
			// the copy changes.
			if ( this.ReplaceAll != null )
			{
				ReplaceEventArgsBase		args = new ReplaceEventArgsBase( textToFind, textToReplaceWith );
				this.ReplaceAll( this, args );
			}
		}

		/// <summary>
		/// Replaces every occurrence of <paramref name="textToFind"/> in <paramref name="text"/> as
		/// Find matches it: ignoring case unless Match case is checked.
		/// </summary>
		internal string ReplaceAllIn( string text, string textToFind, string textToReplaceWith )
		{
			return Regex.Replace( text, Regex.Escape( textToFind ), textToReplaceWith.Replace( "$", "$$" ), this.MatchCase ? RegexOptions.None : RegexOptions.IgnoreCase | RegexOptions.CultureInvariant );
		}

		/// <summary>
		/// Hides instead of closing, so the instance and its settings survive for the next ShowMe.
		/// During disposal the close goes through.
		/// </summary>
		protected override void OnClosing ( CancelEventArgs e )
		{
			base.OnClosing ( e );

			if ( this.Disposing == false && this.IsDisposed == false )
			{
				this.Visible = false;
				e.Cancel = true;
			}
		}

		protected override void OnKeyDown ( KeyEventArgs e )
		{
			base.OnKeyDown ( e );

			// Goes through Close, which OnClosing turns into a hide.
			if ( e.KeyData == Keys.Escape )
				this.Close();
		}
	}
}
