// Stand-in for the phone's web browser (iexplore.exe), a host program that is not rebuilt: it
// opens a window showing the address it was started with, until it is closed or killed.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Browser
{
    public static class Program
    {
        [STAThread]
        public static void Main(string[] args)
        {
            Form window = new Form();
            window.Text = "Browser";
            window.ClientSize = new Size(240, 300);
            Label address = new Label();
            address.Dock = DockStyle.Fill;
            address.Text = args.Length > 0 ? args[0] : "";
            window.Controls.Add(address);
            Application.Run(window);
        }
    }
}
