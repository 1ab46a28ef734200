/*
 * Starts the Windows Forms message loop on a MainForm built from the command-line arguments.
 */
using System;
using System.Windows.Forms;

namespace FireStoreExe
{
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            Application.Run(new MainForm(args));
        }
    }
}
