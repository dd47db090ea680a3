namespace Infragistics.SyntaxParsing.Samples
{
	/// <summary>
	/// Implements the handler for the replace event.
	/// </summary>
	public delegate void ReplaceHandler( object sender, ReplaceEventArgs e );
	/// <summary>
	/// Implements the handler for the replace all event.
	/// </summary>
	public delegate void ReplaceAllHandler( object sender, ReplaceEventArgsBase e );
}
