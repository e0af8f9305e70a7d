/*
 * Buffers log entries from any thread in a queue and writes them from one background thread to a
 * daily file. Entries that are not debug level are also echoed to the console. Start records the
 * process name, opens today's file and launches the thread. WriteLine formats the message on the
 * caller's thread and enqueues it. The thread drains the queue until Stop is called and the queue
 * is empty. The m_stopped flag ties these together: it gates WriteLine, ends the drain loop, and
 * is cleared only when a file opens.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using System.Threading;
using System.Diagnostics;

namespace TORLAFEN
{
    public class Log
    {
        static private TextWriter m_writer = null;
        static object SyncRoot = new object();
        static SyncQueue<LogItem> m_que = new SyncQueue<LogItem>();
        static string ProcName = string.Empty;
        static string logpath = "Log";
        /// <summary>
        /// Starts true, so WriteLine drops messages until createFile succeeds. It is volatile so
        /// the writer thread sees the change made by Stop.
        /// </summary>
        static volatile bool m_stopped = true;
        /// <summary>
        /// Date of the open file; Process compares each entry's date against it to decide when to
        /// roll to a new file.
        /// </summary>
        static DateTime m_date;
        static Thread m_Thread;

        public static void Start(string path)
        {
            logpath = path;
            Start();
        }

        public static void Start()
        {
            // Returns early while logging is running, so repeated calls open no second file and
            // start no second thread.
            if (!m_stopped)
                return;
            var cp = System.Diagnostics.Process.GetCurrentProcess();
            ProcName = Path.GetFileNameWithoutExtension(cp.MainModule.FileName);
            createFile(DateTime.Today);
            m_Thread = new Thread(ThreadProc);
            m_Thread.IsBackground = true;
            m_Thread.Priority = ThreadPriority.BelowNormal;
            m_Thread.Name = "Logger";
            // If createFile failed, m_stopped is still true, so the thread finds its loop
            // condition false and exits at once when the queue is empty.
            m_Thread.Start();
        }

        private static void createFile(DateTime date)
        {
            if (m_writer != null)
                m_writer.Close();
            m_date = date;
            if (!Directory.Exists(logpath))
                Directory.CreateDirectory(logpath);
            string filename = Path.Combine(logpath, ProcName + m_date.ToString("yyyyMMdd"));
            string fw = filename;
            // Tries at most ten names: the base name, then base_1 through base_9. After the tenth
            // failure i reaches 10, the loop ends and logging is left stopped.
            for (int i = 0; i < 10; )
            {
                try
                {
                    // Opens in append mode so later runs on the same day add to the file; ASCII
                    // encoding writes non-ASCII characters as '?'.
                    m_writer = new StreamWriter(fw + ".log", true, System.Text.Encoding.ASCII);
                    m_stopped = false;
                }
                catch
                {
                    fw = string.Format("{0}_{1}", filename, ++i);
                    continue;
                }
                return;
            }
            m_stopped = true;
        }

        public static void Stop()
        {
            // Setting the flag first makes WriteLine drop new messages; Join waits while the
            // thread drains what is already queued, so the writer closes only after the last
            // entry.
            m_stopped = true;
            m_Thread.Join();
            if (m_writer != null)
            {
                m_writer.Flush();
                m_writer.Close();
            }
        }

        public static void WriteLine(string format, params object[] args)
        {
            WriteLine(Severity.Dbg, format, args);
        }

        public static void WriteLine(Severity severity, string format, params object[] args)
        {
            if (m_stopped)
                return;
            try
            {
                // Formatting happens here, so argument values are captured when the message is
                // logged, not when it is written.
                m_que.Enqueue(new LogItem(severity, string.Format(format, args)));
            }
            catch (Exception ex)
            {
                // A bad format string or a mismatch with the arguments is logged as an error entry
                // instead of being thrown to the caller.
                m_que.Enqueue(new LogItem(severity, string.Format("log error {0} : format {1}, params {2}", ex, format, args.Length)));
            }
        }

        public class LogItem
        {
            public Severity Severity;
            public string Message;
            public string ThreadName;
            public DateTime Timestamp;
            static DateTime reftime;
            static Stopwatch sw;
            /// <summary>
            /// DateTime.Now is read only when the reference is refreshed; timestamps in between are
            /// the reference plus the stopwatch's elapsed time.
            /// </summary>
            static LogItem() { sw = new Stopwatch(); reftime = DateTime.Now; sw.Start(); }
            public LogItem(Severity severity, string message)
            {
                Severity = severity;
                Message = message;
                ThreadName = Thread.CurrentThread.Name;
                if (string.IsNullOrEmpty(ThreadName))
                    ThreadName = "System #" + Thread.CurrentThread.GetHashCode();
                // The lock stops threads from resetting the shared stopwatch mid-read. With
                // reference 10:00:00.000 and 2.5 s elapsed the timestamp is 10:00:02.500; after
                // more than a minute, the reference is re-read and the stopwatch restarts.
                lock (sw)
                {
                    if (sw.Elapsed > TimeSpan.FromMinutes(1))
                    {
                        reftime = DateTime.Now;
                        sw.Reset();
                        sw.Start();
                        Timestamp = reftime;
                    }
                    else
                        Timestamp = reftime + sw.Elapsed;
                }
            }
        }

        private static void ThreadProc()
        {
            // Keeps running after Stop until the queue is empty, so entries accepted before Stop
            // are still written.
            while (!m_stopped || m_que.Count > 0)
            {
                try
                {
                    // A null result means nothing was taken; the loop then re-checks its stop
                    // condition.
                    var x = m_que.Dequeue(10);
                    if (x != null)
                    {
                        Process(x.Severity, x.Message, x.ThreadName, x.Timestamp);
                    }
                }
                catch (Exception ex)
                {
                    // Errors go to the console, and the pause keeps a repeating failure from
                    // spinning the loop.
                    Console.WriteLine("Log exception: {0}", ex);
                    Thread.Sleep(100);
                }
            }
        }

        private static void Process(Severity severity, string message, string tname, DateTime timestamp)
        {
            // Debug entries go only to the file.
            if (severity != Severity.Dbg)
            {
                Console.WriteLine("{0}\t{1}\t{2}", timestamp.ToString("HH:mm"), severity, message);
            }
            // The first entry with a new date closes the current file and opens the file for that
            // date.
            if (m_date.Date != timestamp.Date)
                createFile(timestamp.Date);
            // Line breaks inside the message become tabs so each entry stays on one line; flushing
            // after every entry keeps the file current if the process ends.
            m_writer.WriteLine("{0}\t{1}\t{2}\t{3}", timestamp.ToString("HH:mm:ss.fff"), severity, tname,
                message.Replace('\r', '\t').Replace('\n', '\t'));
            m_writer.Flush();
        }

    }
}
