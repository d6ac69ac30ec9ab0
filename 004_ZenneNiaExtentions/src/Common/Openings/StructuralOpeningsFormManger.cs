using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Tallenex.Mui;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.CutOpening.PersistenceData;
using ZenneNia.Extentions.Utilities;
using MessageBoxIcon = System.Windows.Forms.MessageBoxIcon;

namespace ZenneNia.Extentions.Common.Openings
{
    /// <summary>
    /// Structural openings for the modeless inspection browser: the openings recorded for windows
    /// and doors of the project and its links, with the changes found since they were cut, and new
    /// pairs (a window or door with a wall it should cut and no opening yet) as virtual rows. The
    /// browser shows each opening with its wall (the host rows) under the change found on it.
    /// </summary>
    public class StructuralOpeningsFormManger
    {
        public const string SelectedParametersFile = "sp_StructuralOpenings.xml";

        private readonly UIApplication _uiApp;

        public StructuralOpeningsFormManger(UIApplication uiApp)
        {
            _uiApp = uiApp;
        }

        /// <summary>Reads the pairs and shows them in the caller's modeless browser; says so when there are none.</summary>
        public void RecheckWithLikedFile(ModlessInsertUpdate owner, out HashSet<ElementInfoCS> selectedElements, bool showOpeningHost)
        {
            selectedElements = new HashSet<ElementInfoCS>();
            Data data = Recheck();
            if (data == null)
            {
                MessageBoxUtilities.ShowText(Localization.GetString("messageNoStructuralOpenings",
                    "No window or door cuts a wall of the project, and no structural opening is recorded."), MessageBoxIcon.Information);
                return;
            }
            owner.ModifyElementsModless(data.VirtualRows, data.Documents, data.Elements, selectedElements, SelectedParametersFile,
                data.LinkedDocuments, data.Openings, data.Relations, data.AdditionalInfo, null, showOpeningHost);
        }

        /// <summary>Reads the pairs again into the caller's open browser.</summary>
        public void RecheckWithLikedFileRefresh(ModlessInsertUpdate owner)
        {
            if (owner.modifyFormModless == null)
                return;
            Data data = Recheck() ?? new Data();
            owner.modifyFormModless.RefreshOpenings(data.VirtualRows, data.Elements, data.Relations, data.AdditionalInfo);
        }

        private class Data
        {
            public List<Tuple<ElementInfoCS, DataRow>> VirtualRows = new List<Tuple<ElementInfoCS, DataRow>>();
            public List<Document> Documents;
            public List<DocumentInfo> LinkedDocuments;
            public List<ElementInfoCS> Elements = new List<ElementInfoCS>();
            public List<OpeningInfo> Openings = new List<OpeningInfo>();
            public DataTable Relations = BidBrowserModify2.NewElementRelations();
            public DataTable AdditionalInfo = NewAdditionalInfo();
        }

        private static DataTable NewAdditionalInfo()
        {
            DataTable table = new DataTable("AdditionalInfo");
            table.Columns.Add(GlobalConstantsBid.ColumnName_UNIQUE_ID, typeof(string));
            table.Columns.Add(GlobalParametersOpenings.ChangeTypeOpeningFiledName, typeof(object));
            table.Columns.Add(GlobalConstantsBid.ColumnName_OpeningInfo, typeof(object));
            return table;
        }

        /// <summary>The pairs with their changes as the browser's rows; null when there are none.</summary>
        private Data Recheck()
        {
            ModelDataAnalyzer analyzer = new ModelDataAnalyzer(_uiApp, true);
            if (!analyzer.ExtractStructuralPairs())
                return null;
            analyzer.DefineStructuralOpeningsElementChanges(analyzer.InsertedPairs);
            Data data = new Data { Documents = analyzer.DocManager.AllDocuments, LinkedDocuments = analyzer.DocManager.LinkedDocumentsInfo };
            HashSet<string> added = new HashSet<string>();
            foreach (ElementPair pair in analyzer.InsertedPairs)
            {
                Element host = pair.HostElement == null ? null : pair.HostElement.oElement;
                Element cutting = pair.CuttingElement == null ? null : pair.CuttingElement.oElement;
                string uniqueId;
                if (pair.oElement != null)
                {
                    uniqueId = pair.oElement.UniqueId;
                    if (added.Add(uniqueId))
                        data.Elements.Add(new ElementInfoCS(pair.oElement));
                }
                else if (cutting != null)
                {
                    uniqueId = "new:" + cutting.UniqueId + ":" + (host == null ? "" : host.UniqueId);
                }
                else
                {
                    continue;
                }
                DataRow info = data.AdditionalInfo.Rows.Add(uniqueId, pair.PairStateType, pair);
                if (pair.oElement == null)
                    data.VirtualRows.Add(new Tuple<ElementInfoCS, DataRow>(new ElementInfoCS(cutting) { ReadOnly = true }, info));
                if (host != null)
                {
                    if (added.Add(host.UniqueId))
                        data.Elements.Add(new ElementInfoCS(host));
                    data.Relations.Rows.Add(uniqueId, host.UniqueId);
                }
                data.Openings.Add(pair);
            }
            return data.Openings.Count == 0 ? null : data;
        }

        /// <summary>
        /// Cuts the openings of the new pairs (in a type the user picks) and brings the changed ones
        /// up to date (moved, resized, rehosted, deleted with their window or door), then keeps the
        /// records of all the pairs that have an opening. False when the user cancels the type.
        /// </summary>
        public static bool InsertUpdateOpenings(UIApplication uiApp, List<ElementPair> pairs, List<ElementPair> allPairs)
        {
            Document document = uiApp.ActiveUIDocument.Document;
            FamilySymbol openingType = null;
            if (pairs.Any(pair => pair.PairStateType == ElementChangeType.Add))
            {
                openingType = ModelDataAnalyzer.PromptToSelectFamilySymbolForStructuralOpening(uiApp);
                if (openingType == null)
                    return false;
            }
            CutDocumentManager docManager = new CutDocumentManager(uiApp, true);
            using (Transaction transaction = new Transaction(document, Localization.GetString("commandStructuralOpenings", "Structural openings")))
            {
                transaction.Start();
                foreach (ElementPair pair in pairs)
                {
                    ElementChangeTypeResult result = ElementChangeTypeResult.None;
                    pair.InsertUpdateStructuralOpening(docManager, openingType, ref result);
                }
                StructuralElementPairCollection.SaveElementPairs(document, allPairs
                    .Where(pair => pair.oElement != null && pair.PairStateType != ElementChangeType.Delete && pair.PairStateType != ElementChangeType.Add).ToList());
                transaction.Commit();
            }
            return true;
        }
    }
}
