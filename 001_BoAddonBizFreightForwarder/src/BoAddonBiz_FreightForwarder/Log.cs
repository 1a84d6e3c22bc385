/*
 * Writes log entries to a dated file under the folder from the LogFilePath app setting. A single
 * instance comes from GetInstance with double-checked locking. The first construction creates a
 * message queue and starts a thread running DoWork. That thread takes queued messages and writes
 * them through Write. Once the queue is empty and Dispose has cleared ThreadState, it closes the
 * file and ends. Write opens the file on first use, and any error during writing is printed to the
 * console rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Threading;
using System.Configuration;

namespace BoAddonBiz_FreightForwarder
{
    class Log : IDisposable
    {
        /// <summary>
        /// Shared with the worker thread; dequeuing happens under a lock on the queue itself.
        /// </summary>
        private static Queue<string> MessageQueue;
        private static StreamWriter sw;
        /// <summary>
        /// True while the worker should keep polling. Dispose sets it false, and the worker then
        /// exits the next time it finds the queue empty.
        /// </summary>
        private static bool ThreadState;
        private static Log instance;
        private static object mylock = new object();
        private Log()
        {
            if (MessageQueue == null)
            {
                Log.ThreadState = true;
                MessageQueue = new Queue<string>();
                // A new Thread is a foreground thread by default, so it keeps running until
                // Dispose stops it.
                Thread thread = new Thread(DoWork);
                thread.Start();
            }
        }

        public static Log GetInstance()
        {
            if (instance == null)
            {
                lock (mylock)
                {
                    if (instance == null)
                    {
                        instance = new Log();
                    }
                }
            }
            return instance;
        }

        public void Write(string Message)
        {
            try
            {
                // The file is opened lazily. Its name takes the date at opening time and is kept
                // until CloseFile, so entries after midnight still go to the earlier day's file.
                if (sw == null)
                {
                    lock (mylock)
                    {
                        OpenFile();
                    }
                }
                // Each entry is a separator line, a timestamp with ten-thousandths of a second,
                // and the message. Flush makes it visible in the file at once.
                sw.WriteLine("*****************************************************************");
                sw.WriteLine("Datatime：" + System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ffff"));
                sw.WriteLine("Message：" + Message);
                sw.Flush();
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);

            }
        }

        public void Write(Exception Message)
        {
            try
            {
                if (sw == null)
                {
                    lock (mylock)
                    {
                        OpenFile();
                    }

                }
                sw.WriteLine("*****************************************************************");
                sw.WriteLine("Datatime：" + System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ffff"));
                // An exception is logged with its message, source, stack trace and throwing
                // method.
                sw.WriteLine("Message：" + Message.Message);
                sw.WriteLine("Source：" + Message.Source);
                sw.WriteLine("StackTrace：" + Message.StackTrace);
                sw.WriteLine("TargetSite：" + Message.TargetSite);
                sw.Flush();
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
            }
        }




        /// <summary>
        /// 线程方法 使用此线程处理日志写文件
        /// </summary>
        private void DoWork()
        {
            while (true)
            {
                // Polls about once per millisecond while idle. Null entries are dequeued but not
                // written.
                if (MessageQueue.Count > 0)
                {
                    string strMessage = null;
                    lock (MessageQueue)
                    {
                        strMessage = MessageQueue.Dequeue();
                        if (strMessage != null)
                        {
                            Write(strMessage);
                        }
                    }
                    continue;
                }
                else
                {
                    if (Log.ThreadState)
                    {
                        Thread.Sleep(1);
                        continue;
                    }
                    else
                    {
                        // Reached only after Dispose and an empty queue, so queued messages are
                        // written before the file closes.
                        this.CloseFile();
                        break;
                    }
                }
            }
        }
        private void CloseFile()
        {
            if (sw != null)
            {
                sw.Flush();
                sw.Close();
                sw.Dispose();
                // Resetting to null lets a later Write open the file again.
                sw = null;
            }
        }

        private void OpenFile()
        {

            // AppSettings returns null for a missing key, so ToString throws here and Write's
            // catch handles it. The "Log" folder is created if it does not exist.
            string path = ConfigurationManager.AppSettings["LogFilePath"].ToString() + @"\Log";
            string filename = "Log - " + System.DateTime.Now.ToString("yyyy-MM-dd") + ".log";
            if (!Directory.Exists(path))
                Directory.CreateDirectory(path);
            // Opens in append mode with UTF-8, so repeated runs on the same day add to one file.
            sw = new StreamWriter(path + @"\" + filename, true, Encoding.UTF8);
        }

        public void Dispose()
        {
            // Only signals the worker thread to stop once the queue is empty; the file is closed
            // by that thread, not here.
            Log.ThreadState = false;
        }
    }
}
