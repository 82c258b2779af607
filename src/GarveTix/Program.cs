using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Tasks.Base;

namespace GarveTix
{
    /// <summary>
    /// The service's start: creates the tasks named in the setting Tasks, each with a Trigger of
    /// TaskInterval minutes and the log file LogFile, and runs each whenever it is due.
    /// </summary>
    public static class Program
    {
        public static void Main()
        {
            var logFile = new FileInfo(ConfigSettings.GetSetting("LogFile", "GarveTix.log"));
            var tasks = CreateTasks(ConfigSettings.GetSetting("Tasks", ""), ConfigSettings.GetSetting("TaskInterval", 5.0), logFile);
            while (true)
            {
                RunDueTasks(tasks, DateTime.Now);
                Thread.Sleep(1000);
            }
        }

        /// <summary>
        /// A task for each comma-separated class name in GarveTix.Tasks; a name that is no task is
        /// logged and skipped.
        /// </summary>
        public static List<TaskBase> CreateTasks(string names, double intervalMinutes, FileInfo logFile)
        {
            var tasks = new List<TaskBase>();
            var log = new TaskLog("GarveTix", logFile);
            foreach (string name in names.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(n => n.Trim()))
            {
                Type type = typeof(Program).Assembly.GetType("GarveTix.Tasks." + name);
                if (type == null || !typeof(TaskBase).IsAssignableFrom(type))
                {
                    log.Error("No task is named " + name + "; skipped");
                    continue;
                }
                var trigger = new Trigger(TimeSpan.FromMinutes(intervalMinutes));
                tasks.Add((TaskBase)Activator.CreateInstance(type, trigger, logFile));
                log.Info("Created task " + name + ", " + trigger);
            }
            return tasks;
        }

        public static void RunDueTasks(List<TaskBase> tasks, DateTime now)
        {
            foreach (TaskBase task in tasks)
            {
                if (task.Trigger.IsDue(now)) task.Execute();
            }
        }
    }
}
