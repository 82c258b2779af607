using System;
using System.IO;

namespace Tasks.Base
{
    /// <summary>
    /// When a task runs: every Interval, the first time at once.
    /// </summary>
    public class Trigger
    {
        public Trigger(TimeSpan interval)
        {
            Interval = interval;
            NextRun = DateTime.MinValue;
        }

        public TimeSpan Interval { get; }
        public DateTime NextRun { get; private set; }

        /// <summary>
        /// True when the task is due at now; the next run is then set one interval on.
        /// </summary>
        public bool IsDue(DateTime now)
        {
            if (now < NextRun) return false;
            NextRun = now + Interval;
            return true;
        }

        public override string ToString()
        {
            return "every " + Interval.TotalMinutes + " minutes";
        }
    }

    /// <summary>
    /// Writes timestamped lines to a task's log file.
    /// </summary>
    public class TaskLog
    {
        private static readonly object Lock = new object();
        private readonly FileInfo logFile;
        private readonly string name;

        public TaskLog(string name, FileInfo logFile)
        {
            this.name = name;
            this.logFile = logFile;
        }

        public void Info(string message) { Write("INFO", message); }
        public void Debug(string message) { Write("DEBUG", message); }
        public void Error(string message) { Write("ERROR", message); }

        private void Write(string level, string message)
        {
            lock (Lock)
            {
                if (logFile.DirectoryName != null) Directory.CreateDirectory(logFile.DirectoryName);
                File.AppendAllText(logFile.FullName, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} {level} [{name}] {message}{Environment.NewLine}");
            }
        }
    }

    public abstract class TaskBase
    {
        protected TaskBase(string name, string description, Trigger trigger, FileInfo logFile)
        {
            Name = name;
            Description = description;
            Trigger = trigger;
            Log = new TaskLog(name, logFile);
        }

        public string Name { get; }
        public string Description { get; }
        public Trigger Trigger { get; }
        public TaskLog Log { get; }

        public abstract void Execute();
    }
}
