using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;
using Timer = System.Windows.Forms.Timer;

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
        internal static void OnMainForm(Action<MainForm> job)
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
            // libgdiplus has aborted a test host while deleting a font: what the window left is
            // finalized here, while no window draws.
            GC.Collect();
            GC.WaitForPendingFinalizers();
            if (error != null)
                throw new Exception("On the main window: " + error.Message, error);
        }

        /// <summary>
        /// Calls a method of a window or control as its menu, button or event would; event
        /// handlers get (null, EventArgs.Empty) unless args are given.
        /// </summary>
        internal static object Call(object owner, string method, params object[] args)
        {
            MethodInfo m = owner.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            if (args.Length == 0 && m.GetParameters().Length == 2)
                args = new object[] { null, EventArgs.Empty };
            try
            {
                return m.Invoke(owner, args);
            }
            catch (TargetInvocationException e)
            {
                throw e.InnerException;
            }
        }

        static FieldInfo FieldOf(object owner, string name)
        {
            Type type = owner.GetType();
            while (type.GetField(name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic) == null)
                type = type.BaseType;
            return type.GetField(name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
        }

        /// <summary>
        /// A field of a window, control or dialog, its own or its base class's.
        /// </summary>
        internal static T Get<T>(object owner, string name)
        {
            return (T)FieldOf(owner, name).GetValue(owner);
        }

        internal static void SetField(object owner, string name, object value)
        {
            FieldOf(owner, name).SetValue(owner, value);
        }

        static int answering = 0;

        /// <summary>
        /// Runs call on the window's thread and answers, in order, the modal dialogs it opens
        /// (the wait dialog closes by itself). A timer does not tick again inside its own tick, so
        /// an answer answers the dialogs it opens through Answering itself. An unexpected dialog,
        /// a failed answer or one that leaves its dialog open closes that dialog and fails the
        /// test, so that nothing waits for ever.
        /// </summary>
        internal static void Answering(Action call, params Action<Form>[] answers)
        {
            int level = ++answering;
            int next = 0;
            List<Form> answered = new List<Form>();
            Exception error = null;
            using (Timer timer = new Timer { Interval = 50 })
            {
                timer.Tick += (s, e) =>
                {
                    if (level != answering) return;
                    Form dialog = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible && !f.InvokeRequired && !(f is WaitForm));
                    if (dialog == null || answered.Contains(dialog)) return;
                    answered.Add(dialog);
                    try
                    {
                        if (next == answers.Length)
                            throw new Exception("Unexpected dialog " + dialog.GetType().Name);
                        answers[next++](dialog);
                        if (dialog.DialogResult == DialogResult.None)
                            throw new Exception("The answer left " + dialog.GetType().Name + " open");
                    }
                    catch (Exception x)
                    {
                        error = error ?? x;
                        dialog.DialogResult = DialogResult.Cancel;
                    }
                };
                timer.Start();
                try
                {
                    call();
                }
                finally
                {
                    answering--;
                }
            }
            if (error != null)
                throw error;
            Assert.Equal(answers.Length, next);
        }

        /// <summary>
        /// An answer that runs prepare, if given, on the dialog, then clicks its button of that
        /// text (a message box, a file dialog, a form). A file dialog takes the file name set on it.
        /// </summary>
        internal static Action<Form> Click(string button, Action<Form> prepare = null)
        {
            return dialog =>
            {
                if (prepare != null)
                    prepare(dialog);
                // Mono's file dialog makes thumbnails of the images it lists on a thread that
                // waits for the dialog's thread; closing the dialog meanwhile waits for that thread
                // for ever. Forgotten here, the thread ends by itself.
                foreach (Control view in Controls(dialog).Where(c => c.GetType().Name == "MWFFileView"))
                    SetField(view, "thumbCreator", null);
                Controls(dialog).OfType<Button>().First(b => b.Text.Replace("&", "") == button).PerformClick();
            };
        }

        static IEnumerable<Control> Controls(Control parent)
        {
            foreach (Control c in parent.Controls)
            {
                yield return c;
                foreach (Control inner in Controls(c))
                    yield return inner;
            }
        }

        /// <summary>
        /// An answer that keeps a message box's text and clicks its button of that text.
        /// </summary>
        internal static Action<Form> Reply(List<string> said, string button)
        {
            return Click(button, box => said.Add(Get<string>(box, "msgbox_text")));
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
