/*
 * Starts the Windows Forms loop with Form1 on an STA thread.
 */
using System;
using System.Windows.Forms;

namespace CB2000_1280GE
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.Run(new Form1());
        }
    }
}
