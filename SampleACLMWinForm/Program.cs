/*
 * Starts the sample form on an STA thread with visual styles enabled.
 */
using System;
using System.Windows.Forms;

namespace SampleACLMWinForm
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.Run(new FrmMain());
        }
    }
}
