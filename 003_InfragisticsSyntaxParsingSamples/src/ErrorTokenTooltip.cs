using System;
using System.Windows.Forms;
using System.Drawing;
using Infragistics.SyntaxParsing;
using System.ComponentModel;
using System.Collections.Generic;

namespace Infragistics.SyntaxParsing.Samples
{
	#region ParseCompleteEventArgs


public class ParseCompleteEventArgs : EventArgs
{
	private ParseTree				parseTree = null;

	public ParseCompleteEventArgs( ParseTree parseTree )
	{
		this.parseTree = parseTree;
	}

	public ParseTree	ParseTree
	{
		get
		{
			return this.parseTree;
		}
	}
}

	#endregion //ParseCompleteEventArgs

	#region ErrorTokenToolTip

	/// <summary>
	/// Creates a Tooltip control that can show Composite Token Descriptions for Error Tokens.
	/// </summary>
	public class ErrorTokenToolTip : ToolTip
	{
		// We need to ignore the first mouse move after we show the tooltip
		private bool ignoreNextMouseMove = false;
		private bool toolTipVisible = false;

		private const int TIMER_INTERVAL = 100;
		private RichTextBox control = null;
		private Timer timer = null;
		private int lastMouseMove = 0;
		private IEnumerable<IErrorToken> errors = null;

		// Only allow the control to create this object
		internal ErrorTokenToolTip
			(
			RichTextBox control
			)
		{
			UseAnimation = UseFading = false;
			InitialDelay = 0;

			this.control = control;
			this.control.MouseMove += new MouseEventHandler( control_MouseMove );

			this.timer = new Timer( );

			this.timer.Interval = TIMER_INTERVAL;
			this.timer.Tick += new EventHandler( OnTimerTick );
		}

		public void Enable
			(
			IEnumerable<IErrorToken>	errors
			)
		{
			this.errors = errors;

			// Passing null stops polling; any non-null sequence, even an empty one, keeps the
			// timer running.
			timer.Enabled = ( this.errors != null );
		}

		private void control_MouseMove( object sender, MouseEventArgs e )
		{
			if ( ignoreNextMouseMove )
				ignoreNextMouseMove = false;
			else
			{
				Hide( this.control );
				toolTipVisible = false;

				lastMouseMove = Environment.TickCount;
			}
		}

		private void OnTimerTick( object sender, EventArgs e )
		{
			if ( toolTipVisible ||
				 this.errors == null ||
				 this.control.IsDisposed ||
				 this.control.Disposing )
				return;

			Timer timer = sender as Timer;

			//If we moved since the last tick, don't do anything.
			if ( Environment.TickCount - lastMouseMove <= timer.Interval )
				return;

			Rectangle rectToolTip = control.Bounds;
			Point pt = this.control.PointToClient( Cursor.Position );

			if ( pt.X < 0 || pt.X >= rectToolTip.Width ||
				 pt.Y < 0 || pt.Y >= rectToolTip.Height )
			{
				return;
			}


			// Runs only after the pointer has rested inside the client area for more than one
			// timer interval; points outside the box are ignored rather than clamped.
			int pointIndex = this.control.GetCharIndexFromPosition( pt );

			//The last check is to make sure we're not at the end. GetCharIndexFromPosition returns
			//the index of the character underneath the mouse position (or closest character). If you're at the
			//end of the RichTextBox, you're going to be returned to the index of the last char in the control.
			if ( pointIndex < 0 || pointIndex >= this.control.TextLength - 1 )
				return;


			Point pt1;

			foreach ( IErrorToken error in this.errors )
				if ( pointIndex >= error.CharacterPosition &&
					 pointIndex <= error.CharacterPosition + error.Text.Length )
				{
					pt1 = this.control.GetPositionFromCharIndex( error.CharacterPosition );
					// Font.Size is in points, so doubling it gives roughly two line heights; a
					// 10pt font moves the tip down 20 pixels.
					pt1.Y += (int)Math.Ceiling( this.control.Font.Size * 2 );		//	Moved tooltip down below text

					// Every error covering the index is shown in turn, so when tokens overlap the
					// last match's description wins.
					Show(error.Description, this.control, pt1);

					// Showing the tip raises a mouse move on the box; without this flag that move
					// would hide the tip at once.
					ignoreNextMouseMove = true;
					toolTipVisible = true;
				}
		}//OnTimerTick

		protected override void Dispose( bool disposing )
		{
			// Event handlers are detached here so the box no longer holds this object after
			// disposal.
			base.Dispose( disposing );

			if ( disposing )
			{
				if ( this.timer != null )
				{
					this.timer.Tick -= new EventHandler( OnTimerTick );
					this.timer.Stop( );
					this.timer.Dispose( );
					this.timer = null;
				}

				if ( this.control != null )
				{
					this.control.MouseMove -= new MouseEventHandler( control_MouseMove );
					this.control = null;
				}
			}
		}
	}

	#endregion //ErrorTokenToolTip
}
