/*
 * Runs Form1's message loop on a single-threaded apartment thread until the window closes.
 */
using System;
using System.Windows.Forms;

namespace NC9200Config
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
