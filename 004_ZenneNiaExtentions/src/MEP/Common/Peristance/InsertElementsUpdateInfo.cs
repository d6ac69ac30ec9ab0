/*
 * Keeps per-hanger placement data and stores it on the element as XML inside extensible storage.
 * InsertedElementInfo records the rule, the rule instance and up to two attachments, vertical and
 * horizontal; PersistOn writes it under one map key and GetPersisted reads it back. Update redoes
 * the attachment of an existing hanger against its host's recalculated curve. IsReinsertNeeded
 * compares a host snapshot held in InsertedElementHostInfo with the host's current length, width
 * and shape. Most methods swallow exceptions, so a failure leaves the element or result unchanged
 * rather than raising.
 */
using Autodesk.Revit.DB;

using ZenneNia.Extentions.Common.Serializations.RuleParameters;
using ZenneNia.Extentions.InsertElements.InsertElements;

namespace ZenneNia.Extentions.MEP.Common.Peristance
{
    public class InsertedElementInfo
    {
        public InsertedElementInfo() { }
        /// <summary>
        /// Vertical attachment, set by NewAttachment when the connection type is "V";
        /// AttachedToHorizontally holds every other connection type.
        /// </summary>
        public AttachedToInfo AttachedTo { get; set; }
        public AttachedToInfo AttachedToHorizontally { get; set; }
        public ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.RulesConfigurationItem Rule { get; set; }
        /// <summary>
        /// Identifies the rule instance that placed the hanger; the update helpers group records by
        /// this value.
        /// </summary>
        public string RuleInsatnceGUID { get; set; }

        public InsertedElementHostInfo HostInfo { get; set; }

        public void PersistOn(Element element)
        {
            try
            {

                if (element != null)
                {
                    Autodesk.Revit.DB.ExtensibleStorage.Schema schema = InsertedElementDataPersistance.GetOrCreateSchema();
                    if (schema != null)
                    {
                        
                        Autodesk.Revit.DB.ExtensibleStorage.Entity en = new Autodesk.Revit.DB.ExtensibleStorage.Entity(schema);
                        Autodesk.Revit.DB.ExtensibleStorage.Entity existEntity = element.GetEntity(schema);


                        
                        System.Collections.Generic.IDictionary<string, string> map = new System.Collections.Generic.Dictionary<string, string>();
                        Autodesk.Revit.DB.ExtensibleStorage.Field field = schema.GetField(InsertedElementDataPersistance.FieldName);
                        // If the element already carries an entity for this schema, that entity
                        // and its map are reused, so any other keys in the map survive; otherwise
                        // a new entity and an empty map are written.
                        if (existEntity.IsValid())
                        {
                            en = existEntity;
                            map = en.Get<System.Collections.Generic.IDictionary<string, string>>(field);
                        }                    

                        // The whole object is serialized as one XML string under a key equal to
                        // FieldName, replacing any earlier value.
                        if (map.ContainsKey(InsertedElementDataPersistance.FieldName))
                        {
                            map[InsertedElementDataPersistance.FieldName] = ZenneNia.Extentions.Utilities.Serializer.SerializeXml(this);
                        }
                        else
                        {
                            map.Add(InsertedElementDataPersistance.FieldName, ZenneNia.Extentions.Utilities.Serializer.SerializeXml(this));
                        }



                        en.Set<System.Collections.Generic.IDictionary<string, string>>(field, map);

                        // SetEntity changes the model and so needs an open transaction; without
                        // one the exception is swallowed and nothing is stored.
                        element.SetEntity(en);
                    }

                
                }

            }
            catch
            {
            }
        }

        public static InsertedElementInfo GetPersisted(Element element)
        {
            InsertedElementInfo result = null;


            try
            {

                if (element != null)
                {
                    // Reading only looks the schema up and never creates it; with no schema, no
                    // entity, a missing key or XML that fails to parse, the result stays null.
                    Autodesk.Revit.DB.ExtensibleStorage.Schema schema = InsertedElementDataPersistance.GetSchema();
                    if (schema != null)
                    {
                        Autodesk.Revit.DB.ExtensibleStorage.Entity existEntity = element.GetEntity(schema);

                        if (existEntity != null && existEntity.IsValid())
                        {

                            System.Collections.Generic.IDictionary<string, string> map = existEntity.Get<System.Collections.Generic.IDictionary<string, string>>(InsertedElementDataPersistance.FieldName);

                            try
                            {

                                result = (TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(map[InsertedElementDataPersistance.FieldName], typeof(InsertedElementInfo)) as InsertedElementInfo);



                            }
                            catch { }
                        }
                    }

                }

            }
            catch
            { }

            return result;

        }

        public static InsertedElementInfo GetPersistedOrNew(Element element, string ruleInstanceGUID)
        { 
            // Falls back to a fresh record carrying only the given rule instance id; an existing
            // record keeps its stored id and the argument is ignored.
            InsertedElementInfo result = GetPersisted(element);
              if (result == null) {
                  result = new InsertedElementInfo();
                  result.RuleInsatnceGUID = ruleInstanceGUID;
              }
              return result;
        }

        public void Update(FamilyInstance hanger, HangersManager hangerManager)
        {
            try
            {
                if (hanger != null)
                {
                    Element host = TelveTor.ElementUtils.HostUtils.GetHost(hanger);
                    if (host != null)
                    {
                        Curve oCurve = TelveTor.ElementUtils.GeometryUtils.LocationExtensionUtils.GetLocationCurveCurveRecalculated(host);
                        if (oCurve != null)
                        {
                            // Nothing happens unless the hanger has a host with a location curve.
                            // Parameters of the PG_DATA group are copied from host to hanger
                            // first, then the vertical and the horizontal attachment are redone,
                            // in that order.
                            ElementInserRules.CopyParametersFromConnectsToInsertedElement(host, hanger, BuiltInParameterGroup.PG_DATA);
                            UpdateAttachment(AttachedTo, hanger, hangerManager, host, oCurve);
                            UpdateAttachment(AttachedToHorizontally, hanger, hangerManager, host, oCurve);
                        }

                    }

                }

            }
            catch
            {
            }
        }


        private void UpdateAttachment(AttachedToInfo attachment, FamilyInstance hanger, HangersManager hangerManager, Element host, Curve oCurve)
        {
            // Attachments with no stored target id are skipped.
            if (attachment != null && !string.IsNullOrWhiteSpace(attachment.UID))
            {
                Element HA;
                bool needAttachment = false;
                try
                {
                    // When the rule's connection-type parameter matches the stored connection
                    // type, intersections are recomputed from the rule. Otherwise, or if reading
                    // the parameter throws, they come from the stored attachment target. Example:
                    // rule "V" with attachment "V" takes the rule path; attachment "H" takes the
                    // stored-target path.
                    RuleParameter rp = Rule.RuleParameters.GetRuleParameter(HangersManager.ConnectionType_RuleParameterName);
                    if (rp.ValueString == attachment.ConnectionType)
                    {
                        needAttachment = true;
                    }
                }
                catch { }

                if (!needAttachment)
                {
                    System.Collections.Generic.List<TelveTor.ElementUtils.StorageClasses.PointAndElement> intersections = hangerManager.GetIntersection(hanger, attachment, oCurve, out HA);
                    hangerManager.AttachHanger(hanger, host, attachment.ConnectionType, intersections, true);
                }
                else
                {
                    System.Collections.Generic.List<TelveTor.ElementUtils.StorageClasses.PointAndElement> intersections = hangerManager.GetIntersectionsByRule(hanger, Rule);
                    hangerManager.AttachHanger(hanger, host, attachment.ConnectionType, intersections, true);
                }
            }
        }

        internal void NewAttachment(FamilyInstance hanger, Element connectTo, string connectionType)
        {
            try
            {
                // Only the exact string "V" selects the vertical slot; any other value, null
                // included, replaces the horizontal one. Each call discards the previous info for
                // that slot, and with a null target only the connection type is kept.
                if (connectionType == "V")
                {
                    AttachedTo = new AttachedToInfo();
                    if (connectTo != null)
                    {
                        AttachedTo.UID = connectTo.UniqueId;
                        AttachedTo.InLinkedDocuments = TelveTor.ElementUtils.DocumentUtils.IsElementLinked(connectTo, hanger.Document);
                        AttachedTo.Bic = (Autodesk.Revit.DB.BuiltInCategory)connectTo.Category.Id.IntegerValue;
                    }
                    AttachedTo.ConnectionType = connectionType;
                }
                else
                {
                    AttachedToHorizontally = new AttachedToInfo();
                    if (connectTo != null)
                    {
                        AttachedToHorizontally.UID = connectTo.UniqueId;
                        AttachedToHorizontally.InLinkedDocuments = TelveTor.ElementUtils.DocumentUtils.IsElementLinked(connectTo, hanger.Document);
                        AttachedToHorizontally.Bic = (Autodesk.Revit.DB.BuiltInCategory)connectTo.Category.Id.IntegerValue;
                    }
                    AttachedToHorizontally.ConnectionType = connectionType;

                }
            }
            catch
            {
            }

        }

        /// <summary>
        /// Returns true if host was changed (Changing over a pipeline means changing length).
        /// </summary>
        internal bool IsReinsertNeeded(Element host)
        {
            bool shapeChanged = false;
            return IsReinsertNeeded(host, out shapeChanged);
        }


        /// <summary>
        /// Returns true if host was changed (Changing over a pipeline means changing length).
        /// </summary>
        internal bool IsReinsertNeeded(Element host, out bool shapeChanged)
        {
            shapeChanged = false;
            // Without a host snapshot there is nothing to compare, so no reinsert is reported and
            // shapeChanged stays false.
            if (HostInfo != null)
            {
                return HostInfo.IsReinsertNeeded(host,out shapeChanged);
            }
            return false;

        }
    }

    /// <summary>
    /// Snapshot of a host's curve length, width and connector shape taken when the hanger was
    /// placed; Length stays -1 when the host's curve was never read.
    /// </summary>
    public class InsertedElementHostInfo
    {
           private double _length = -1;
    private double _width ;
      
        public double Width
        {
            get
            {
                return _width;
            }
            set
            {
                _width = value;
            }
        }

        private ConnectorProfileType _shape = ConnectorProfileType.Invalid;

        public ConnectorProfileType Shape
        {
            get
            {
                return _shape;
            }
            set
            {
                _shape = value;
            }
        }

        public InsertedElementHostInfo() { }
        public InsertedElementHostInfo(Element host)
        {
            // Values are read in the order length, shape, width, and an exception stops the rest,
            // so a host without a location curve leaves Length at -1 and Shape at Invalid.
            try
            {
                this.Length = TelveTor.ElementUtils.GeometryUtils.LocationExtensionUtils.GetLocationCurveCurveRecalculated(host).Length;
                this.Shape = HangersManager.GetShape(host);
                this.Width = this.GetWidth(host);

            }
            catch { }

        }

        private double GetWidth(Element host)
        {
            double result = 0;
            try
            {
                // Tries the width parameter by its localized label first, then by the literal name
                // "Width"; if neither value parses as a double, the result is 0.
                object o = TelveTor.ElementUtils.ParameterUtils.GetParameterValueInstaceOrType(host, LabelUtils.GetLabelFor(BuiltInParameter.RBS_CURVE_WIDTH_PARAM));
                if (o == null || !double.TryParse(o.ToString(), out result))
                {

                    o = TelveTor.ElementUtils.ParameterUtils.GetParameterValueInstaceOrType(host, "Width");
                    if (o != null) double.TryParse(o.ToString(), out result);
                }
            }
            catch { }

            return result;
        }


   
        public double Length
        {
            get
            {
                return _length;
            }

            set
            {
                _length = value;
            }

        }

        internal bool IsReinsertNeeded(Element host)
        {
            bool shapeChanged = false;
            return IsReinsertNeeded(host, out shapeChanged);
        }


        /// <summary>
        /// Returns true if host was changed (Changing over a pipeline means changing length).
        /// </summary>
        internal bool IsReinsertNeeded(Element host, out bool shapeChanged)
        {
            shapeChanged = false;
            try
            {

                // A Length of -1 disables every check, so such a record never asks for a reinsert.
                if (host != null && Length != -1)
                {
                    if (IsShapeUnChanged(host))
                    {
                        // With the shape unchanged, length is checked before width, and a
                        // difference in either one means reinsert; both are compared with
                        // IsDoublesEqual.
                        if (!TelveTor.Utilities.DoubleUtilities.IsDoublesEqual(this.Length, TelveTor.ElementUtils.GeometryUtils.LocationExtensionUtils.GetLocationCurveCurveRecalculated(host).Length))
                        {
                            return true;
                        }
                        else if (!TelveTor.Utilities.DoubleUtilities.IsDoublesEqual(this.Width, GetWidth(host)))
                        {
                            return true;
                        }
                    }
                    else
                    {
                        // A shape change returns false and only sets shapeChanged, so callers must
                        // read the out value to notice it.
                        shapeChanged = true;
                    }
                }
            }
            catch { }

            return false;

        }

        private bool IsShapeUnChanged(Element host)
        {
            // A differing shape counts as unchanged only when the stored shape is Invalid.
            // Example: stored Round, now Rectangular gives false; stored Invalid, now Round gives
            // true, and length and width are then compared.
            if (this.Shape != HangersManager.GetShape(host))
            {
                return this.Shape == ConnectorProfileType.Invalid; // if it was invalid we will not reinsert based on Shape
            }
            return true;
        }
    }





    
}
