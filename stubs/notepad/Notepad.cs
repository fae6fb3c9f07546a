// Stand-in for Windows Notepad: shows the text file named on its command line in a window, as the
// programs expect when they start "notepad <file>" to let the user read a log.
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace Notepad
{
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            string path = string.Join(" ", args).Trim('"');
            var text = new TextBox { Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, WordWrap = false, Dock = DockStyle.Fill, Font = new Font(FontFamily.GenericMonospace, 9) };
            text.Text = File.Exists(path) ? File.ReadAllText(path) : "";
            var form = new Form { Text = Path.GetFileName(path) + " - Notepad", Size = new Size(800, 600) };
            form.Controls.Add(text);
            Application.Run(form);
        }
    }
}
