/*
 * Declares the callback shape for handlers that receive a sender and ClosedEventArgs.
 */
using Infragistics.SyntaxParsing.Utilities;

namespace Infragistics.SyntaxParsing.Samples
{
	public delegate void ClosedHandler( object sender, ClosedEventArgs e );
}
