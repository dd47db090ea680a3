namespace Infragistics.SyntaxParsing.Samples
{
    /// <summary>
    /// Implements the handler for the CompileComplete event.
    /// </summary>
    public delegate void CompileCompleteHandler(object sender, CompileCompleteEventArgs e);
}
