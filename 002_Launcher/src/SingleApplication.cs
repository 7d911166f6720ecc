using System.Threading;
using System.Windows.Forms;

namespace SingleInstance
{
    /// <summary>
    /// Runs the main window unless another launcher of this user already holds the mutex.
    /// </summary>
    public static class SingleApplication
    {
        public static void Run(Form mainForm)
        {
            using (var mutex = new Mutex(true, "Local\\iAccess.TimeStudio.Launcher", out bool createdNew))
            {
                if (!createdNew)
                    return;
                Application.Run(mainForm);
            }
        }
    }
}
