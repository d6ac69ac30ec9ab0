/*
 * Static helpers that find a Revit Element across several documents by integer id, GUID string or
 * PelreLiaElementPair. A match is accepted only when its category id is in a predefined set: host
 * categories for hosts, cutting categories for pipes, opening categories for openings. Documents
 * are searched in list order, null entries are skipped and the first match wins. Most overloads
 * catch every exception and return null, so a null result covers both "not found" and "lookup
 * failed". The pair overloads delegate to CutOpeningDocumentManager.
 */
using System;
using System.Collections.Generic;
using TelveTor.ElementUtils;
using Autodesk.Revit.DB;
using TelveTor.DebugUtilities;
using ZenneNia.Extentions.Common.Openings.Serialization;

namespace ZenneNia.Extentions.Common.Openings
{
    public static class CommonCutOpening
    {        
        /// <summary>
        /// Unlike the other overloads, GetElement here sits outside the try, so an exception it
        /// raises reaches the caller.
        /// </summary>
        public static Element GetHost(int hostId, List<Document> allDocuments)
        {
            Element el = null;
            // Read once before the loop and reused for every document.
            var doubleChechCategories = GlobalParametersOpenings.PredefinedHostCategoriesToCut();
            foreach (Document doc in allDocuments)
            {
                if (doc != null)
                {
                    Element el0 = CollectorUtils.GetElement(doc, hostId);
                    // Only the category test is guarded; if it throws for one document, the search
                    // moves on to the next.
                    try
                    {
                        if (el0 != null &&
                            el0.Category != null &&
                            doubleChechCategories.Contains(el0.Category.Id.IntegerValue))
                        {
                            el = el0;
                            break;
                        }
                    }
                    catch
                    {
                    }
                }
            }            
            return el;
        }

        /// <summary>
        /// Wraps the pair lookup so that any exception becomes a null result.
        /// </summary>
        public static Element GetHost(PelreLiaElementPair elPair, List<Document> allDocuments)
        {
            try
            {
                var ret = 
                CutOpeningDocumentManager.GetHost(elPair, allDocuments);
                return ret;
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Same search as GetHost but tested against the cutting categories; an element with the id
        /// but another category is ignored.
        /// </summary>
        public static Element GetPipe(int pipeId, List<Document> allDocuments)
        {
            try
            {
                ElementId id = new ElementId(pipeId);
                foreach (Document doc in allDocuments)
                {
                    if (doc != null)
                    {
                        Element el = CollectorUtils.GetElement(doc, id);
                        if(el!=null
                            && el.Category!= null
                            && GlobalParametersOpenings.predefinedCategoriesCutting.Contains(el.Category.Id.IntegerValue))
                        {
                            return el;
                        }
                    }
                }
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// GUID variant of the pipe search, with the same category test and first-match rule.
        /// </summary>
        public static Element GetPipe(string pipeGUID, List<Document> allDocuments)
        {
            try
            {
                foreach (Document doc in allDocuments)
                {
                    if (doc != null)
                    {
                        Element el = CollectorUtils.GetElement(doc, pipeGUID);
                        if(el!=null
                            && el.Category!=null
                            && GlobalParametersOpenings.predefinedCategoriesCutting.Contains(el.Category.Id.IntegerValue))
                        {
                            return el;
                        }
                    }
                }
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// GUID variant of the host search; here the whole loop is inside the try, so one failing
        /// document ends the search with null.
        /// </summary>
        public static Element GetHost(
        string hostGUID, List<Document> allDocuments)
        {
            try
            {
                var doubleChechCategories = GlobalParametersOpenings.PredefinedHostCategoriesToCut();
                foreach (Document doc in allDocuments)
                {
                    if (doc != null)
                    {
                        Element el = CollectorUtils.GetElement(doc, hostGUID);
                        if (el != null
                            && el.Category != null
                            && doubleChechCategories.Contains(el.Category.Id.IntegerValue))
                        {
                            return el;
                        }
                    }
                }
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Wraps the pair lookup so that any exception becomes a null result.
        /// </summary>
        public static Element GetPipe(PelreLiaElementPair elPair, List<Document> allDocuments)
        {
            try
            {
                var ret =
                    CutOpeningDocumentManager.GetPipe(elPair, allDocuments);
                return ret;
            }
            catch
            {
            }
            return null;
        }

        public static Element GetOpening(
        PelreLia_CutOut cutOut, List<Document> allDocuments)
        {
            try
            {
                // Uses only the cut-out's integer Id; a null cutOut throws here and returns null.
                var ret = GetOpening(cutOut.Id, allDocuments);
                return ret;
            }
            catch
            {
            }

            return null;
        }

        public static Element GetOpening(int openingId, List<Document> allDocuments)
        {
            try
            {
               ElementId id = new ElementId(openingId);

                foreach (Document doc in allDocuments)
                {
                    if (doc != null)
                    {
                        Element el = CollectorUtils.GetElement(doc, id);
                        if(el != null
                            && el.Category!=null
                            && GlobalParametersOpenings.openingCategories.Contains(el.Category.Id.IntegerValue))
                        {
                            return el;
                        }
                    }
                }

            }
            catch
            {
            }

            return null;
        }

        public static Element GetOpening(PelreLia_CutOut rvtOpening,
            Document currentDoc, 
            bool getAllDocumetsFromDocumet = true)
        {
            try
            {
                // By default the search spans the documents DocumentUtils gathers from currentDoc,
                // using the category-checked overload.
                if (getAllDocumetsFromDocumet)
                {
                    var allDocuments = DocumentUtils.GetAllDocuments(currentDoc, true);
                    Element elRVT = GetOpening(rvtOpening, allDocuments);
                    return elRVT;
                }
                else
                {
                    // This branch looks only in currentDoc and returns the element with that id
                    // without any category test.
                    Element elRVT = CollectorUtils.GetElement(currentDoc, rvtOpening.Id);
                    return elRVT;
                }
                
            }
            catch
            {
            }
            return null;
        }
    }
}
