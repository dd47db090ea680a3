namespace Infragistics.SyntaxParsing.Samples
{
	/// <summary>
	/// Implements the handler for the Parse event.
	/// </summary>
	public delegate void ParseCompleteHandler(object sender, ParseCompleteEventArgs e);
}
