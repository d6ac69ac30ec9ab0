/*
 * Holds one shared Revit Transaction and its failure options in static state, so different callers
 * can start, commit, restart or roll back the same transaction. A caller must assign Transaction
 * first; every method does nothing while it is null. Each method swallows any exception the Revit
 * call throws, so failures are silent.
 */
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.InsertElements
{
    public static class GlobalTransaction
    {
        private static Transaction _transaction;
        /// <summary>
        /// Only stored here; among these methods, only CommitTransactionWallPlus applies it to the
        /// transaction.
        /// </summary>
        private static FailureHandlingOptions failOpt;

        /// <summary>
        /// Fail options of current Transaction
        /// </summary>
        public static FailureHandlingOptions FailOpt
        {
            get { return failOpt; }
            set { failOpt = value; }
        }

        /// <summary>
        /// Global transaction for pre deletion and grouping.
        /// </summary>
        public static Transaction Transaction
        {
            get { return _transaction; }
            set { _transaction = value; }
        }

        /// <summary>
        /// Starts transaction
        /// </summary>
        public static void StartTransaction()
        {
            if (_transaction != null)
            {
                try
                {
                    // An error from Start, such as the transaction already running, is swallowed.
                    _transaction.Start();
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Commits transaction and starts it again
        /// </summary>
        public static void CommitTransaction()
        {
            if (_transaction != null)
            {
                try
                {
                    // If Commit throws, Start is skipped and the transaction is left unstarted.
                    _transaction.Commit();
                    _transaction.Start();
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Commits transaction without new start
        /// </summary>
        public static void CommitOnlyTransaction()
        {
            if (_transaction != null)
            {
                try
                {
                    // Leaves the transaction closed; StartTransaction must run before it is used
                    // again.
                    _transaction.Commit();
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Transaction commit and new Transaction.
        /// </summary>
        public static void CommitTransactionWallPlus()
        {
            if (_transaction != null)
            {
                try
                {
                    // Commit failures are caught separately so that Start still runs, unlike in
                    // CommitTransaction.
                    try
                    {
                        _transaction.Commit();
                    }
                    catch
                    {
                    }

                    _transaction.Start();

                    // Re-applies the stored options to the newly started transaction; a null
                    // FailOpt leaves them untouched.
                    if (FailOpt != null)
                    {
                        _transaction.SetFailureHandlingOptions(FailOpt);
                    }
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// RollBack current transaction
        /// </summary>
        public static void RollBackTransaction()
        {
            if (_transaction != null)
            {
                try
                {
                    _transaction.RollBack();
                }
                catch
                {
                }
            }
        }
    }
}
