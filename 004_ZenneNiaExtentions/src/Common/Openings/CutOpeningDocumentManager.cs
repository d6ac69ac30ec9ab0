/*
 * Finds pipes, hosts and openings across a set of Revit documents and returns null instead of
 * throwing when a lookup fails. Instance methods search the AllDocuments list inherited from the
 * base manager. The static overloads take the document list as an argument, so they work without a
 * manager. Pair-based lookups try the stored GUID first and use the integer id only when the GUID
 * is blank or finds nothing. The pair's Main side names the pipe and its Linked side names the
 * host. Host lookup by id also reports whether the match came from a document chosen by its title.
 */
using System.Collections.Generic;

using Tallenex.Mui;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;

using TelveTor.ElementUtils;
using ZenneNia.Extentions.Common.Openings.Serialization;

namespace ZenneNia.Extentions.Common.Openings
{
    public class CutOpeningDocumentManager : CutDocumentManager
    {
        public CutOpeningDocumentManager(UIApplication uiApp) : base(uiApp)
        {
        }

        /// <summary>
        /// Any exception from the shared lookup is swallowed, so null means either not found or
        /// failed.
        /// </summary>
        public Element GetPipe(int pipeId)
        {
            try
            {
                return CommonCutOpening.GetPipe(pipeId, AllDocuments);
            }
            catch { }

            return null;
        }

        public Element GetPipe(PelreLiaElementPair elPair)
        {
            try
            {
                // A null, empty or whitespace-only GUID goes straight to the id lookup, and a GUID
                // that matches nothing also falls through to it.
                if (elPair.Main.GUID != null && elPair.Main.GUID.Trim() != string.Empty)
                {
                    Element elGUID = CommonCutOpening.GetPipe(elPair.Main.GUID, AllDocuments);
                    if (elGUID != null) return elGUID;
                }

                return CommonCutOpening.GetPipe(elPair.Main.Id, AllDocuments);
            }
            catch { }

            return null;
        }

        /// <summary>
        /// Uses the same GUID-then-id order as the instance overload, but searches the caller's
        /// documents rather than AllDocuments.
        /// </summary>
        public static Element GetPipe(PelreLiaElementPair elPair, List<Document> allDocuments)
        {
            try
            {
                if (elPair.Main.GUID != null && elPair.Main.GUID.Trim() != string.Empty)
                {
                    Element elGUID = CommonCutOpening.GetPipe(elPair.Main.GUID, allDocuments);
                    if (elGUID != null) return elGUID;
                }

                return CommonCutOpening.GetPipe(elPair.Main.Id, allDocuments);
            }
            catch { }

            return null;
        }

        public Element GetHost(int hostId)
        {
            try
            {
                return CommonCutOpening.GetHost(hostId, AllDocuments);
            }
            catch { }

            return null;
        }

        public Element GetHost(PelreLiaElementPair elPair)
        {
            try
            {
                // The host is read from the Linked side of the pair; a blank GUID or a GUID miss
                // falls back to Linked.Id.
                if (elPair.Linked.GUID != null && elPair.Linked.GUID.Trim() != string.Empty)
                {
                    Element elGUID = CommonCutOpening.GetHost(elPair.Linked.GUID, AllDocuments);
                    if (elGUID != null) return elGUID;
                }

                return CommonCutOpening.GetHost(elPair.Linked.Id, AllDocuments);
            }
            catch { }

            return null;
        }

        public static Element GetHost(PelreLiaElementPair elPair, List<Document> allDocuments)
        {
            try
            {
                if (elPair.Linked.GUID != null && elPair.Linked.GUID.Trim() != string.Empty)
                {
                    Element elGUID = CommonCutOpening.GetHost(elPair.Linked.GUID, allDocuments);
                    if (elGUID != null) return elGUID;
                }

                return CommonCutOpening.GetHost(elPair.Linked.Id, allDocuments);
            }
            catch { }
            return null;
        }

        public Element GetOpening(int openingId)
        {
            try
            {
                return CommonCutOpening.GetOpening(openingId, AllDocuments);
            }
            catch { }
            return null;
        }

        /// <summary>
        /// The rules for matching a cut-out belong to the shared lookup; this method only supplies
        /// AllDocuments and turns exceptions into null.
        /// </summary>
        public Element GetOpening(PelreLia_CutOut cutOut)
        {
            try
            {
                return CommonCutOpening.GetOpening(cutOut, AllDocuments);
            }
            catch { }
            return null;
        }

        /// <summary>
        /// Only floors, roofs, ceilings and walls count as hosts; an element with the id but
        /// another category or none is skipped and the search goes on through the later documents.
        /// </summary>
        public static Element GetHost(int hostId, List<Document> allDocuments, out bool linkedFile, string file = "")
        {
            // Set before the search, so every exit leaves it false unless a match in the named
            // file is returned, including the catch and the not-found return.
            linkedFile = false;
            try
            {
                // One id is built once and probed in each document in list order, so the first
                // qualifying document wins. Example: with documents A then B, where id 123 is a
                // door in A and a wall in B, the result is B's wall.
                ElementId hostElementID = new ElementId(hostId);
                foreach (var doc in allDocuments)
                {
                    if (doc != null)
                    {
                        var el = CollectorUtils.GetElement(doc, hostElementID);
                        // With no file name, any document may supply the host and linkedFile stays
                        // false.
                        if (string.IsNullOrEmpty(file))
                        {
                            if (el != null && el.Category != null)
                            {

                                if (el.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Floors ||
                                    el.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Roofs ||
                                    el.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Ceilings ||
                                    el.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Walls
                                    )
                                {
                                    linkedFile = false;
                                    return el;
                                }
                            }
                        }
                        else
                        {
                            // With a file name, only a document whose Title equals it exactly is
                            // accepted, and the same id in other documents is ignored.
                            if (el != null && el.Category != null &&
                                doc.Title == file &&
                                (el.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Floors ||
                                el.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Roofs ||
                                el.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Ceilings ||
                                el.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Walls)
                                )
                            {
                                // linkedFile is true for any match found through the named-file
                                // branch, whichever document has that title.
                                linkedFile = true;
                                return el;
                            }
                        }
                    }
                }
            }
            catch { }
            return null;
        }

        public List<Element> GetIfcElements()
        {
            // Delegates to the IFC finder over the same AllDocuments list the other lookups use.
            return ZenneNia.Extentions.IFC.IFC_Finder.GetIfcElements(AllDocuments);
        }
    }
}
