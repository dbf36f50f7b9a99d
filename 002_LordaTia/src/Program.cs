using System;
using System.Windows.Forms;

namespace LordaTia
{
    static class Program
    {
        /// <summary>
        /// The viewer's entry point. The UI thread must be STA for drag and drop, the common
        /// dialogs and the keyboard device. A file given on the command line is opened by
        /// MainForm_Shown.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new MainForm());
        }
    }
}
