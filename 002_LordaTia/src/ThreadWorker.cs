/*
 * Abstract base for long-running work. Subclasses implement MaxProgress, Start and Stop and report
 * through NotifyProgress and NotifyCompleted, which call subscribed handlers synchronously on the
 * calling thread and do nothing when there are none.
 */
using System;
using System.Drawing.Imaging;
using System.Windows.Forms;


namespace LordaTia
{
    public abstract class ThreadWorker
    {
        public delegate void ProgressEventHandler(int progress);
        public delegate void CompleteEventHandler(bool canceled);

        public abstract int MaxProgress();
        public abstract void Start();
        public abstract void Stop();

        public bool CanStop { get; set; }
        public event ProgressEventHandler Progress;
        public event CompleteEventHandler Completed;

        public virtual void NotifyProgress(int progress)
        {
            if (this.Progress != null)
                this.Progress(progress);
        }

        public virtual void NotifyCompleted(bool canceled)
        {
            if (this.Completed != null)
                this.Completed(canceled);
        }

    }
}
