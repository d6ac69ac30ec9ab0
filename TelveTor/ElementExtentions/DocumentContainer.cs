/*
 * Wraps a UIApplication to reach the active document, its selection, display units and the entries
 * for its linked models. It keeps at most one Transaction and one SubTransaction in fields, so a
 * caller can start one in one call and end it in a later one. The Start methods return early while
 * one is already running, and the Commit methods end the running one and clear the field, so the
 * next Start creates a new one. AllDocumentsInfo is built on first read and kept for the life of
 * the container.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementUtils;

namespace TelveTor.ElementExtentions
{
    /// <summary>The open document of a form, with its transactions (one transaction and one sub-transaction at a time).</summary>
    public class DocumentContainer
    {
        private readonly UIApplication _uiApp;
        private readonly bool _includeLinks;
        private List<DocumentInfo> _allDocumentsInfo;
        private Transaction _transaction;
        private SubTransaction _subTransaction;

        /// <summary>
        /// Passes includeLinks false, so AllDocumentsInfo holds only the open document.
        /// </summary>
        public DocumentContainer(UIApplication uiApp) : this(uiApp, false)
        {
        }

        /// <param name="includeLinks">Whether AllDocumentsInfo also lists the linked models.</param>
        public DocumentContainer(UIApplication uiApp, bool includeLinks)
        {
            _uiApp = uiApp;
            _includeLinks = includeLinks;
        }

        public UIApplication UiApp
        {
            get { return _uiApp; }
        }

        public UIDocument ActiveUiDocument
        {
            get { return _uiApp.ActiveUIDocument; }
        }

        public Document CurrentProjectDocument
        {
            // This is read on every call, so it follows whichever document is active at that
            // moment. A transaction is bound to the document that was active when it started.
            get { return _uiApp.ActiveUIDocument.Document; }
        }

        public DisplayUnit DisplayUnitSystem
        {
            get { return CurrentProjectDocument.DisplayUnitSystem; }
        }

        /// <summary>The project's name from its project information ("" when it has none).</summary>
        public string ProjectInformationName
        {
            get
            {
                ProjectInfo info = CurrentProjectDocument.ProjectInformation;
                return info == null ? "" : info.Name;
            }
        }

        /// <summary>The open document followed by its linked models (see the constructor).</summary>
        public IEnumerable<DocumentInfo> AllDocumentsInfo
        {
            get
            {
                // Built once and reused, so links loaded or removed later do not appear.
                // visibleOnly and includeNested are passed as false, so links hidden in the view
                // stay in the list and links of linked models are not added.
                if (_allDocumentsInfo == null)
                    _allDocumentsInfo = DocumentInfo.GetAllDocumentsInformation(CurrentProjectDocument, false, false, _includeLinks);
                return _allDocumentsInfo;
            }
        }

        /// <summary>The elements selected in the open document.</summary>
        public ElementSet SelectedElementSet
        {
            get
            {
                ElementSet set = new ElementSet();
                // A new set is built on each read, so changing it does not change the document's
                // selection.
                foreach (Element element in SelectionUtils.GetElementsSelected(ActiveUiDocument)) set.Insert(element);
                return set;
            }
        }

        /// <summary>Starts a transaction unless one is open; failures are passed to preprocessor when given.</summary>
        public void StartTransaction(string name, IFailuresPreprocessor preprocessor)
        {
            // A second start while one is running is ignored, including its name and preprocessor,
            // so one commit ends both.
            if (_transaction != null && _transaction.HasStarted()) return;
            _transaction = new Transaction(CurrentProjectDocument, name);
            // With no preprocessor the transaction keeps its default failure handling.
            if (preprocessor != null)
            {
                FailureHandlingOptions options = _transaction.GetFailureHandlingOptions();
                options.SetFailuresPreprocessor(preprocessor);
                _transaction.SetFailureHandlingOptions(options);
            }
            _transaction.Start();
        }

        /// <summary>Commits the open transaction, or rolls it back when rollback is true; nothing when none is open.</summary>
        public void CommitTransaction(bool rollback, bool dispose = false)
        {
            if (_transaction == null) return;
            // A transaction that has already ended is not ended again, but the field is still
            // cleared below.
            if (_transaction.HasStarted() && !_transaction.HasEnded())
            {
                if (rollback) _transaction.RollBack();
                else _transaction.Commit();
            }
            // Without dispose the Transaction object is dropped without calling Dispose.
            if (dispose) _transaction.Dispose();
            _transaction = null;
        }

        public void StartSubTransaction()
        {
            // A running sub-transaction is kept, and one that has ended is replaced by a new one.
            if (_subTransaction != null && _subTransaction.HasStarted() && !_subTransaction.HasEnded()) return;
            // Revit only lets a sub-transaction start inside a running transaction, so
            // StartTransaction must come first.
            _subTransaction = new SubTransaction(CurrentProjectDocument);
            _subTransaction.Start();
        }

        public void CommitSubTransaction(bool rollback, bool dispose = false)
        {
            if (_subTransaction == null) return;
            if (_subTransaction.HasStarted() && !_subTransaction.HasEnded())
            {
                if (rollback) _subTransaction.RollBack();
                else _subTransaction.Commit();
            }
            if (dispose) _subTransaction.Dispose();
            // Clearing the field lets the next StartSubTransaction open a new one.
            _subTransaction = null;
        }

        public void RefreshActiveView()
        {
            ActiveUiDocument.RefreshActiveView();
        }

        public void RegenerateWithRefreshActiveView()
        {
            DocumentRefreshUtils.RegenerateWithRefreshActiveView(ActiveUiDocument);
        }
    }
}
