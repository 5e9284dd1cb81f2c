/*
 * Runs a delegate on a single-threaded apartment thread. It calls the delegate inline when the
 * caller is already STA; otherwise it starts a background STA thread, blocks until that thread
 * finishes, and rethrows on the caller any exception the delegate raised. The generic overload
 * does the same and also returns the delegate's value.
 */
using System.Runtime.Versioning;

namespace CyriLio.Com
{
    [SupportedOSPlatform("windows")]
    public static class Sta
    {
        public static void Run(Action action)
        {
            if (Thread.CurrentThread.GetApartmentState() == ApartmentState.STA)
            {
                action();
                return;
            }

            // Set on the worker thread and read only after done.Wait returns.
            Exception? captured = null;
            var done = new ManualResetEventSlim(false);
            var t = new Thread(() =>
            {
                try { action(); } catch (Exception ex) { captured = ex; }
                finally { done.Set(); }
            });
            // A background thread does not keep the process alive on shutdown.
            t.IsBackground = true;
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
            done.Wait();
            if (captured is not null) throw captured;
        }

        public static T Run<T>(Func<T> func)
        {
            if (Thread.CurrentThread.GetApartmentState() == ApartmentState.STA)
                return func();

            T result = default!;
            Exception? captured = null;
            ManualResetEventSlim? done = new ManualResetEventSlim(false);
            var t = new Thread(() =>
            {
                try { result = func(); } catch (Exception ex) { captured = ex; }
                finally { done.Set(); }
            });
            t.IsBackground = true;
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
            done.Wait();
            if (captured is not null) throw captured;
            return result;
        }
    }
}
