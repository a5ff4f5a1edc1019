/*
 * Runs this project's Form1 on an STA thread until it closes.
 */
using System;
using System.Windows.Forms;

namespace CB2000_2560CL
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
