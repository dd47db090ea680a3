namespace Infragistics.SyntaxParsing.Samples
{
    /// <summary>
    /// Implements the handler for the Find event.
    /// </summary>
    public delegate void FindHandler(object sender, FindEventArgs e);
}
