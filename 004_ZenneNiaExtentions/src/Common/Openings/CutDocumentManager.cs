/*
 * Gathers the active project and the documents reachable from it, so callers can look up elements
 * across all of them and tell linked elements from local ones. The constructor captures the active
 * UI document, its Document and the creation application. It then fills allDocumentsInfo once from
 * DocumentInfo.GetAllDocumentsInformation. That list is not refreshed afterward unless
 * AllDocumentsInfo is reassigned, and the document-list properties derive from it on every read.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;

using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.Utilities;
using TelveTor.Geometry;

using ZenneNia.Extentions.Common.StorageClasses;
using ZenneNia.Extentions.Common.Openings.Serialization;
using ZenneNia.Extentions.Common.Openings;
using TelveTor.MepUtils;

namespace ZenneNia.Extentions.Common.Openings
{
	public partial class CutDocumentManager
	{
		private UIApplication _uiApp;
		private Autodesk.Revit.Creation.Application appCreate;
		private UIDocument uiDocument;
		private Document currentProjectDocument;
		private List<DocumentInfo> allDocumentsInfo = new List<DocumentInfo>();
		
		public UIApplication uiApp
		{
			get { return _uiApp; }
			set { _uiApp = value; }
		}

		public Autodesk.Revit.Creation.Application AppCreate
		{
			get { return appCreate;  }
			set { appCreate = value; }
		}

		public UIDocument UIDocument
		{
			get { return uiDocument;  }
			set { uiDocument = value; }
		}

		public Document CurrentProjectDocument
		{
			get { return currentProjectDocument;  }
			set { currentProjectDocument = value; }
		}

		public List<Document> AllDocuments
		{
			// Builds a new list on each read, so adding to or removing from the result does not
			// change allDocumentsInfo.
			get { return allDocumentsInfo.Select(x=> x.document).ToList(); }
		}

		public List<DocumentInfo> AllDocumentsInfo
		{
			get { return allDocumentsInfo;  }
			set { allDocumentsInfo = value; }
		}

		/// <summary>
		/// Keeps entries whose instance is not null, the same filter as LinkedDocuments, so the two
		/// lists hold the same set.
		/// </summary>
		public List<DocumentInfo> LinkedDocumentsInfo
		{
		    get { return allDocumentsInfo.Where(x => x.instance != null).Select(y => y).ToList(); }
		}

		public List<Document> LinkedDocuments
		{
		    get { return allDocumentsInfo.Where(x => x.instance != null).Select(y => y.document).ToList(); }
		}


		/// <summary>
		/// Requires an active UI document, because ActiveUIDocument is dereferenced directly to
		/// read its Document.
		/// </summary>
		public CutDocumentManager(UIApplication uiApp)
		{
			this.uiApp = uiApp;
			this.appCreate = uiApp.Application.Create;
			this.uiDocument = uiApp.ActiveUIDocument;
			this.currentProjectDocument = uiApp.ActiveUIDocument.Document;
			allDocumentsInfo = DocumentInfo.GetAllDocumentsInformation(currentProjectDocument, false, false, true);
		}

		/// <summary>
		/// Searches every document in AllDocuments by integer id, so the element returned may come
		/// from the host project or from a link.
		/// </summary>
		public Element GetElement(int id)
		{
			Element el = CollectorUtils.GetElement(AllDocuments, id);
			return el;
		}

		/// <summary>
		/// An element counts as linked when its document's path name differs from the current
		/// project's; a null element, a null document or any exception yields false.
		/// </summary>
		public bool IsElementLinked(Element element)
		{
			try
			{
				if (element != null && element.Document != null && element.Document.PathName != this.CurrentProjectDocument.PathName)
				{
					return true;
				}
			}
			catch { }
			return false;
		}

	}
}
