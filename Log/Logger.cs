using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Text;

namespace Log
{
    /// <summary>
    /// Info lines are queued under their key; End writes the key's queue to the log as one block.
    /// </summary>
    public enum QueueStatus
    {
        Info,
        End
    }

    /// <summary>
    /// The file logger of the print service, the print library and the tax service. Lines go to
    /// a file a day in the folder that the appSetting LogFilePath names (default: Log beside the
    /// program).
    /// </summary>
    public static class Logger
    {
        private static readonly object mylock = new object();
        private static readonly Dictionary<string, StringBuilder> queues = new Dictionary<string, StringBuilder>();

        public static void Writer(string message)
        {
            Write(Line(message));
        }

        public static void Writer(Exception ex)
        {
            Write(Line(ex.ToString()));
        }

        public static void Writer(string key, QueueStatus status, string message)
        {
            lock (mylock)
            {
                StringBuilder queue;
                if (!queues.TryGetValue(key, out queue))
                    queues[key] = queue = new StringBuilder();
                queue.Append(Line(key + " " + message));
                if (status == QueueStatus.End)
                {
                    queues.Remove(key);
                    Write(queue.ToString());
                }
            }
        }

        public static void Writer(string key, QueueStatus status, Exception ex)
        {
            Writer(key, status, ex.ToString());
        }

        private static string Line(string message)
        {
            return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + "  " + message + Environment.NewLine;
        }

        private static void Write(string text)
        {
            string folder = ConfigurationManager.AppSettings["LogFilePath"];
            if (string.IsNullOrEmpty(folder))
                folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log");
            lock (mylock)
            {
                Directory.CreateDirectory(folder);
                File.AppendAllText(Path.Combine(folder, DateTime.Now.ToString("yyyyMMdd") + ".log"), text, Encoding.UTF8);
            }
        }
    }
}
