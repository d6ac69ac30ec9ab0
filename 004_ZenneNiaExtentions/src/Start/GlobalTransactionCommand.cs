using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ZenneNia.Extentions.InsertElements;

namespace ZenneNia.Extentions.Start
{
    /// <summary>
    /// Runs an insert-elements job in the shared transaction it commits and restarts as it goes
    /// (GlobalTransaction): what the job leaves is kept unless it fails.
    /// </summary>
    internal static class GlobalTransactionCommand
    {
        public static Result Run(Document document, string name, Func<Result> job)
        {
            GlobalTransaction.Transaction = new Transaction(document, name);
            GlobalTransaction.Transaction.Start();
            Result result = Result.Failed;
            try
            {
                result = job();
            }
            finally
            {
                if (GlobalTransaction.Transaction.HasStarted())
                {
                    if (result == Result.Failed)
                        GlobalTransaction.RollBackTransaction();
                    else
                        GlobalTransaction.CommitOnlyTransaction();
                }
                GlobalTransaction.Transaction = null;
            }
            return result;
        }
    }
}
