using System;
using System.Windows.Forms;

namespace TracesConsoReport
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // Standard WinForms start. The single form does all its work in its Load handler and
            // then closes itself.
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new TracesConso());
        }
    }
}
