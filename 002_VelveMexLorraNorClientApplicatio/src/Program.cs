/*
 * Runs the Windows Forms client as a single instance: a mutex named after the product detects a
 * running copy, otherwise a splash dialog is shown and the main window runs the message loop.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using VelveMex.LorraNor.ClientApplication.Controls;

namespace VelveMex.LorraNor.ClientApplication
{
    static class Program
    {
        /// <summary>
        /// Punto di ingresso principale dell'applicazione.
        /// </summary>
        [STAThread]
        static void Main()
        {
            
            bool createdNew;
            // createdNew is false when a mutex with this name already exists, meaning another
            // instance holds it.
            Mutex m = new Mutex(true, Application.ProductName, out createdNew);
            if (!createdNew)
            {
                MessageBox.Show("Non è possibile aprire più istanze di LorraNor",
                                "LorraNor", MessageBoxButtons.OK, MessageBoxIcon.Warning); 
                return;
            }

            
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            SplashHelper.Show(typeof(SplashDialog));
            LorraNorMainWnd f = new LorraNorMainWnd();

            Application.Run(f);
            // Keeps the mutex from being collected while the window runs.
            GC.KeepAlive(m);
        }
    }
}
