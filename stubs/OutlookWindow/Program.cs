// Part of the Outlook stand-in (stubs/OutlookModel), not Outlook: the window in which RDOMail.Display() shows an
// item, a program of its own as Outlook's windows are. Arguments: a file of lines (the log line, the title, then
// the item's fields), which it deletes, and the log to which it adds the log line once the window is shown.
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace interop.outlookmodel
{
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            string[] lines = File.ReadAllLines(args[0]);
            File.Delete(args[0]);
            var f = new Form { Text = lines[1], Width = 360, Height = 260, StartPosition = FormStartPosition.CenterScreen };
            f.Controls.Add(new TextBox { Multiline = true, ReadOnly = true, Dock = DockStyle.Fill, Lines = lines.Skip(2).ToArray() });
            f.Shown += (o, a) => File.AppendAllText(args[1], lines[0] + Environment.NewLine);
            Application.Run(f);
        }
    }
}
