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
            // The settings then live in the test folder, not in the user's configuration.
            Assert.True(Directory.Exists(TestEnv.Folder));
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
            Assert.Null(error);
            Assert.True(shownAndOpen);
        }
    }
}
