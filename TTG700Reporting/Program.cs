using System;
using System.Windows.Forms;

namespace TTG700Reporting
{
    /// <summary>
    /// Starts the Windows Forms application.
    /// </summary>
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            // Runs until the Reporting form closes.
            Application.Run(new Reporting());
        }
    }
}
