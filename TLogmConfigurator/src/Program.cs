/*
 * Starts the Windows Forms application, opening a log-in form when the parameters enable
 * multi-user mode, otherwise the main form directly.
 */
using System;
using System.Windows.Forms;

namespace TLogmConfigurator
{
  static class Program
  {
    /// <summary>
    /// The main entry point for the application.
    /// </summary>
    [STAThread]
    static void Main()
    {
      Application.EnableVisualStyles();
      // Both settings must precede creating any window, so they run before the parameters and
      // forms.
      Application.SetCompatibleTextRenderingDefault(false);

      Parameters Options = new Parameters();
      if (Options.MultiUser)
      {
        Application.Run(new LogInForm());
        Application.Exit();
      }
      else
      {
        Application.Run(new MainForm());
        Application.Exit();
      }
    }
  }
}
