using System;
using System.Windows.Forms;

namespace SendToCOM
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [MTAThread]
        static void Main()
        {
            // Runs the form's message loop and returns once the window closes.
            Application.Run(new frmSendToCOM());
        }
    }
}
