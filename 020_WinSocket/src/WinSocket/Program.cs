/*
 * Starts the program as a tray application and lets only one copy run, using a named mutex shared
 * between processes. The first copy adds a tray icon with an open and an exit menu, then runs a
 * minimized form hidden from the taskbar as its message loop. Any later copy only shows a warning.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using System.Drawing;

namespace WinSocket
{
    static class Program
    {

        static readonly Mutex mutex = new Mutex(true, "{dbb55e53-d7e1-43af-8411-f1e3b4712345}");

        [STAThread]
        static void Main()
        {
            // A zero timeout means this check never waits. The first process already owns the
            // mutex from its constructor, so the check passes. A later copy finds it held and gets
            // false at once.
            if (mutex.WaitOne(TimeSpan.Zero, true))
            {
                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);

                NotifyIcon notify = new NotifyIcon();
                notify.ContextMenuStrip = GetContext();
                // The path resolves against the folder that holds the executable.
                notify.Icon = new System.Drawing.Icon(System.IO.Path.Combine(Application.StartupPath, @"icoPro.ico"));
                notify.Visible = true;

                Form1 winsocket = new Form1();
                winsocket.WindowState = FormWindowState.Minimized;
                winsocket.ShowInTaskbar = false;
                Application.Run(winsocket);
            }
            else
            {
                MessageBox.Show("Solo se permite una instancia del programa ejecutandosé.", "Winsoket", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Application.Exit();
            }



        }

        private static ContextMenuStrip GetContext()
        {
            ContextMenuStrip menu = new ContextMenuStrip();
            menu.Items.Add("Abrir", null, Open_Form);
            menu.Items.Add("Salir", null, Exit_Click);
            return menu;
        }

        private static void Exit_Click(object sender, EventArgs e) {
            Application.Exit();
        }

        private static void Open_Form(object sender, EventArgs e)
        {
            Form1 windows = new Form1();
            // Each click builds a new form, which stays open until the user closes it.
            windows.ShowDialog();
        }
    }

}
