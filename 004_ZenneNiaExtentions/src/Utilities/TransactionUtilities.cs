using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Utilities
{
    /// <summary>
    /// Transactions of the add-in's modeless commands, which open their own.
    /// </summary>
    public static class TransactionUtilities
    {
        /// <summary>
        /// A started transaction with the given name.
        /// </summary>
        public static Transaction Start(Document document, string name)
        {
            Transaction transaction = new Transaction(document, name);
            transaction.Start();
            return transaction;
        }

        public static TransactionStatus Commit(Transaction transaction)
        {
            return transaction.Commit();
        }

        public static TransactionStatus RollBack(Transaction transaction)
        {
            return transaction.RollBack();
        }

        public static TransactionStatus GetStatus(Transaction transaction)
        {
            return transaction.GetStatus();
        }
    }
}
