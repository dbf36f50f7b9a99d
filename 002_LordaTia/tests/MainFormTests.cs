using System;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace LordaTia.Tests
{
    public class MainFormTests
    {
        /// <summary>
        /// Shows a main window on an STA thread, runs job on it, then clears the project (so that
        /// closing asks nothing) and closes it. An exception of the job or of the window's own
        /// handlers is thrown again here; a window still busy after a minute (a dialog nobody
        /// answers) fails the test.
        /// </summary>
        public static void OnMainForm(Action<MainForm> job)
        {
            Exception error = null;
            Thread ui = new Thread(() =>
            {
                // Mono posts every BackgroundWorker completion (the wait dialog's) to one static
                // control, made on the first thread that made a control; made anew here, they
                // reach this thread.
                Control posts = new Control();
                posts.CreateControl();
                typeof(WindowsFormsSynchronizationContext).GetField("invoke_control", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, posts);
                ThreadExceptionEventHandler onError = (s, e) => error = e.Exception;
                Application.ThreadException += onError;
                try
                {
                    using (MainForm form = new MainForm())
                    {
                        form.Show();
                        // Runs Shown: the 3D device, the tool windows and the recent folders.
                        Application.DoEvents();
                        job(form);
                        Call(form, "ClearProject");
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
            ui.IsBackground = true;
            ui.Start();
            if (!ui.Join(TimeSpan.FromMinutes(1)))
                throw new TimeoutException("The main window still waits after a minute");
            if (error != null)
                throw new Exception("On the main window: " + error.Message, error);
        }

        /// <summary>
        /// Calls a method of the window as its menu, button or event would; event handlers get
        /// (null, EventArgs.Empty) unless args are given.
        /// </summary>
        public static object Call(Form form, string method, params object[] args)
        {
            MethodInfo m = form.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            if (args.Length == 0 && m.GetParameters().Length == 2)
                args = new object[] { null, EventArgs.Empty };
            try
            {
                return m.Invoke(form, args);
            }
            catch (TargetInvocationException e)
            {
                throw e.InnerException;
            }
        }

        [Fact]
        public void MainWindowOpensAndCloses()
        {
            // The settings then live in the test folder, not in the user's configuration.
            Assert.True(Directory.Exists(TestEnv.Folder));
            bool shownAndOpen = false;
            OnMainForm(form => shownAndOpen = form.Visible && !form.IsDisposed);
            Assert.True(shownAndOpen);
        }
    }
}
