/*
 * Runs the settings window, Form1, in a message loop until it closes.
 */
using System;
using System.Windows.Forms;

namespace nicolive2OBS_Setting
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
