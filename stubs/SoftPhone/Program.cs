// Stand-in for the softphone program that devITP starts from SoftPhone\SoftPhone_Hide.exe beside the
// client: it is not the real softphone. It only opens the window whose title devITP looks for, so
// that devITP can find, hide, show and move it, and runs until it is closed or killed.
using System;
using System.Windows.Forms;

namespace SoftPhone
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            var form = new Form { Text = "OfficeServ Softphone 1.3", Width = 240, Height = 120 };
            form.Controls.Add(new Label { Text = "Softphone stand-in", Dock = DockStyle.Fill });
            Application.Run(form);
        }
    }
}
