using System;
using System.Windows.Forms;

namespace CsharpSampleUsb
{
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
            // The process ends when Form1 closes or is disposed by its Close button.
            Application.Run(new Form1());
        }
    }
}
