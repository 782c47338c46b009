using System;
using System.Windows.Forms;
using Solvero.Licensing;

namespace Solvero.Licensing.Example
{
    internal static class Program
    {
        [STAThread]
        private static void Main()
        {
            // Without a valid activation, Check shows the activation window and ends the program.
            LicenseGate.Check("SolveroExample");
            Application.Run(new Form { Text = "Solvero Example", Controls = { new Label { Text = "Activated.", Left = 20, Top = 20 } } });
        }
    }
}
