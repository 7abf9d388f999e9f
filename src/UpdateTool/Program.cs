/*
 * Runs the message loop with one MainForm, which takes the first three command-line arguments as
 * device address, user name and password.
 */
using System;
using System.Windows.Forms;

using DravaZa;

namespace UpdateTool
{
    static class Program
    {
        /// <summary>
        /// Der Haupteinstiegspunkt für die Anwendung.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new MainForm(args));
        }
    }
}
