/*
 * Turns an interference-report HTML table into pairs of cutting and host elements, resolved
 * through a CutDocumentManager. ReadHtml drives the work: OpenHtmlDocument copies a file without
 * an HTML extension to tmp.html in isolated storage and loads it into a WebBrowser. The table rows
 * are then read as cell texts, from the browser or, when it has no document, from the file with
 * HtmlAgilityPack. CheckForHTMLFormat decides which column holds the cutting elements, and
 * CollectRelatedElementPairs builds the pairs. Each cell is expected to end in a colon-separated
 * segment of two space-separated words, the second an integer element id. Found pairs then get the
 * name and elevation of a level.
 */
namespace ZenneNia.Extentions.CutOpening.HtmlParser
{
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows.Forms;

    using Autodesk.Revit.DB;
    using Autodesk.Revit.UI;

    using TelveTor.ElementUtils;
    using TelveTor.Global;
    using TelveTor.Utilities;

    using Tallenex.Mui;
    using ZenneNia.Extentions.Common;
    using ZenneNia.Extentions.Common.Openings;
    using ZenneNia.Extentions.CutOpening.PersistenceData;
    using ZenneNia.Extentions.Utilities;

    using Application = System.Windows.Forms.Application;
    using ElementId = Autodesk.Revit.DB.ElementId;

    public class MepHtmlParser
    {
        /// <summary>
        /// Shared by every lookup below; ReadHtml does nothing unless both it and its AllDocuments
        /// are set.
        /// </summary>
        public CutDocumentManager CutDocuments;

        /// <summary>
        /// Browser whose Document supplies the table rows; each LoadHtml call replaces it.
        /// </summary>
        private WebBrowser wbData;

        /// <summary>
        /// Result of the last format check that succeeded in ReadHtml. It is true when the deciding
        /// row's third cell held a cutting-category element, which swaps the pipe and host columns.
        /// </summary>
        public bool isLinkedInverseDoc;

        /// <summary>
        /// Uses an existing manager, so its documents and category sets are shared with the caller.
        /// </summary>
        public MepHtmlParser(CutDocumentManager docManager)
        {
            this.CutDocuments = docManager;
        }

        /// <summary>
        /// Builds its own manager from the running Revit application.
        /// </summary>
        public MepHtmlParser(UIApplication uiApp)
        {
            this.CutDocuments = new CutDocumentManager(uiApp);
        }

        public void LoadHtml(string fullFilePath)
        {
            // Setting Url only starts navigation. ReadHtml pumps messages before reading Document
            // and parses the file itself when Document is null.
            this.wbData = new WebBrowser { Url = new System.Uri(fullFilePath) };
        }

        public void SetWebBrowser(WebBrowser wbData)
        {
            this.wbData = wbData;
        }

        /// <summary>
        /// Compares the extension case-insensitively with the two HTML extension constants. Any
        /// other file is copied to isolated storage as tmp.html, and the ref path is replaced by
        /// the copy's path, so ReadHtml's later file reads use the copy. Returns false only when
        /// that copy is not found.
        /// </summary>
        private bool OpenHtmlDocument(ref string fullFilePath)
        {
            var ext = System.IO.Path.GetExtension(fullFilePath);
            if (ext.ToLower() != GlobalConstants.FileExtention_HTM && ext.ToLower() != GlobalConstants.FileExtention_HTML)
            {
                fullFilePath = ApplicationData.CopyFile2IsolatedStorage(fullFilePath, "tmp.html");

                if (!InputOutputUtilities.FileExists(fullFilePath))
                {
                    return false;
                }
            }

            if (!string.IsNullOrWhiteSpace(fullFilePath))
            {
                this.LoadHtml(fullFilePath);
            }

            return true;
        }

        /// <summary>
        /// Returns false without assigning relatedPairs when the file is missing, the manager is
        /// not ready or opening fails. Returns false after a message box when no row could decide
        /// the column layout. Otherwise relatedPairs gets the collected list, and the result is
        /// true only if that list has at least one pair.
        /// </summary>
        public bool ReadHtml(ref List<ElementPair> relatedPairs, string fullFilePath)
        {
            if (InputOutputUtilities.FileExists(fullFilePath) && this.CutDocuments != null && this.CutDocuments.AllDocuments != null && this.OpenHtmlDocument(ref fullFilePath))
            {
                var htmlDoc = this.wbData.Document;

                try
                {
                    // Lets the browser process pending window messages so its document can fill
                    // in; any failure here is ignored.
                    Application.DoEvents();
                }
                catch
                {
                }

                // find link to inverse document; each row as its cells' texts (read from the file where the browser gives no document)
                var rows = htmlDoc != null ? htmlDoc.GetElementsByTagName("tr").Cast<HtmlElement>().Select(r => r.Children.Cast<HtmlElement>().Select(c => c.InnerText).ToArray()).ToList() : ReadRows(fullFilePath);

                // Check if html is correct
                var isLinkedInverseDoc = false;
                var htmlWasChecked = false;
                // htmlWasChecked stays false when no row's third cell resolved to an element of a
                // host or cutting category.
                isLinkedInverseDoc = this.CheckForHTMLFormat(rows, ref htmlWasChecked);

                if (!htmlWasChecked)
                {
                    MessageBox.Show(Localization.GetString("messageInterferenceCheckDataHasInvalidElementsPro"), ConfigAppDomain.GetComponentName(), MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }

                this.isLinkedInverseDoc = isLinkedInverseDoc;
                // Zero-based cell indexes: by default the second cell holds the cutting element
                // and the third the host; an inverse document swaps them.
                var pipeColumnIndex = 1;
                var hostColumnIndex = 2;
                if (isLinkedInverseDoc)
                {
                    pipeColumnIndex = 2;
                    hostColumnIndex = 1;
                }

                relatedPairs = this.CollectRelatedElementPairs(rows, pipeColumnIndex, hostColumnIndex);

                if (!relatedPairs.IsNullOrEmpty())
                {
                    foreach (var elementPair in relatedPairs)
                    {
                        // Level data is filled only when the element returned by GetPipe is in a
                        // cutting category. A failure on one pair is swallowed so the remaining
                        // pairs are still processed.
                        if (elementPair != null && elementPair.CuttingElement != null)
                        {
                            try
                            {
                                // Get level name where pipe is located
                                var pipe = this.CutDocuments.GetPipe(elementPair);
                                if (pipe != null && pipe.Category != null && pipe.Category.Id != null && this.CutDocuments.CuttingCategories.Contains(pipe.Category.Id.IntegerValue))
                                {
                                    var level = pipe.GetLevel();
                                    if (level != null)
                                    {
                                        elementPair.LevelName = level.Name;
                                        elementPair.LevelElementElevetion = level.Elevation;
                                    }
                                }
                            }
                            catch
                            {
                            }
                        }
                    }

                    // True even when no pair received a level.
                    return true;
                }

                return false;
            }

            return false;
        }

        /// <summary>
        /// Builds one pair per row whose cutting cell ends in a parsable id and whose cutting and
        /// host elements both resolve. Example: the cell "A.rvt : B : C 1234" splits on colons, and
        /// its last segment trims to "C 1234". That splits into two words, so the id is 1234. The
        /// text before each cell's first colon is the title passed to the manager's document
        /// lookup.
        /// </summary>
        private List<ElementPair> CollectRelatedElementPairs(List<string[]> htmlTableRowElems, int pipeColumnIndex, int hostColumnIndex)
        {
            var result = new List<ElementPair>();
            foreach (string[] htmlRowElem in htmlTableRowElems)
            {
                // У каждого элемента есть своя ссылка на файл Revit
                var pipeCell = htmlRowElem[pipeColumnIndex];
                if (pipeCell != null)
                {
                    var pipeCellSplit = pipeCell.Split(':');
                    if (pipeCellSplit.Length > 1)
                    {
                        var idStr = pipeCellSplit[pipeCellSplit.Length - 1].Trim();
                        var idSplit = idStr.Split(' ');
                        var id = 0;
                        if (idSplit.Length == 2 && int.TryParse(idSplit[1], out id))
                        {
                            var elementId = new ElementId(id);
                            // The host cell keeps its own colon segments: the last one supplies
                            // the host id and the first the document title.
                            var hostCell = htmlRowElem[hostColumnIndex].Split(':');
                            var pipeCell2 = htmlRowElem[pipeColumnIndex].Split(':');
                            var pipeDocument = this.CutDocuments.GetDocumentByTitleOrDefault(pipeCell2[0]);
                            var hostDocument = this.CutDocuments.GetDocumentByTitleOrDefault(hostCell[0]);

                            var pipe = this.CutDocuments.GetPipeFromPipeDocumentOrFallback(elementId, pipeDocument);
                            // Null when the host cell's last segment is not two words ending in an
                            // integer.
                            var hostId = GetHostId(hostCell);
                            var host = this.CutDocuments.GetHostFromHostDocumentOrFallback(hostId, hostDocument);
                            if (pipe != null && host != null)
                            {
                                // Null here means the host cell did not end in two words, and the
                                // row is dropped.
                                var pair = this.AddElementPair(pipe, host, hostCell);
                                if (pair != null)
                                {
                                    // Every collected pair is marked as an addition.
                                    pair.PairStateType = ElementChangeType.Add;
                                    result.Add(pair);
                                }
                            }
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>The table rows of the report file, each as its cells' texts.</summary>
        private static List<string[]> ReadRows(string fullFilePath)
        {
            var document = new HtmlAgilityPack.HtmlDocument();
            document.Load(fullFilePath);
            // SelectNodes gives null when there are no rows, so an empty list is returned. Only
            // element children count as cells, so whitespace text between tags is not taken, and
            // HTML entities in cell text are decoded.
            var rows = document.DocumentNode.SelectNodes("//tr");
            return rows == null ? new List<string[]>() : rows.Select(r => r.ChildNodes.Where(c => c.NodeType == HtmlAgilityPack.HtmlNodeType.Element)
                .Select(c => HtmlAgilityPack.HtmlEntity.DeEntitize(c.InnerText)).ToArray()).ToList();
        }

        #region Validation
        /// <summary>
        ///     Checks the table rows and tells whether the second column holds cutting elements (inverse document).
        /// </summary>
        private bool CheckForHTMLFormat(List<string[]> htmlElems, ref bool htmlWasChecked)
        {
            // Starts as true (inverse). The first row that decides sets htmlWasChecked and stops
            // the scan: a host-category element gives false, while a cutting-category element
            // leaves true. Rows with fewer than three cells are skipped, and an exception within a
            // row just moves on to the next row.
            var validFormat = true;
            foreach (string[] element in htmlElems)
            {
                if (element != null && element.Length > 2)
                {
                    try
                    {
                        // Only the third cell is inspected; it is parsed the same way as the
                        // cutting cell in CollectRelatedElementPairs.
                        var cell = element[2];
                        var isValidCell = false;

                        // Check PIPE cell
                        if (cell != null)
                        {
                            var reSplit = cell.Split(':');
                            if (reSplit.Length > 1)
                            {
                                var idStr = reSplit[reSplit.Length - 1].Trim();
                                var idSplit = idStr.Split(' ');
                                var id = 0;
                                if (idSplit.Length == 2 && int.TryParse(idSplit[1], out id))
                                {
                                    Element element1 = null;
                                    var parentDoc = this.CutDocuments.GetDocumentByTitleOrDefault(reSplit[0]);
                                    var isValidElement = false;
                                    if (parentDoc != null)
                                    {
                                        // The element is fetched by id through the manager, not
                                        // from parentDoc, and must pass either validity check.
                                        element1 = this.CutDocuments.GetElement(id);
                                        isValidElement = element1 != null && (this.CutDocuments.IsValidCuttingElement(element1) || this.CutDocuments.IsValidHost(element1));
                                    }

                                    if (isValidElement)
                                    {
                                        if (element1.Category != null && element1.Category.Id != null)
                                        {
                                            // The host test comes first, so an element whose
                                            // category is in both sets counts as a host.
                                            if (this.CutDocuments.HostCategories.Contains(element1.Category.Id.IntegerValue))
                                            {
                                                validFormat = false;
                                                isValidCell = true;
                                                htmlWasChecked = true;
                                                break;
                                            }

                                            if (this.CutDocuments.CuttingCategories.Contains(element1.Category.Id.IntegerValue))
                                            {
                                                isValidCell = true;
                                                htmlWasChecked = true;
                                                break;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Also reached when the titled document exists but the
                                        // element fails the checks. Every document in AllDocuments
                                        // is searched by id, and the first hit with a host or
                                        // cutting category decides.
                                        foreach (var doc in this.CutDocuments.AllDocuments)
                                        {
                                            element1 = CollectorUtils.GetElement(doc, id);
                                            if (element1 != null && element1.Category != null && element1.Category.Id != null)
                                            {
                                                if (this.CutDocuments.HostCategories.Contains(element1.Category.Id.IntegerValue))
                                                {
                                                    validFormat = false;
                                                    isValidCell = true;
                                                    htmlWasChecked = true;
                                                    // Leaves only the document loop; isValidCell then
                                                    // ends the row loop below.
                                                    break;
                                                }

                                                if (this.CutDocuments.CuttingCategories.Contains(element1.Category.Id.IntegerValue))
                                                {
                                                    isValidCell = true;
                                                    htmlWasChecked = true;
                                                    break;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }

                        if (isValidCell)
                        {
                            break;
                        }
                    }
                    catch
                    {
                    }
                }
            }

            return validFormat;
        }
        #endregion

        /// <summary>
        /// Reads the id from the host cell's last colon segment, e.g. " Wall 567" trims and splits
        /// into two words, giving 567. Any other shape gives null, including an empty array, whose
        /// indexing throws and is caught.
        /// </summary>
        private static ElementId GetHostId(string[] hostCell)
        {
            ElementId result = null;
            try
            {
                var idStr = hostCell[hostCell.Length - 1].Trim();
                var idSplit = idStr.Split(' ');
                var id = 0;
                if (idSplit.Length == 2 && int.TryParse(idSplit[1], out id))
                {
                    result = new ElementId(id);
                }
            }
            catch
            {
            }

            return result;
        }

        /// <summary>
        /// Wraps the resolved elements in an ElementPair and copies naming data from the host cell.
        /// Returns null after a warning message when the cell's last segment is not exactly two
        /// words.
        /// </summary>
        private ElementPair AddElementPair(Element pipe, Element host, string[] hostCell)
        {
            if (pipe != null && host != null)
            {
                // Get Cutting Element cat
                var plitted = hostCell[hostCell.Length - 1].Trim().Split(' ');
                if (plitted.Length != 2)
                {
                    MessageBox.Show(Localization.GetString("messageWrongFormat"), ConfigAppDomain.GetComponentName(), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return null;
                }

                var pair = new ElementPair(pipe, host);
                // The cutting element's file name is the title of the document the pipe element
                // belongs to.
                pair.CuttingElement.RvtFileName = pipe.Document.Title;

                // The category name comes from the fourth segment from the end when the cell has
                // at least five segments, otherwise from the first. Five segments give parCol 1;
                // four give 0 and keep hostCell[0].
                var parCol = hostCell.Length - 1 - 3;
                pair.CuttingElement.CutCategoryName = hostCell[0].Trim();
                if (parCol > 0)
                {
                    pair.CuttingElement.CutCategoryName = hostCell[parCol].Trim();
                }

                // Get host rvt file name
                if (hostCell[0].Contains(".rvt"))
                {
                    // The untrimmed first segment is stored only when it contains ".rvt";
                    // otherwise the host's file name is not set here.
                    pair.HostElement.RvtFileName = hostCell[0];
                }

                return pair;
            }

            return null;
        }
    }
}
