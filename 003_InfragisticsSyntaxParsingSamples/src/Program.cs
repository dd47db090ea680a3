using System;
using System.Windows.Forms;

namespace Infragistics.SyntaxParsing.Samples
{
    /// <summary>
    /// Starts the program with its main window.
    /// </summary>
    internal static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        private static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new frmMain());
        }
    }
}
