/*
 * Wraps a public list of built-in categories so the set can be written and read with XML
 * serialization.
 */
using System;
using System.Collections.Generic;

using Autodesk.Revit.DB;
using System.Xml.Serialization;

namespace ZenneNia.Extentions.Common.Serializations
{
    /// <summary>
    /// Serializable kategoriju saraksts
    /// </summary>
    public class CategoryList
    {
        public List<BuiltInCategory> Categories;
    }
}
