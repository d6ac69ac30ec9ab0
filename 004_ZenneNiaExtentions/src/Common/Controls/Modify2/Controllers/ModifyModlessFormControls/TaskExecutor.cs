/*
 * Keeps a process-wide task runner, an Action<Action>, in AppDomain data under a name, so callers
 * can hand work to whichever runner was registered. Lookups fall back to ExecuteTask, which runs
 * the task directly on the calling thread. Every method catches and discards exceptions, so a
 * failed registration, lookup or task ends silently.
 */
using System;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;


namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls
{
    public static class TaskExecutor
    {
        /// <summary>
        /// Overwrites any value already stored under the same name. Storing null makes later
        /// lookups fall back to ExecuteTask.
        /// </summary>
        public static void SetModellesTaskExecutor(Action<Action> modelessTaskExecutor, string domainName = "ZenneNia.Extentions.Modeless_Task_Executor")
        {
            try
            {

                try
                {
                    AppDomain.CurrentDomain.SetData(domainName, modelessTaskExecutor);
                }
                catch
                { }
            }
            catch
            { }

        }

        public static Action<Action> GetModellesTaskExecutor(string domainName = "ZenneNia.Extentions.Modeless_Task_Executor")
        {
            try
            {
                // A blank name is looked up under the default key instead.
                if (string.IsNullOrWhiteSpace(domainName))
                {
                    domainName = "ZenneNia.Extentions.Modeless_Task_Executor";
                }

                object data = AppDomain.CurrentDomain.GetData(domainName);

                if (data != null)
                {
                    // A value of any other type under the key is ignored, and the direct runner is
                    // returned instead.
                    if (data is Action<Action>)
                    {
                        return (Action<Action>)data;
                    }

                }

            }

            catch
            { }

            return ExecuteTask;

        }

        /// <summary>
        /// A null task is ignored, and exceptions thrown by the task are discarded.
        /// </summary>
        public static void ExecuteTask(Action task)
        {
             try
            {
                if (task != null)
                {
                    task();
                }
            }
            catch { }

        }

        /// <summary>
        /// Uses the default key. The registered runner, or ExecuteTask if none is registered,
        /// receives the task.
        /// </summary>
        public static void ExecuteTaskModalOrModless(Action task)
        {
            try
            {
                Action<Action> modalTaskExecutor = GetModellesTaskExecutor("ZenneNia.Extentions.Modeless_Task_Executor");

                if (modalTaskExecutor != null)
                {
                    modalTaskExecutor(task);
                }
            }
            catch { }
        }

        public static void ExecuteTaskModalOrModless(Action task, string domainName)
        {
            try
            {
                Action<Action> modalTaskExecutor = GetModellesTaskExecutor(domainName);

                if (modalTaskExecutor != null)
                {
                    modalTaskExecutor(task);
                }
            }
            catch { }
        }
    }
}
