/*
 * Collects Revit elements from the documents that DocumentUtils.GetAllDocuments returns for the
 * active document. Ceilings, structural foundations and walls are kept only when CheckForValidType
 * accepts them. An ElementGetter instance gathers either instances or element types, as chosen at
 * construction. It stores the accepted elements and a name-keyed category map, which its
 * properties expose after GetAllCategoriesAndElements has run. The static
 * GetAllModelCategoriesFamiliesAndTypes walks instances in the same way but returns unique
 * category, family and type name triples. Failures within a document are swallowed, so the results
 * can be partial and no error is reported.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;
using Autodesk.Revit.UI;

namespace ZenneNia.Extentions.UValue.Utils
{
    public class ElementGetter
    {
            /// <summary>
            /// Read on every GetAllCategoriesAndElements call to reach the active document, so the
            /// getter follows whichever document is active at that moment.
            /// </summary>
            UIApplication _uiApp;
            /// <summary>
            /// True collects element instances and false collects element types; the value is fixed
            /// at construction and applies to every run.
            /// </summary>
            bool _fromModelData;
            
            /// <summary>
            /// Maps each category name to the first Category object seen with that name across all
            /// documents. Both collections stay null until GetAllCategoriesAndElements first runs,
            /// and each run replaces them.
            /// </summary>
            Dictionary<string, Category> _categories;
            /// <summary>
            /// Every accepted element from all documents, in collection order. Nothing is
            /// deduplicated, so elements with the same type in several documents each appear.
            /// </summary>
            List<Element> _elements;

            /// <summary>
            /// Returns the field itself, not a copy, so a caller that edits the dictionary changes
            /// this getter's state until the next run replaces it.
            /// </summary>
            public Dictionary<string, Category> ModelCategories
            {
                get{ return _categories; }
            }

            public List<Element> ModelElements
            {
                get { return _elements; }
            }

            /// <summary>
            /// Only stores its arguments; no document is touched until GetAllCategoriesAndElements
            /// is called.
            /// </summary>
            public ElementGetter(UIApplication uiApp, bool fromModelData)
            {
                this._uiApp=uiApp;
                this._fromModelData=fromModelData;
            }

            /// <summary>
            /// The default -1 turns category filtering off; any other value is used as a category
            /// id, so passing (int)BuiltInCategory.OST_Walls keeps walls only. The results replace
            /// those of any earlier run.
            /// </summary>
            public void GetAllCategoriesAndElements(int categotyID = -1)   
            {
                // ActiveUIDocument is dereferenced outside the per-document try, so calling this
                // with no active UI document throws to the caller instead of returning empty
                // results.
                List<Document> docs = DocumentUtils.GetAllDocuments(this._uiApp.ActiveUIDocument.Document);

                // New collections are created on every call, so a second run never mixes its
                // results with the first.
                _categories = new Dictionary<string, Category>();
                _elements = new List<Element>();
            
                if(docs!=null && docs.Count > 0)
                {
                    foreach(Document doc in docs)
                    {
                        // This try covers one document. An exception drops that document's
                        // remaining elements but keeps the ones already added, and the loop
                        // continues with the next document.
                        try
                        {
                            if(doc == null)
                            {
                                continue;
                            }

                            FilteredElementCollector col = new FilteredElementCollector(doc);
                            
                            if(categotyID != -1)
                            {
                                // OfCategoryId applies the filter to this collector in place and
                                // returns the same collector, so its return value does not need to
                                // be kept.
                                col.OfCategoryId(new ElementId(categotyID));
                            }

                            IList<Element> collecteds = null;
                            
                            // Both branches keep only view-independent elements, which leaves out
                            // elements owned by a single view.
                            if(_fromModelData)
                            {
                                collecteds = col.WhereElementIsNotElementType().WhereElementIsViewIndependent().ToElements();
                            }
                            else
                            {
                                collecteds = col.WhereElementIsElementType().WhereElementIsViewIndependent().ToElements();
                            }
                            
                            foreach(Element elem in collecteds)
                            {
                                // Elements without a category are skipped because both the
                                // category check and the dictionary key need one.
                                if(elem!=null && elem.Category !=null)
                                {
                                    bool ok = true;

                                    // Only these three categories go through CheckForValidType;
                                    // every other categorized element is accepted as it is.
                                    if(elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Ceilings||elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFoundation||elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Walls)
                                    {
                                            ok=CheckForValidType(elem,ok);
                                    }

                                    if(ok)
                                    {
                                        // A name that is already present keeps its first Category,
                                        // so a same-named category from a later document is not
                                        // stored again.
                                        if(!_categories.ContainsKey(elem.Category.Name))
                                        {
                                            _categories.Add(elem.Category.Name, elem.Category);
                                        }
                                                 
                                        _elements.Add(elem);
                                    }
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                }
            }


            /// <summary>
            /// Получение списка всех имеющихся Категорий - Семейств - Типов (без повторов) для выбранного проекта и всех
            /// связанных проектов.
            /// </summary>
            /// <param name="uiApp"></param>
            public static List<ElementCategoryFamilyType> GetAllModelCategoriesFamiliesAndTypes(UIApplication uiApp)   
            {

                // Unlike the instance method, this always collects instances, never types, and
                // applies no category filter.
                List<Document> docs = DocumentUtils.GetAllDocuments(uiApp.ActiveUIDocument.Document);
                List<ElementCategoryFamilyType> elementCategoryFamilyTypes = new List<ElementCategoryFamilyType>();
            
                if(docs != null && docs.Count > 0)
                {
                    foreach(Document doc in docs)
                    {
                        if(doc!=null)
                        {
                            FilteredElementCollector col = new FilteredElementCollector(doc);
                            IList<Element> collecteds = null;
                   
                            // An exception anywhere in this document's pass ends the pass for that
                            // document; triples already added stay in the result.
                            try
                            {
                                collecteds = col.WhereElementIsNotElementType().WhereElementIsViewIndependent().ToElements();
                                if (collecteds != null && collecteds.Count > 0)
                                {

                                    foreach(Element elem in collecteds)
                                    {
                                        if(elem != null && elem.Category !=null)
                                        {
                                            bool ok = true;
                                            // check up only for Ceiling, Structural Foundation and Wall categories
                                            if(elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Ceilings||elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFoundation||elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Walls)
                                            {
                                                    ok=CheckForValidType(elem,ok);
                                            }

                                            if(ok)
                                            {
                                                try
                                                {
                                                    string cat = elem.Category.Name;
                                                    string fam = string.Empty;
                                                    string typ = string.Empty;
                                                    string compType = string.Empty;
                                                    Autodesk.Revit.DB.Mechanical.Space sp = null;
                                                    // Fills fam, typ, compType and sp by reference; only
                                                    // fam and typ are used below.
                                                    ElementInfoUtils.GetFamilyAndTypeInfo(elem, ref fam, ref typ, ref compType, ref sp);
                                                    // alredyIn stays true only when no existing entry
                                                    // matches, so true here means the triple is new and
                                                    // gets added.
                                                    bool alredyIn = true;
                                                    if(elementCategoryFamilyTypes != null)
                                                    {
                                                        try
                                                        {
                                                            foreach(ElementCategoryFamilyType ecfT in elementCategoryFamilyTypes)
                                                            {
                                                                
                                                                // The match ignores case on all three names. For
                                                                // example, Walls / Basic Wall / Generic in one
                                                                // document and WALLS / basic wall / GENERIC in
                                                                // another count as one entry, which keeps the
                                                                // first-seen spelling.
                                                                if(ecfT.elementCategory.ToLower().Equals(cat.ToLower()) && ecfT.familyType.ToLower().Equals(typ.ToLower()) && ecfT.familyName.ToLower().Equals(fam.ToLower()))
                                                                {
                                                                    alredyIn = false;
                                                                    break;
                                                                }
                                                            }
                                                        }
                                                        catch
                                                        {
                                                            // Any exception during the comparison, such as a
                                                            // null name in a stored entry, marks the element as
                                                            // already present, so it is skipped and not added.
                                                            alredyIn = false;
                                                        }
                                                        
                                                    }
                                                    else
                                                    {
                                                        alredyIn = false;
                                                    }
                                                    if(alredyIn)
                                                    {
                                                        elementCategoryFamilyTypes.Add(new ElementCategoryFamilyType(cat,fam,typ));
                                                    }
                                                }
                                                catch
                                                {
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            catch
                            {
                            }
                        }
                    }
                }
                return elementCategoryFamilyTypes;
            }

            //============================================================================================

            public static bool CheckForValidType(Element element,bool ok) // Глупая проверка : полноценно выбраннывы семейства, а не системных ( к примеру обонш самый дальний, или тип пола, которыи в сушенствует  семействе)
            {     
                // Starts from the caller's ok. Ceilings and walls can only lower it, while
                // structural foundations overwrite it with true or false; other categories get it
                // back unchanged. Any exception returns false.
                try
                {
                    ElementId idType = element.GetTypeId();
                    // Only the ceiling branch reads this looked-up type element; the foundation
                    // and wall branches reach the type through the instance.
                    Element   checkElement = CollectorUtils.GetElement(element.Document,idType);

                    if(element.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Ceilings)
                    {
                                // When the type lookup gives null, the element itself is tested,
                                // which covers a ceiling type passed in directly.
                                if(checkElement==null) { checkElement=element;}
                                Autodesk.Revit.DB.HostObjAttributes elementType = checkElement as Autodesk.Revit.DB.HostObjAttributes; 
                                if(elementType != null)
                                {
                                    // A ceiling passes only when its type is a HostObjAttributes
                                    // whose GetCompoundStructure returns a structure; a null
                                    // structure, or a type that is not HostObjAttributes, rejects
                                    // it.
                                    CompoundStructure cs=elementType.GetCompoundStructure();
                                    if(cs==null)
                                        ok = false;
                                }
                                else
                                {
 
                                    ok = false;
                                }
                        }else if(element.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFoundation)
                        {
                                FloorType floorType = null;
                                // A valid type id means an instance, whose type is read through
                                // Floor; an invalid id means the element is treated as a FloorType
                                // itself.
                                if (idType.IntegerValue != ElementId.InvalidElementId.IntegerValue) // not Toacl
                                {
                                    Autodesk.Revit.DB.Floor floorTotal = element as Autodesk.Revit.DB.Floor; // top level for falor / слой выбирается по умолчанию
                                    if(floorTotal!=null && floorTotal.FloorType != null)
                                    {
                                        floorType = floorTotal.FloorType; //семейство
                                    }
                                }
                                else
                                    floorType = element as Autodesk.Revit.DB.FloorType; //слой
                                // This is the only branch that can set ok to true. A foundation
                                // passes exactly when its floor type is a foundation slab, so
                                // foundation elements that are not Floor or FloorType objects get
                                // a null floorType and return false.
                                if(floorType != null && floorType.IsFoundationSlab ==true)
                                {
                                    ok = true;
                                }
                                else
                                {
                                    ok = false;
                                }
                        }else if(element.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Walls)
                        {
                                WallType wallType = null;
                                // Same pattern as the foundation branch: an instance with a valid
                                // type id is read through Wall, and otherwise the element is taken
                                // as a WallType.
                                if (idType.IntegerValue != ElementId.InvalidElementId.IntegerValue) // not Toacl
                                {
                                    Wall wall = element as Wall;
                                    if(wall!=null && wall.WallType != null)
                                    {
                                        wallType = wall.WallType; //семейство
                                    }
                                    else
                                    {
                                        ok = false;
                                    }
                                    
                                }
                                else
                                    wallType = element as WallType; //слой
                                // Only WallKind.Basic passes; curtain, stacked and unknown kinds,
                                // or a missing type, set ok to false.
                                if(wallType == null || wallType.Kind != WallKind.Basic)
                                {
                                    ok = false;
                                }
                        }
                    return ok;
                }
                catch
                {
                    return false;
                }
            }
    }
}
