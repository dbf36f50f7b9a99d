using System;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace LordaTia.Tests
{
    public class MainFormTests
    {
        [Fact]
        public void MainWindowOpensAndCloses()
        {
            // The settings live in the user's configuration folders; a fresh folder keeps a real
            // configuration from being read or overwritten.
            string home = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(home, "config"));
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(home, "data"));
            Exception error = null;
            bool shownAndOpen = false;
            Thread ui = new Thread(() =>
            {
                ThreadExceptionEventHandler onError = (s, e) => error = e.Exception;
                Application.ThreadException += onError;
                try
                {
                    using (MainForm form = new MainForm())
                    {
                        form.Show();
                        // Runs Shown: the 3D device, the tool windows and the recent folders.
                        Application.DoEvents();
                        shownAndOpen = form.Visible && !form.IsDisposed;
                        form.Close();
                        Application.DoEvents();
                    }
                }
                catch (Exception e)
                {
                    error = e;
                }
                finally
                {
                    Application.ThreadException -= onError;
                }
            });
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            ui.Join();
            Directory.Delete(home, true);
            Assert.Null(error);
            Assert.True(shownAndOpen);
        }
    }
}
