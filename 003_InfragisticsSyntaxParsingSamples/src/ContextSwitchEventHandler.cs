/*
 * Defines the callback shape for handlers that receive a sender and ContextSwitchEventArgs.
 */
namespace Infragistics.SyntaxParsing.Samples
{
    public delegate void ContextSwitchEventHandler(object sender, ContextSwitchEventArgs e);
}
