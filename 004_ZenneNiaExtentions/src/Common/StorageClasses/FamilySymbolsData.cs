/*
 * Describes which family symbols are allowed. Each item pairs a built-in category with optional
 * part types and a predicate, and rule types are collected alongside. Both lists on
 * FamilySymbolsData start null and are created on the first add, and errors are written to the
 * debug log instead of thrown. The obsolete classes at the end capture an element's UniqueId,
 * integer id and name as plain values.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.StorageClasses
{
    public class FamilySymbolsData
    {
        #region Lauki
        public List<FamilySymbolsDataItem> Items;
        public List<InsertElements.InsertElements.ElementInserRulesType> RuleTypes;


        #endregion Lauki

        #region Sakotnejas vērtības
        public void AddRuleType(InsertElements.InsertElements.ElementInserRulesType ruleType)
        {
            try
            {
                if (RuleTypes == null)
                {
                    RuleTypes = new List<InsertElements.InsertElements.ElementInserRulesType>();
                }

                RuleTypes.Add(ruleType);
            }
            catch (Exception ex) { TelveTor.DebugUtilities.DebugUtils.WriteLine(" aaaa  ",  ex ); }
            
        }
        /// <summary>
        /// Pievieno ierakstu, kuru filtrēs pēc kategorijas.
        /// </summary>
        public void AddItem(BuiltInCategory category, System.Predicate<FamilySymbol> allowFamilySymbolFilter = null)
        {
            try
            {
                if (Items == null) { Items = new List<FamilySymbolsDataItem>(); }
                // A null filter keeps the item's constructor default, which accepts every symbol.
                if (allowFamilySymbolFilter == null)
                {
                    Items.Add(new FamilySymbolsDataItem() { Category = category });
                }
                else
                {
                    Items.Add(new FamilySymbolsDataItem() { Category = category, AllowFamilySymbolFilter = allowFamilySymbolFilter });
                }
            }
            catch (Exception ex) { TelveTor.DebugUtilities.DebugUtils.WriteLine(" AddItem()  ",  ex ); }
            
        }
        #endregion Sakotnejas vērtības
    }

    public class FamilySymbolsDataItem
    {
        public BuiltInCategory Category;
        #region Daļu tipi
        public List<PartType> PartTypes;
        #endregion Daļu tipi
        /// <summary>
        /// Funkcija, kādā tiek atlasīti objekti
        /// </summary>
        public System.Predicate<FamilySymbol> AllowFamilySymbolFilter;

        /// <summary>
        /// Nosaka vai esošais ģimenes simbols atbilst definētajiem filtriem.
        /// Tiek lietots tikai filtrēšanai.
        /// </summary>
        /// <param name="fs">Esošais ģimenes simbols</param>
        /// <returns>Atbilst filtriem</returns>
        public bool AllowFamilySymbol(FamilySymbol fs)
        {
            try
            {
                // Part types only constrain symbols of this item's own category, and only when the
                // list is non-empty. Example: if PartTypes holds one type and a symbol of that
                // category has another, false is returned without calling the predicate; a symbol
                // of another category goes straight to the predicate.
                if (PartTypes != null && PartTypes.Count > 0 && fs != null && fs.Category != null && fs.Category.Id.IntegerValue == (int)Category)
                {
                    if (!PartTypes.Any(x => x == TelveTor.ElementUtils.PartTypeUtils.GetPartType(fs))) { return false; }
                }
                // The predicate decides the rest. Any exception here, from the part-type lookup or
                // the predicate, ends in the catch, and the symbol is allowed.
                return AllowFamilySymbolFilter((FamilySymbol)fs);
            }
            catch 
            { }
            return true;
        }

        public FamilySymbolsDataItem()
        {
            // The defaults give no part-type restriction and an accept-all predicate, so a new
            // item allows every symbol.
            PartTypes = new List<PartType>();
            AllowFamilySymbolFilter = (x) => { return true; };
        }

    }


    #region Obsolete
    public class PersistableElement
    {
        [Obsolete]
        private string _uid;
        [Obsolete]
        private int _id;
        [Obsolete]
        private string _name;

        [Obsolete]
        public string Uid { get { return _uid; } set { _uid = value; } }
        [Obsolete]
        public int Id { get { return _id; } set { _id = value; } }
        [Obsolete]
        public string Name { get { return _name; } set { _name = value; } }

        [Obsolete]
        public PersistableElement()
        {

        }

        [Obsolete]
        public PersistableElement(Element el)
        {
            // A null element leaves Uid and Name null and Id zero.
            if (el != null)
            {
                this.Uid = el.UniqueId;
                this.Id = el.Id.IntegerValue;
                this.Name = el.Name;
            }
        }
    }

    public class PersistableItem<T> where T : Element
    {
        [Obsolete]
        private T _item;

        [Obsolete]
        private PersistableElement _persitedElement;

        [Obsolete]
        public PersistableElement PersitedElement { get { return _persitedElement; } set { _persitedElement = value; } }
        [Obsolete]
        public PersistableItem()
        {
        }
        /// <summary>
        /// Only the snapshot built from the element is reachable from outside; the element itself
        /// is kept in a private field.
        /// </summary>
        [Obsolete]
        public PersistableItem(T item)
        {
            this._item = item;
            this._persitedElement = new PersistableElement(this._item);
        }
    }

    #endregion Obsolete
}
