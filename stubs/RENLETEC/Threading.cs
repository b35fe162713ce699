// Stand-in for the RENLETEC framework's BackgroundWorker (Galtarix.RENLETEC.Threading), which is
// not here: a background thread that calls DoWork after each delay until DoWork returns true or
// the worker is disposed.
using System;
using System.Threading;

namespace Galtarix.RENLETEC.Threading
{
    public abstract class BackgroundWorker : IDisposable
    {
        private readonly TimeSpan m_oDelay;
        private readonly ThreadPriority m_ePriority;
        private readonly ManualResetEvent m_oStop = new ManualResetEvent(false);

        protected BackgroundWorker(TimeSpan oDelay, ThreadPriority ePriority)
        {
            m_oDelay = oDelay;
            m_ePriority = ePriority;
        }

        protected void OnStart()
        {
            var thread = new Thread(Run) { IsBackground = true, Priority = m_ePriority, Name = GetBackgroundThreadName() };
            thread.Start();
        }

        private void Run()
        {
            while (!m_oStop.WaitOne(m_oDelay))
            {
                try
                {
                    if (DoWork()) return;
                }
                catch (Exception e)
                {
                    HandleException(e);
                }
            }
        }

        public void Dispose() { m_oStop.Set(); }

        protected abstract bool DoWork();
        protected abstract void HandleException(Exception oException);
        protected abstract string GetBackgroundThreadName();
    }
}
