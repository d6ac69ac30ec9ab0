/*
 * Holds the editable settings of one virtual grid of diffusers, keeps them in a form XmlSerializer
 * can store, and runs the dialog that edits them. PromptUserToUpdateParameters builds a
 * RuleParameterSet from the fields with CreateRuleParameterSet and shows it in
 * FormExtendedRuleParameters. It then reads the edited values back with UpdateFromRuleParameters.
 * The Apply button and the two wall-picking exit codes instead push the values into the grid
 * through the manager and copy the grid's results back with UpdateFromVirtualGrid. While the
 * dialog is open, a planning-origin family instance is placed, turned to the grid X direction, and
 * deleted when the dialog ends. The manager and document captured by the prompt are kept in fields
 * that the Apply handler reuses, and per-document defaults are loaded by the wall constructor and
 * written back by SaveVirtualGridDefaults.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using ZenneNia.UnitUtilities;
using System.Xml.Serialization;
using TelveTor.ElementUtils;
using TelveTor.Geometry;
using TelveTor.Utilities;
using TelveTor;
using Tallenex.Mui;
using TelveTor.ElementUtils.SelectionFilter;
using ZenneNia.Extentions.Common.Forms;
using TelveTor.MepUtils;
using ZenneNia.Extentions.InsertElements;
using System.Windows;
using XYZ = Autodesk.Revit.DB.XYZ;
using Localization = Tallenex.Mui.Localization;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    /// <summary>
    /// Virtual grid info
    /// </summary>
    public class VirtualGridInfo
    {
        #region Public Atributes
        /// <summary>
        /// Name of the throw parameter
        /// </summary>
        public string ThrowParameterName;


        /// <summary>
        /// Name of calculated throw parameter
        /// </summary>
        public string CalculatedThrowParameterName;


        /// <summary>
        /// Static document copy
        /// </summary>
        [XmlIgnore]
        private static Document _docStatic;
        #endregion

        #region Private Atributes
        /// <summary>
        /// Virtual grid manager object
        /// </summary>
        [XmlIgnore]
        private IVirtualGridManager vgManager;

        /// <summary>
        /// Grid X direction
        /// </summary>
        public XYZPoint xVec;

        /// <summary>
        /// Grid Y direction
        /// </summary>
        public XYZPoint yVec;

        /// <summary>
        /// Grid origin
        /// </summary>
        public XYZPoint origin;

        /// <summary>
        /// Distribute by calculated throw
        /// </summary>
        bool calculate_Array_Distance;

        /// <summary>
        /// Diffuser air throw
        /// </summary>
        double _throw;

        /// <summary>
        /// Backing field of OrCU. Being private, XmlSerializer does not write it directly; the
        /// value is stored through the public OrCU property instead.
        /// </summary>
        bool orCU;

        /// <summary>
        /// Minimum distance form boundary wall
        /// </summary>
        double min_Distance_From_Wall;

        /// <summary>
        /// Default x offset from position 0 0 0
        /// </summary>
        double default_X;

        /// <summary>
        /// Default y offset from position 0 0 0
        /// </summary>
        double default_Y;


        /// <summary>
        /// Full X number 
        /// </summary>
        int x_Number_True;

        /// <summary>
        /// Full Y number
        /// </summary>
        int y_Number_True;

        /// <summary>
        /// X  start
        /// </summary>
        double x_Start;

        /// <summary>
        /// X End
        /// </summary>
        double x_End;

        /// <summary>
        /// Y Start
        /// </summary>
        double y_Start;

        /// <summary>
        /// Y End
        /// </summary>
        double y_End;

        /// <summary>
        /// Backing field of Offset, reached in this class only through that property's accessors.
        /// </summary>
        double _offset;

        /// <summary>
        /// X Reverse
        /// </summary>
        bool reverse_X;

        /// <summary>
        /// Y Reverse
        /// </summary>
        bool reverse_Y;


        /// <summary>
        /// Backing field of Middle_X. Like the other private fields here, it is serialized only
        /// through its public property.
        /// </summary>
        bool middle_X;


        /// <summary>
        /// Backing field of Middle_Y, exposed and serialized through the Middle_Y property.
        /// </summary>
        bool middle_Y;

        /// <summary>
        /// Calculated air speed throw
        /// </summary>
        double _calculated_Throw;

        /// <summary>
        /// Default values for the grid
        /// </summary>
        private VirtualGridInfoDefaults _defaults =
            new VirtualGridInfoDefaults();
        #endregion
        #region Public Atribiutes

        /// <summary>
        /// Default values for the grid
        /// </summary>
        [XmlIgnore]
        public VirtualGridInfoDefaults Defaults
        {
            get
            {
                // Returns the same instance that InitalizeDefaults filled and
                // SaveVirtualGridDefaults writes back. Changes made through this reference are
                // therefore persisted on the next save.
                return _defaults;
            }
            set
            {
                // Assigning null here makes SaveVirtualGridDefaults do nothing, because it checks
                // _defaults before writing any value.
                _defaults = value;
            }
        }

        /// <summary>
        /// Starts as Return, but CreateRuleParameterSet replaces it with the type read from the
        /// manager's grid family symbol. It decides whether the throw, calculation elevation, air
        /// speed and calculated throw rows are shown in the dialog and read back from it.
        /// </summary>
        VirtualGridType gridType = VirtualGridType.Return;

        /// <summary>
        /// Type of the virtal grid type
        /// </summary>
        public VirtualGridType GridType
        {
            get
            {
                return gridType;
            }
            set
            {
                gridType = value;
            }
        }


        /// <summary>
        /// GridOrigin
        /// </summary>
        [XmlIgnore]
        public XYZ Origin
        {
            get
            {
                // Throws a NullReferenceException while origin is still null, as it is after the
                // parameterless constructor. The origin field must be assigned or deserialized
                // before this getter runs.
                return this.origin.GetXYZ();
            }
            set
            {
                // Wraps the value in a new XYZPoint, which is what XmlSerializer stores, since
                // this XYZ-typed property carries XmlIgnore.
                this.origin = new XYZPoint(value);
            }
        }


        /// <summary>
        /// Virtual grid x direction
        /// </summary>
        [XmlIgnore]
        public XYZ XVec
        {
            get
            {
                // RotatePlacementFs reads this as the direction the planning origin's hand
                // orientation is turned to.
                return this.xVec.GetXYZ();
            }
            set
            {
                // Stores into the serialized xVec field; the XYZ property itself is ignored by the
                // serializer.
                this.xVec = new XYZPoint(value);
            }
        }

        /// <summary>
        /// Virtual grid Y direction
        /// </summary>
        [XmlIgnore]

        public XYZ YVec
        {
            get
            {
                // Same precondition as Origin and XVec: yVec must be set before this getter is
                // read.
                return this.yVec.GetXYZ();
            }
            set
            {
                // Stores into the serialized yVec field, which is the form that survives
                // serialization.
                this.yVec = new XYZPoint(value);
            }
        }

        /// <summary>
        /// default elevation
        /// </summary>
        double defaultDiffuser_Elevation = 5.905511811018;
        /// <summary>
        /// Default elevation is kept apart from Diffuser_Elevation. InitalizeDefaults seeds both
        /// from the loaded defaults, but only this one appears as the Default_Diffuser_Elevation
        /// row and is copied back into the defaults by SaveVirtualGridDefaults.
        /// </summary>
        public double DefaultDiffuser_Elevation
        {
            get
            {
                return defaultDiffuser_Elevation;
            }
            set
            {
                defaultDiffuser_Elevation = value;
            }
        }

        /// <summary>
        /// Real distance in the X direction
        /// </summary>
        public double Dx_True { get; set; }


        /// <summary>
        /// Full X number
        /// </summary>
        public int X_Number_True
        {
            get
            {
                return x_Number_True;
            }
            set
            {
                x_Number_True = value;
            }
        }

        /// <summary>
        /// Full Y number
        /// </summary>
        public int Y_Number_True
        {
            get
            {
                return y_Number_True;
            }
            set
            {
                y_Number_True = value;
            }
        }

        /// <summary>
        /// X  start
        /// </summary>
        public double X_Start
        {
            get
            {
                return x_Start;
            }
            set
            {
                x_Start = value;
            }
        }

        /// <summary>
        /// X End
        /// </summary>
        public double X_End
        {
            get
            {
                return x_End;
            }
            set
            {
                x_End = value;
            }
        }


        /// <summary>
        /// Y Start
        /// </summary>
        public double Y_Start
        {
            get
            {
                return y_Start;
            }
            set
            {
                y_Start = value;
            }
        }

        /// <summary>
        /// Y End
        /// </summary>
        public double Y_End
        {
            get
            {
                return y_End;
            }
            set
            {
                y_End = value;
            }
        }


        /// <summary>
        /// Has the number of elements been predefined by defaults rules
        /// </summary>
        bool use_Predefined_Number = true;
        /// <summary>
        /// In this class, only UpdateFromVirtualGrid writes it, copying the grid's value; the
        /// dialog has no row for it.
        /// </summary>
        public bool Use_Predefined_Number
        {
            get
            {
                return use_Predefined_Number;
            }
            set
            {
                use_Predefined_Number = value;
            }
        }

        /// <summary>
        /// Distribute by calculated throw
        /// </summary>
        public bool Calculate_Array_Distance
        {
            get
            {
                return calculate_Array_Distance;
            }
            set
            {
                calculate_Array_Distance = value;
            }
        }


        public bool OrCU
        {
            get
            {
                return orCU;
            }
            set
            {
                orCU = value;
            }
        }

        /// <summary>
        /// Grid spacing
        /// </summary>
        double spacing = 13.123359580039999;
        /// <summary>
        /// Copied from the grid by UpdateFromVirtualGrid but not shown in the dialog, so it changes
        /// only through the grid or by direct assignment.
        /// </summary>
        public double Spacing
        {
            get
            {
                return spacing;
            }
            set
            {
                spacing = value;
            }
        }

        /// <summary>
        /// Diffuser air throw
        /// </summary>
        public double Throw
        {
            get
            {
                return _throw;
            }
            set
            {
                _throw = value;
            }
        }

        /// <summary>
        /// Initial diffuser elevation
        /// </summary>
        double diffuser_Elevation = 5.905511811018;
        /// <summary>
        /// Current placement elevation. For grids not based on a wall, the prompt, the wall pick
        /// and the Apply handler copy it into the Z of Origin. For wall-based grids, the same value
        /// is captioned as a face offset.
        /// </summary>
        public double Diffuser_Elevation
        {
            get
            {
                return diffuser_Elevation;
            }
            set
            {
                diffuser_Elevation = value;
            }
        }

        /// <summary>
        /// Initial clculation elevation
        /// </summary>
        double calculation_Elevation = 5.905511811018;
        /// <summary>
        /// For grids other than Return, UpdateFromVirtualGrid sets this equal to
        /// Diffuser_Elevation. The dialog shows and reads it only for Return grids.
        /// </summary>
        public double Calculation_Elevation
        {
            get
            {
                return calculation_Elevation;
            }
            set
            {
                calculation_Elevation = value;
            }
        }

        /// <summary>
        /// Distances will be rounded to this number if non zero
        /// </summary>
        double distances_Round_To = 0.1640419947505;
        /// <summary>
        /// Taken from the loaded defaults, edited as the Distances_Round_To row, and written back
        /// by SaveVirtualGridDefaults.
        /// </summary>
        public double Distances_Round_To
        {
            get
            {
                return distances_Round_To;
            }
            set
            {
                distances_Round_To = value;
            }
        }

        /// <summary>
        /// With of the grid
        /// </summary>
        double width = 39.37007874012;
        /// <summary>
        /// Edited as the Y-direction width row. Apply and a wall pick overwrite it with the grid's
        /// value through UpdateFromVirtualGrid.
        /// </summary>
        public double Width
        {
            get
            {
                return width;
            }
            set
            {
                width = value;
            }
        }

        /// <summary>
        /// Lenght of the grid
        /// </summary>
        double length = 39.37007874012;
        /// <summary>
        /// Edited as the X-direction length row and refreshed from the grid in the same way as
        /// Width.
        /// </summary>
        public double Length
        {
            get
            {
                return length;
            }
            set
            {
                length = value;
            }
        }

        /// <summary>
        /// Minimum distance from wall
        /// </summary>
        public double Min_Distance_From_Wall
        {
            get
            {
                return min_Distance_From_Wall;
            }
            set
            {
                min_Distance_From_Wall = value;
            }
        }

        /// <summary>
        /// Default x offset from position 0 0 0
        /// </summary>
        public double Default_X
        {
            get
            {
                return default_X;
            }
            set
            {
                default_X = value;
            }
        }

        /// <summary>
        /// Default y offset from position 0 0 0
        /// </summary>
        public double Default_Y
        {
            get
            {
                return default_Y;
            }
            set
            {
                default_Y = value;
            }
        }


        /// <summary>
        /// X Number of diffusers
        /// </summary>
        int number_X = 2;


        /// <summary>
        /// Requested count along X. It is read from the Number_X row and replaced by the grid's
        /// value after each Apply or wall change.
        /// </summary>
        public int Number_X
        {
            get
            {
                return number_X;
            }
            set
            {
                number_X = value;
            }
        }

        /// <summary>
        /// Y Number of diffusers
        /// </summary>
        int number_Y = 2;

        /// <summary>
        /// Requested count along Y, handled the same way as Number_X through the Number_Y row.
        /// </summary>
        public int Number_Y
        {
            get
            {
                return number_Y;
            }
            set
            {
                number_Y = value;
            }
        }

        public double Offset
        {
            get { return _offset; }
            set { _offset = value; }
        }

        /// <summary>
        /// Shown only for Return grids and never read by UpdateFromRuleParameters, so editing it in
        /// the dialog does not change this value.
        /// </summary>
        public double Calculated_Throw
        {
            get
            {
                return _calculated_Throw;
            }
            set
            {
                _calculated_Throw = value;
            }
        }

        /// <summary>
        /// Middle X calculation
        /// </summary>
        public bool Middle_X
        {
            get
            {
                return middle_X;
            }
            set
            {
                middle_X = value;
            }
        }

        /// <summary>
        /// Middle Y calculation
        /// </summary>
        public bool Middle_Y
        {
            get
            {
                return middle_Y;
            }
            set
            {
                middle_Y = value;
            }
        }


        /// <summary>
        /// Y Reverse
        /// </summary>
        public bool Reverse_Y
        {
            get
            {
                return reverse_Y;
            }
            set
            {
                reverse_Y = value;
            }
        }

        /// <summary>
        /// X Reverse
        /// </summary>
        public bool Reverse_X
        {
            get
            {
                return reverse_X;
            }
            set
            {
                reverse_X = value;
            }
        }

        /// <summary>
        /// Y distance
        /// </summary>
        double distance_Y = 13.123359580039999;
        /// <summary>
        /// Starts at the same value as Distance_X until InitalizeDefaults or the dialog replaces
        /// it. Its row is locked while Calculate_Array_Distance is set.
        /// </summary>
        public double Distance_Y
        {
            get
            {
                return distance_Y;
            }
            set
            {
                distance_Y = value;
            }
        }


        /// <summary>
        /// X distance
        /// </summary>
        double distance_X = 13.123359580039999;
        /// <summary>
        /// Same rules as Distance_Y: loaded from and saved to the defaults, and locked in the
        /// dialog while distribution by calculated throw is on.
        /// </summary>
        public double Distance_X
        {
            get
            {
                return distance_X;
            }
            set
            {
                distance_X = value;
            }
        }
        #endregion
        #region Last Used Values
        /// <summary>
        /// Public field, so XmlSerializer stores it. CreateRuleParameterSet resets it to this same
        /// initial value each time it runs for a Return grid, before the air speed row is built.
        /// </summary>
        public double Air_Speed_in_Space = 0.6561679790033333;

        /// <summary>
        /// Id of the wall on witch grid is created
        /// </summary>
        int _wallId = -1;
        /// <summary>
        /// Id of the wall on witch grid is created
        /// </summary>
        public int WallId
        {
            get
            {
                // Holds -1 until the wall constructor or a wall pick in the dialog stores the
                // wall's integer id.
                return _wallId;
            }
            set
            {
                _wallId = value;
            }
        }
        #endregion


        /// <summary>
        /// Starts as Invalid and changes only through the WallEnd property.
        /// </summary>
        ZenneNia.Extentions.BID.WallJoins.Enums.WallEndType wallEnd = ZenneNia.Extentions.BID.WallJoins.Enums.WallEndType.Invalid;


        /// <summary>
        /// Starts from the global limit. InitalizeDefaults replaces it with the space or wall
        /// default, and the X_MaxNumber_Rule row replaces it after that.
        /// </summary>
        int _maximumCountX = GlobalParametersVG.VirtualGridMaxXYCount;

        public int MaximumCountX
        {
            get { return _maximumCountX; }
            set { _maximumCountX = value; }
        }

        /// <summary>
        /// Same life cycle as _maximumCountX, using the Y_MaxNumber_Rule row.
        /// </summary>
        int _maximumCountY = GlobalParametersVG.VirtualGridMaxXYCount;

        public int MaximumCountY
        {
            get { return _maximumCountY; }
            set { _maximumCountY = value; }
        }

        /// <summary>
        /// Real distance in the Y direction
        /// </summary>
        public double Sy_True { get; set; }

        /// <summary>
        /// Holds -1 until set through ReferencePlaneId; nothing else in this class assigns it.
        /// </summary>
        int referencePlaneId = -1;

        public int ReferencePlaneId
        {
            get
            {
                return referencePlaneId;
            }
            set
            {
                referencePlaneId = value;
            }
        }

        /// <summary>
        /// Default constructor
        /// </summary>
        public VirtualGridInfo()
        {
        }

        /// <summary>
        /// Constructor when wall is given as parameter
        /// </summary>
        /// <param name="wall"></param>
        public VirtualGridInfo(Wall wall, bool WallBased = false)
        {
            // A null wall leaves every field at its initializer, with WallBased false and only the
            // freshly constructed VirtualGridInfoDefaults in _defaults.
            if (wall != null)
            {
                // WallBased must be stored before InitalizeDefaults runs, because that method uses
                // it to choose between the space and the wall default set.
                this.WallBased = WallBased;
                this.WallId = wall.Id.IntegerValue;
                // Loads the defaults from the document that owns the wall.
                InitalizeDefaults(wall.Document);
            }
        }

        /// <summary>
        /// When true, this selects wall defaults over space defaults and face-offset captions over
        /// elevation captions. It also leaves Origin's Z untouched and makes the wall picker row
        /// read-only.
        /// </summary>
        public bool WallBased { get; set; }

        private void InitalizeDefaults(Document doc)
        {
            // A null document keeps the field initializer values and the empty defaults object.
            if (doc != null)
            {
                if (!WallBased)
                {
                    _defaults = VirtualGridInfoDefaults.GetVirtualGridDefaultsSpace(doc);
                }
                else
                {
                    _defaults = VirtualGridInfoDefaults.GetVirtualGridDefaultsWall(doc);
                }
                // If the lookup returns null, _defaults becomes null, the fields keep their
                // initial values, and a later SaveVirtualGridDefaults does nothing.
                if (_defaults != null)
                {
                    // Copies eight values; the loaded Diffuser_Elevation seeds both the current
                    // placement elevation and DefaultDiffuser_Elevation.
                    this.Distance_X = this._defaults.Distance_X;
                    this.Distance_Y = this._defaults.Distance_Y;
                    this.distances_Round_To = this._defaults.Distances_Round_To;
                    this.min_Distance_From_Wall = this._defaults.Min_Distance_From_Wall;
                    this.diffuser_Elevation = this._defaults.Diffuser_Elevation;
                    this.DefaultDiffuser_Elevation = this._defaults.Diffuser_Elevation;
                    this.MaximumCountY = this._defaults.MaximumCountY;
                    this.MaximumCountX = this._defaults.MaximumCountX;
                }
            }
        }

        /// <summary>
        /// Rotating placement fs so they are alligned with virtual grid x direction
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="originFi"></param>
        private void RotatePlacementFs(Document doc, FamilyInstance originFi)
        {

            // A null instance, as returned when PlacePlanningOrigin could not create one, is
            // skipped.
            if (originFi != null)
            {
                // AngleOnPlaneTo measures the turn about the Z axis from the instance's hand
                // orientation to the grid X direction. For example, a hand orientation along X
                // with XVec along Y gives a quarter turn, about 1.5708 radians.
                double rotAngle = originFi.HandOrientation.AngleOnPlaneTo(
                    this.XVec, XYZ.BasisZ);
                double rotInRad = rotAngle;
                // Only an angle of exactly zero skips the rotation; any other value, even a tiny
                // one, rotates the element.
                if (rotInRad != 0)
                {

                    // The axis is the vertical line through Origin. The callers place the instance
                    // at Origin's plan position, so the instance turns in place.
                    Line cetLine = LineUtils.NewLine(Origin, XYZ.BasisZ, false);

                    // The angle is passed in radians, as AngleOnPlaneTo returns it.
                    TransformationUtils.RotateElement(doc,
                        originFi.Id, cetLine, rotInRad, true);

                }
            }
        }

        /// <summary>
        /// Ptompts user to update parameters
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="vgManager"></param>
        /// <param name="cancel"></param>
        /// <returns></returns>
        public bool PromptUserToUpdateParameters(Document doc, IVirtualGridManager vgManager, out bool cancel, string formCaption = "")
        {
            // cancel becomes true only when the dialog ends with something other than OK,
            // SelectWall or pickNewWall.
            cancel = false;
            // Kept in a field because buttonApply_Click, which runs while the form is open, needs
            // the same manager.
            this.vgManager = vgManager;


            
            // The first form is filled from the current field values and the manager's spatial
            // element.
            RuleParameterSet rps = CreateRuleParameterSet(doc, this.vgManager.VGrid._spatialElement, this.vgManager);

            if (string.IsNullOrWhiteSpace(formCaption))
            {
                // A blank caption falls back to the localized manage-grid caption.
                formCaption = Localization.GetString("globalCaptionManageVirtualGrid");
            }
            // The title appends the sub-component's category, family and type, in the form
            // "caption - category, family:type".
            string formCaption2 =
                formCaption + " - " + this.vgManager.VgSubComponent.Category.Name + ", " + this.vgManager.VgSubComponent.Symbol.Family.Name + ":" + this.vgManager.VgSubComponent.Symbol.Name;

            // Stored for buttonApply_Click and for the refresh after a wall pick. Being static, it
            // is shared by every instance and holds whichever document was prompted last.
            VirtualGridInfo._docStatic = doc;


            FamilyInstance planningOriginFi = null;
            // Either of the two family names is accepted. If the document has no such symbol, no
            // marker is placed and planningOriginFi stays null.
            FamilySymbol planningOriginFs = SpecialGrid.GetSpecialGridFamilySymbol(doc, new List<string>() { "M_Planning_Origin", "I_Planning_Origin" })
                as FamilySymbol;
            
            if (planningOriginFs != null)
            {
                // The marker is placed only if a level can be found for the grid's origin.
                Level origLevel = this.vgManager.VGrid.GetLevelFromSpace(this.vgManager.VGrid.origin);
                if (origLevel != null)
                {
                    // Family instances can only be created inside a transaction. Failures while
                    // placing are swallowed, and the transaction is still committed.
                    GlobalTransaction.StartTransaction();
                    try
                    {
                        // A wall-based grid puts the marker at Origin with its own Z. A space grid
                        // puts it at the same plan position, at the space level's elevation, and
                        // only when that level is found.
                        if (this.WallBased)
                            planningOriginFi = PlacePlanningOrigin(doc, this.Origin, planningOriginFs, this.WallBased, origLevel);
                        else
                        {
                            
                            Level spaceLevel = LevelUtils.GetLevel(this.vgManager.Space);
                            if (spaceLevel != null)
                                planningOriginFi = PlacePlanningOrigin(doc, new XYZ(this.Origin.X, this.Origin.Y, spaceLevel.Elevation), planningOriginFs, this.WallBased, spaceLevel);
                        }
                    }
                    catch
                    {
                    }
                    GlobalTransaction.CommitTransaction();
                    // Regenerating and refreshing makes the marker visible before the modal form
                    // opens.
                    TelveTor.ElementUtils.DocumentRefreshUtils.RegenerateWithRefreshActiveView(doc);
                }
            }

            // The manager's CheckRule is handed to each form as its validation callback.
            Func<string, double, bool> checkMethod = vgManager.CheckRule;

            // Each pass opens a fresh form from rps. Only the OK and cancel paths leave the loop;
            // the two wall-picking exit codes close the form, do their selection, and loop back to
            // reopen it.
            while (true)
            {
                                
                FormExtendedRuleParameters frp = new FormExtendedRuleParameters(rps, formCaption2, false, doc, checkMethod, this.GridType, vgManager);

                // The Apply handler is wired on each new form. It writes the values into the grid
                // without closing the dialog and sets applyPerformed.
                frp.buttonApply.Click += buttonApply_Click;

                frp.Width = frp.Width + 200;



                if (System.Windows.Forms.DialogResult.OK == frp.ShowDialog())
                {
                    // On OK, the marker is removed before the values are evaluated.
                    if (planningOriginFi != null)                
                            TelveTor.ElementUtils.DocumentUtils.DeleteElement(planningOriginFi);
                    
                    // Without Apply, the values are read now. If Apply was pressed they are
                    // already in the grid, so the method returns false without reading the form
                    // again, with cancel still false.
                    if (!frp.applyPerformed)
                    {
                        frp.RefreshParameterSet();
                        RuleParameterSet rezultParameters = frp.ParameterSet;
                        // The form must be read before Origin is adjusted, because the newly read
                        // Diffuser_Elevation is the Z written next.
                        UpdateFromRuleParameters(doc, rezultParameters);

                        if (!this.WallBased)
                        {
                            // Non-wall-based grids carry their placement elevation in Origin's Z;
                            // for example, Origin (10, 5, 0) with Diffuser_Elevation 8 becomes
                            // (10, 5, 8).
                            this.Origin = new XYZ(Origin.X, Origin.Y, Diffuser_Elevation);
                        }
                        // The manager's grid now references this object, so later changes to it
                        // are seen by the grid.
                        this.vgManager.VGrid.GridInfo = this;

                        return true; //<end of recalculation loop
                    }
                    else
                    {
                        return false; //<end of recalculation loop
                    }
                }
                else if (frp.ExitCode == TelveTor.Global.FormExitCodes.SelectWall)
                {
                    frp.ExitCode = TelveTor.Global.FormExitCodes.ok;
                    frp.DialogResult = System.Windows.Forms.DialogResult.OK;
                    SelectionUtils.PickOne(new UIDocument(doc));
                    // After the pick, the closed form's edited values become rps, so the reopened
                    // form keeps the user's entries.
                    frp.RefreshParameterSet();                   
                    rps = frp.ParameterSet;
                }
                else if (TelveTor.Global.FormExitCodes.pickNewWall == frp.ExitCode)
                {

                    frp.ExitCode = TelveTor.Global.FormExitCodes.ok;
                    frp.DialogResult = System.Windows.Forms.DialogResult.OK;
                    // Only elements in the walls category can be picked. The cast gives null if
                    // the selected element is not a Wall.
                    Wall wall = SelectionUtils.PromptUserToSelectInModel(new UIDocument(doc),
                        Autodesk.Revit.UI.Selection.ObjectType.Element,
                        new TelveTor.ElementUtils.SelectionFilter.ElementCategoryFilter(new BuiltInCategory[] { BuiltInCategory.OST_Walls }, false), Localization.GetString("messageSelectWall"))
                        as Wall;

                    // If the category pick yields no wall, a second pick by point is tried at the
                    // Z of the space's location point. Any exception there leaves wall null.
                    if (wall == null)
                    {
                        try
                        {
                            wall = VGSelectionUtilities.PickWallByPoint(new UIDocument(doc), LocationUtils.GetLocationPointPoint(vgManager.Space).Z);
                        }
                        catch { }
                    }

                    // The edits are applied before the new wall is set, so the user's changes are
                    // kept even when no wall was picked.
                    frp.RefreshParameterSet();
                    UpdateFromRuleParameters(doc, frp.ParameterSet);
                    if (wall != null)
                    {
                        // All grid changes for the new wall run in one transaction whose errors
                        // are swallowed. It is committed even after a failure.
                        GlobalTransaction.StartTransaction();

                        try
                        {                            
                            // The old marker is removed here, and a new one is placed further down
                            // once the grid has been recalculated for the new wall.
                            if (planningOriginFi != null)
                            //Delete the verification tool for vg direction
                            {
                                try
                                {
                                    TelveTor.ElementUtils.DocumentUtils.DeleteElement(planningOriginFi);
                                }
                                catch { }
                            }
                            
                            // The order matters: the wall and WallId are set, the bounding
                            // rectangle is recalculated from this info, and the origin Z is
                            // adjusted. Only then is the proxy updated and the fields re-read from
                            // the grid.
                            vgManager.VGrid.Wall = wall;
                            this.WallId = wall.Id.IntegerValue;

                            vgManager.VGrid.CalculateBoundingRectangle(doc, this);
                            if(!this.WallBased)
                                this.Origin = new XYZ(Origin.X, Origin.Y, Diffuser_Elevation);

                            // Pushes these settings into the grid. UpdateFromVirtualGrid then
                            // copies back what the grid computed, such as X_Number_True and
                            // Y_Number_True.
                            vgManager.UpdateVirtualGridProxy(this, vgManager.VGridID, vgManager.Binding, true);
                            vgManager.CheckBinding(vgManager.Binding);
                            this.UpdateFromVirtualGrid(vgManager.VGrid);

                            if (planningOriginFs != null)
                            {
                                Level origLevel = this.vgManager.VGrid.GetLevelFromSpace(this.vgManager.VGrid.origin);
                                if (origLevel != null)
                                {
                                    GlobalTransaction.StartTransaction();
                                    try
                                    {
                                        // The new marker is always placed as not wall-based, at
                                        // Origin and on the level found for the grid's origin.
                                        planningOriginFi = PlacePlanningOrigin(doc, this.Origin, planningOriginFs, false, origLevel);
                                    }
                                    catch
                                    {
                                    }
                                    GlobalTransaction.CommitTransaction();
                                }
                            }
                        }
                        catch { }
                        GlobalTransaction.CommitTransaction();
                        // Uses the static document captured at the start of the prompt.
                        new UIDocument(_docStatic).RefreshActiveView();
                        
                    }


                    // Rebuilt from the refreshed fields whether or not a wall was picked, so the
                    // reopened form shows the grid's current values.
                    rps = CreateRuleParameterSet(doc, vgManager.VGrid._spatialElement, vgManager);

                }
                else
                {
                    // Any other ending, such as closing or cancelling the form, reports cancel,
                    // removes the marker and returns false.
                    cancel = true;
                    if (planningOriginFi != null)
                    {
                        //Delete the verification tool for vg direction
                        try
                        {
                            TelveTor.ElementUtils.DocumentUtils.DeleteElement(planningOriginFi);
                        }
                        catch { }
                    }
                    return false;
                }
            }
        }


        /// <summary>
        /// Placement of planning origin
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="point"></param>
        /// <param name="fs"></param>
        /// <param name="wallBasedPar"></param>
        /// <param name="l"></param>
        /// <returns></returns>
        public FamilyInstance PlacePlanningOrigin(Document doc, XYZ point, FamilySymbol fs, bool wallBasedPar, Level l)
        {
            // Returns null if creation fails. Once created, the instance is returned even if
            // setting the Wall parameter or rotating it fails.
            FamilyInstance planningOriginFi = null;

            try
            {
                // Must run inside an open transaction; each caller in this class starts one before
                // calling.
                planningOriginFi = doc.Create.NewFamilyInstance(point, fs, l, StructuralType.NonStructural);
                try
                {
                    // When the family has a Wall parameter, it records 1 for wall-based grids and
                    // 0 for space-based ones.
                    Parameter wallParameter = ParameterUtils.GetParameter(planningOriginFi, "Wall");
                    if (wallParameter != null)
                    {
                        if (wallBasedPar)
                            wallParameter.Set((int)1);
                        else
                            wallParameter.Set((int)0);                        
                    }
                }
                catch { }

                // Turns the new instance so its hand orientation follows XVec.
                RotatePlacementFs(doc, planningOriginFi);

            }
            catch
            {
            }                
            return planningOriginFi;
        }

        /// <summary>
        /// Creates a parameter set
        /// </summary>
        /// <param name="doc"></param>
        /// <returns></returns>
        public RuleParameterSet CreateRuleParameterSet(Document doc, SpatialElement spatialElement, IVirtualGridManager vgManager)
        {
            // Besides building the set, this has two side effects: gridType is taken from the grid
            // family symbol, and for Return grids Air_Speed_in_Space is reset to its initial
            // value, which is the value the form then offers.
            gridType = VirtualGridTypeUtilities.GetGridType(vgManager.GridFs);
            if (gridType == VirtualGridType.Return)
            {
                Air_Speed_in_Space = 0.6561679790033333;
            }
            // This indent prefixes each caption that belongs under a separator row.
            string indent = "   ";
            // Length rows share a format built from the document's length display rounding; see
            // GetFormat.
            string displayFormat = GetFormat(MyUnit.GetDispalyUnitRounding(UnitType.UT_Length, doc));

            // The order of additions is the row order in the form. Each entry's Name is the key
            // UpdateFromRuleParameters looks up, so renaming only one side breaks the read-back.
            RuleParameterSet rps = new RuleParameterSet();
            rps.CaptionWidth = 410;
            rps.ValueWidth = 90;
            rps.RuleParameters = new List<RuleParameter>();

            // Every separator row follows this pattern: read-only, string typed, empty value, and
            // Separtator set.
            RuleParameter routeParameter = new RuleParameter();
            routeParameter.Name = "separatorDiffuserDistributionArea";
            routeParameter.Caption = Localization.GetString("globalCaptionDiffuserDistributionArea");
            routeParameter.ValueString = "";
            routeParameter.SetDataType(typeof(string));
            routeParameter.ReadOnly = true;
            routeParameter.Separtator = true;
            rps.RuleParameters.Add(routeParameter);




            rps.AddRuleParameter(doc,
                "Length", indent + Localization.GetString("globalCaptionLengthXDirection"),
                 Autodesk.Revit.DB.UnitType.UT_Length,
                Length, displayFormat);

            rps.AddRuleParameter(doc,
               "Width", indent + Localization.GetString("globalCaptionWidthYDirection"),
                Autodesk.Revit.DB.UnitType.UT_Length,
               Width, displayFormat);

            // A button row. It is read-only for wall-based grids, so only space grids can pick
            // another bounding wall from the form.
            RuleParameter rp = new RuleParameter();
            rp.Name = "boundingWallPicker";
            rp.Caption = indent + Localization.GetString("globalCaptionXBaseWall");
            rp.ValueString = Localization.GetString("messagePickAWall");
            rp.SetDataType(typeof(System.Windows.Forms.DataGridViewButtonCell));
            if (WallBased)
                rp.ReadOnly = true;
            rps.RuleParameters.Add(rp);

            RuleParameter routeParameter1 = new RuleParameter();
            routeParameter1.Name = "separatorAirSpeedInSpace";
            routeParameter1.Caption = Localization.GetString("globalCaptionRoomSpace");
            routeParameter1.ValueString = "";
            routeParameter1.SetDataType(typeof(string));
            routeParameter1.ReadOnly = true;
            routeParameter1.Separtator = true;
            rps.RuleParameters.Add(routeParameter1);

            // The name, number and level rows are informational and read-only. With a null spatial
            // element, their values stay unset.
            RuleParameter srp = new RuleParameter();
            srp.Name = "spaceNameRule";
            srp.Caption = indent + Localization.GetString("globalCaptionRoomSpaceName");
            if (spatialElement != null)

                srp.ValueString = spatialElement.Name;


            srp.SetDataType(typeof(string));

            srp.ReadOnly = true;

            rps.RuleParameters.Add(srp);



            RuleParameter srp1 = new RuleParameter();
            srp1.Name = "spaceNumberRule";
            srp1.Caption = indent + Localization.GetString("globalCaptionRoomSpaceNumber");
            if (spatialElement != null)

                srp1.ValueString = spatialElement.Number;

            


            srp1.SetDataType(typeof(string));
            srp1.ReadOnly = true;
            rps.RuleParameters.Add(srp1);

            RuleParameter srp2 = new RuleParameter();
            srp2.Name = "spaceLevelRule";
            srp2.Caption = indent + Localization.GetString("globalCaptionRoomSpaceLevel");
            if (spatialElement != null)
            {
                // The level row stays unset when no level is found for the spatial element.
                Level lev = LevelUtils.GetLevel(spatialElement);
                if (lev != null)
                {
                    srp2.ValueString = lev.Name;
                }
            }
            srp2.SetDataType(typeof(string));
            srp2.ReadOnly = true;
            rps.RuleParameters.Add(srp2);


            // Air speed appears only for Return grids. Its format uses the document's HVAC
            // velocity rounding instead of the length format.
            if (gridType == VirtualGridType.Return)
            {
                rps.AddRuleParameter(doc,
                    "Air_Speed_in_Space", indent + Localization.GetString("globalCaptionMaximalAirSpeedInSpace"),
                    Autodesk.Revit.DB.UnitType.UT_HVAC_Velocity,
                    Air_Speed_in_Space, GetFormat(
                    MyUnit.GetDispalyUnitRounding(
                    Autodesk.Revit.DB.UnitType.UT_HVAC_Velocity, doc)));
            }



            RuleParameter routeParameter2 = new RuleParameter();
            routeParameter2.Name = "separatorMechanicaAirFlow";
            routeParameter2.Caption = Localization.GetString("globalCaptionConstraints");
            routeParameter2.ValueString = "";
            routeParameter2.SetDataType(typeof(string));
            routeParameter2.ReadOnly = true;
            routeParameter2.Separtator = true;
            rps.RuleParameters.Add(routeParameter2);

            // Both elevation rows use the same key in either mode; only the caption changes from
            // elevation to face offset for wall-based grids.
            if (!WallBased)
            {
                rps.AddRuleParameter(doc,
                    "Default_Diffuser_Elevation", indent + Localization.GetString("globalCaptionDefaultElevation"),
                    Autodesk.Revit.DB.UnitType.UT_Length,
                    defaultDiffuser_Elevation, displayFormat);
            }
            else
            {
                rps.AddRuleParameter(doc,
                    "Default_Diffuser_Elevation", indent + Localization.GetString("globalCaptionDefaultFaceOffset"),
                    Autodesk.Revit.DB.UnitType.UT_Length,
                    defaultDiffuser_Elevation, displayFormat);
            }

            if (!WallBased)
            {
                rps.AddRuleParameter(doc,
                    "Diffuser_Elevation", indent + Localization.GetString("globalCaptionElementPlacementElevation"),
                    Autodesk.Revit.DB.UnitType.UT_Length,
                    Diffuser_Elevation, displayFormat);
            }
            else
            {
                rps.AddRuleParameter(doc,
                    "Diffuser_Elevation", indent + Localization.GetString("globalCaptionElementPlacementFaceOffset"),
                    Autodesk.Revit.DB.UnitType.UT_Length,
                    Diffuser_Elevation, displayFormat);
            }

            // Placement elevation becomes read-only when the manager cannot change element
            // elevation. If the row were missing, Find would return null, and the resulting
            // exception is swallowed.
            try
            {
                rps.RuleParameters.Find(x => x.Name == "Diffuser_Elevation").ReadOnly =
                    !vgManager.CanChangeElementElevation;
            }
            catch { }

            string throwParamName = "";
            string throwParNameDisplay = "";


            // The names come from string parameters of the grid family symbol. A failure leaves
            // any names not yet read blank.
            try
            {
                throwParamName = ParameterUtils.GetParameter(
                    vgManager.GridFs,
                    GlobalParametersVG.VirtualGridThrowParameter).AsString();

                throwParNameDisplay = ParameterUtils.GetParameter(
                    vgManager.GridFs,
                    GlobalParametersVG.VirtualGridThrowParameterDisplayName).AsString();
            }
            catch
            {

            }

            string parThWork = Localization.GetString("globalCaptionThrow");


            // A non-blank display name from the family replaces the localized Throw caption.
            if (!string.IsNullOrWhiteSpace(throwParNameDisplay))
            {
                parThWork = throwParNameDisplay;
            }

            // ThrowParameterName changes only when the family supplies a non-blank name; otherwise
            // the earlier value is kept.
            if (!string.IsNullOrWhiteSpace(throwParamName))
            {
                this.ThrowParameterName = throwParamName;
            }




            // Throw and calculation elevation are rows only for Return grids, matching the guarded
            // reads in UpdateFromRuleParameters.
            if (gridType == VirtualGridType.Return)
            {
                rps.AddRuleParameter(doc,
                    "Throw", indent + parThWork,
                    Autodesk.Revit.DB.UnitType.UT_Length,
                    Throw, displayFormat);
            }


            if (gridType == VirtualGridType.Return)
            {
                rps.AddRuleParameter(doc,
                    "Calculation_Elevation", indent + Localization.GetString("globalCaptionCalculationElevation"),
                     Autodesk.Revit.DB.UnitType.UT_Length,
                     Calculation_Elevation, displayFormat);

                string throwParNameDisplayCalculated = "";
                string throwParamNameCalculated = "";
                try
                {
                    throwParamNameCalculated = ParameterUtils.GetParameter(
                        vgManager.GridFs,
                        GlobalParametersVG.VirtualGridCalculatedThrowParameter).AsString();

                    throwParNameDisplayCalculated = ParameterUtils.GetParameter(
                        vgManager.GridFs,
                        GlobalParametersVG.VirtualGridCalculatedThrowParameterDisplayName).AsString();


                }
                catch
                {

                }

                string parThWorkCalculated = Localization.GetString("globalCaptionCalculatedThrow");


                if (!string.IsNullOrWhiteSpace(throwParNameDisplayCalculated))
                {
                    parThWorkCalculated = throwParNameDisplayCalculated;
                }

                // Calculated throw is listed here, but UpdateFromRuleParameters never reads it
                // back.
                rps.AddRuleParameter(doc,
                    "Calculated_Throw", indent + parThWorkCalculated,
                    UnitType.UT_Length,
                    Calculated_Throw, displayFormat, false, true);

                if (!string.IsNullOrWhiteSpace(throwParamNameCalculated))
                {
                    this.CalculatedThrowParameterName = throwParamNameCalculated;
                }


            }

            RuleParameter routeParameter5 = new RuleParameter();
            routeParameter5.Name = "seperatorDiffuserDistributionPlaning";
            routeParameter5.Caption = Localization.GetString("globalCaptionDiffuserDistributionPlaning");
            routeParameter5.ValueString = "";
            routeParameter5.SetDataType(typeof(string));
            routeParameter5.ReadOnly = true;
            routeParameter5.Separtator = true;
            rps.RuleParameters.Add(routeParameter5);

            // The real number of sub-components comes from the manager and is shown read-only.
            rps.RuleParameters.Add(new RuleParameter()
            {
                Name = "Real_Nr_Of_DiffusersRule",
                Caption = indent + Localization.GetString("globalCaptionRealNumberOfDiffusers"),
                ValueString = Convert.ToString(vgManager.RealSubComponentCount)
            });
            rps.RuleParameters.Last().SetDataType(typeof(int));
            rps.RuleParameters.Last().ReadOnly = true;

            rps.AddRuleParameter(doc,
                "Distance_X", indent + Localization.GetString("globalCaptionDistanceX"),
                Autodesk.Revit.DB.UnitType.UT_Length,
                Distance_X, displayFormat);

            rps.AddRuleParameter(doc,
                "Distance_Y", indent + Localization.GetString("globalCaptionDistanceY"),
                Autodesk.Revit.DB.UnitType.UT_Length,
                Distance_Y, displayFormat);

            // While distribution by calculated throw is on, both distance rows are made read-only;
            // errors from a missing row are swallowed.
            if (Calculate_Array_Distance)
            {
                try
                {
                    rps.GetRuleParameter("Distance_X").ReadOnly = true;
                    rps.GetRuleParameter("Distance_Y").ReadOnly = true;
                }
                catch { }
            }

            // Counts are integer rows written with Convert.ToString and parsed back by
            // GetValueInteger.
            rps.RuleParameters.Add(new RuleParameter()
            {
                Name = "Number_X",
                Caption = indent + Localization.GetString("globalCaptionNumberInXDirection"),
                ValueString = Convert.ToString(Number_X)
            });
            rps.RuleParameters.Last().SetDataType(typeof(int));

            rps.RuleParameters.Add(new RuleParameter()
            {
                Name = "Number_Y",
                Caption = indent + Localization.GetString("globalCaptionNumberInYDirection"),
                ValueString = Convert.ToString(Number_Y)
            });
            rps.RuleParameters.Last().SetDataType(typeof(int));

            // A bool row read back by GetValueBoolean. When it is set, the next build of the set
            // locks the two distance rows.
            rps.RuleParameters.Add(new RuleParameter()
            {
                Name = "Calculate_Array_Distance",
                Caption = indent + Localization.GetString("globalCaptionDistributeByCalculatedThrow"),
                ValueString = Convert.ToString(Calculate_Array_Distance)
            });
            rps.RuleParameters.Last().SetDataType(typeof(bool));

            // A button row with no backing field; UpdateFromRuleParameters does not read it.
            rps.RuleParameters.Add(new RuleParameter()
            {
                Name = "calculateBySpacingButton",
                Caption = indent + Localization.GetString("globalCaptionCalculateByThrowButton"),
                ValueString = Localization.GetString("buttonCalculateFormula")
            });
            rps.RuleParameters.Last().SetDataType(typeof(System.Windows.Forms.DataGridViewButtonCell));


            RuleParameter routeParameter3 = new RuleParameter();
            routeParameter3.Name = "seperatorPlacementParameters";
            routeParameter3.Caption = Localization.GetString("globalCaptionPlacementParameters");
            routeParameter3.ValueString = "";
            routeParameter3.SetDataType(typeof(string));
            routeParameter3.ReadOnly = true;
            routeParameter3.Separtator = true;
            rps.RuleParameters.Add(routeParameter3);

            rps.AddRuleParameter(doc,
                "Default_X", indent + Localization.GetString("globalCaptionOffsetFromOriginInXDirection"),
                Autodesk.Revit.DB.UnitType.UT_Length,
                Default_X, displayFormat);

            rps.AddRuleParameter(doc,
                "Default_Y", indent + Localization.GetString("globalCaptionOffsetFromOriginInYDirection"),
                Autodesk.Revit.DB.UnitType.UT_Length,
                Default_Y, displayFormat);

            rps.AddRuleParameter(doc,
                "Distances_Round_To", indent + Localization.GetString("globalCaptionDistancesRoundTo"),
                Autodesk.Revit.DB.UnitType.UT_Length,
                Distances_Round_To, displayFormat);

            rps.AddRuleParameter(doc,
                "Min_Distance_From_Wall", indent + Localization.GetString("globalCaptionMinimumDistanceFromWall"),
                Autodesk.Revit.DB.UnitType.UT_Length,
                Min_Distance_From_Wall, displayFormat);

            rps.RuleParameters.Add(new RuleParameter()
            {
                Name = "Reverse_X",
                Caption = indent + Localization.GetString("globalCaptionMirrorX"),
                ValueString = Convert.ToString(Reverse_X)
            });
            rps.RuleParameters.Last().SetDataType(typeof(bool));

            rps.RuleParameters.Add(new RuleParameter()
            {
                Name = "Reverse_Y",
                Caption = indent + Localization.GetString("globalCaptionMirrorY"),
                ValueString = Convert.ToString(Reverse_Y)
            });
            rps.RuleParameters.Last().SetDataType(typeof(bool));

            RuleParameter routeParameter4 = new RuleParameter();
            routeParameter4.Name = "separatorConfigurationData";
            routeParameter4.Caption = Localization.GetString("globalCaptionConfigurationData");
            routeParameter4.SetDataType(typeof(string));
            routeParameter4.ValueString = "";
            routeParameter4.ReadOnly = true;
            routeParameter4.Separtator = true;
            rps.RuleParameters.Add(routeParameter4);

            // The maximum counts are editable. Their read-back in UpdateFromRuleParameters is
            // wrapped in a try.
            rps.RuleParameters.Add(new RuleParameter()
            {
                Name = "X_MaxNumber_Rule",
                Caption = indent + Localization.GetString("globalCaptionMaxNumberInXDirection"),
                ValueString = Convert.ToString(MaximumCountX)
            });
            rps.RuleParameters.Last().SetDataType(typeof(int));

            rps.RuleParameters.Add(new RuleParameter()
            {
                Name = "Y_MaxNumber_Rule",
                Caption = indent + Localization.GetString("globalCaptionMaxNumberInYDirection"),
                ValueString = Convert.ToString(MaximumCountY)
            });
            rps.RuleParameters.Last().SetDataType(typeof(int));


            RuleParameter routeParameter6 = new RuleParameter();
            routeParameter6.Name = "separatorDiffuserDistances";
            routeParameter6.Caption = Localization.GetString("globalCaptionDiffuserDistancesStartEnd");
            routeParameter6.SetDataType(typeof(string));
            routeParameter6.ValueString = "";
            routeParameter6.ReadOnly = true;
            routeParameter6.Separtator = true;
            rps.RuleParameters.Add(routeParameter6);

            // The start and end rows, the true counts and the real distances display the current
            // field values; UpdateFromRuleParameters reads none of them back.
            rps.AddRuleParameter(doc,
                "X_Start", indent + Localization.GetString("globalCaptionXDirectionStart"),
                Autodesk.Revit.DB.UnitType.UT_Length,
                X_Start, displayFormat, false, true);

            rps.AddRuleParameter(doc,
                "Y_Start", indent + Localization.GetString("globalCaptionYDirectionStart"),
                Autodesk.Revit.DB.UnitType.UT_Length,
                Y_Start, displayFormat, false, true);

            rps.AddRuleParameter(doc,
                "X_End", indent + Localization.GetString("globalCaptionXDirectionEnd"),
                Autodesk.Revit.DB.UnitType.UT_Length,
                X_End, displayFormat, false, true);

            rps.AddRuleParameter(doc,
                "Y_End", indent + Localization.GetString("globalCaptionYDirectionEnd"),
                Autodesk.Revit.DB.UnitType.UT_Length,
                Y_End, displayFormat, false, true);

            rps.RuleParameters.Add(new RuleParameter()
            {
                Name = "X_Number_True",
                Caption = indent + Localization.GetString("globalCaptionX_Number_True"),
                ValueString = Convert.ToString(X_Number_True)
            });
            rps.RuleParameters.Last().SetDataType(typeof(int));
            rps.RuleParameters.Last().ReadOnly = true;

            rps.RuleParameters.Add(new RuleParameter()
            {
                Name = "Y_Number_True",
                Caption = indent + Localization.GetString("globalCaptionY_Number_True"),
                ValueString = Convert.ToString(Y_Number_True)
            });
            rps.RuleParameters.Last().SetDataType(typeof(int));
            rps.RuleParameters.Last().ReadOnly = true;

            rps.AddRuleParameter(doc,
                "Dx_True", indent + Localization.GetString("globalCaptionRealDistance") + " X",
                Autodesk.Revit.DB.UnitType.UT_Length,
                Dx_True, displayFormat, false, true);

            rps.AddRuleParameter(doc,
                "Sy_True", indent + Localization.GetString("globalCaptionRealDistance") + " Y",
                Autodesk.Revit.DB.UnitType.UT_Length,
                Sy_True, displayFormat, false, true);


            return rps;
        }


        /// <summary>
        /// CReates in format
        /// </summary>
        /// <param name="displayAccuracy"></param>
        /// <returns></returns>
        private string GetFormat(int displayAccuracy)
        {
            // Builds a composite format with one optional digit per decimal place. For example,
            // accuracy 3 gives {0:0.###}, which shows 2.5 as 2.5 and 2.12345 as 2.123. A zero or
            // negative accuracy adds no # at all.
            string f = "{0:0.";
            for (int i = 0; i < displayAccuracy; i++)
            {
                f += "#";
            }
            f += "}";
            return f;
        }

        /// <summary>
        /// Updates fields from rule paprameters
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="rezultParameters"></param>
        public void UpdateFromRuleParameters(Document doc, RuleParameterSet rezultParameters)
        {
            // Each read uses the key written by CreateRuleParameterSet and passes the current
            // value along with it. The Return-only rows are read only for Return grids, matching
            // when they were added.
            if (gridType == VirtualGridType.Return)
            {
                Throw = rezultParameters.GetValueDouble(doc, Autodesk.Revit.DB.UnitType.UT_Length, "Throw", Throw);
            }

            Diffuser_Elevation =
                rezultParameters.GetValueDouble(doc, Autodesk.Revit.DB.UnitType.UT_Length, "Diffuser_Elevation", Diffuser_Elevation);

            if (gridType == VirtualGridType.Return)
            {
                Calculation_Elevation =
                    rezultParameters.GetValueDouble(doc, Autodesk.Revit.DB.UnitType.UT_Length, "Calculation_Elevation", Calculation_Elevation);
            }


            Distances_Round_To =
                rezultParameters.GetValueDouble(doc, Autodesk.Revit.DB.UnitType.UT_Length, "Distances_Round_To", Distances_Round_To);

            // Width and Length are read here from the dialog; Apply and a wall pick later
            // overwrite them from the grid.
            Width = rezultParameters.GetValueDouble(doc, Autodesk.Revit.DB.UnitType.UT_Length, "Width", Width);
            Length = rezultParameters.GetValueDouble(doc, Autodesk.Revit.DB.UnitType.UT_Length, "Length", Length);

            Min_Distance_From_Wall =
                rezultParameters.GetValueDouble(doc, Autodesk.Revit.DB.UnitType.UT_Length, "Min_Distance_From_Wall", Min_Distance_From_Wall);

            Default_X =
                rezultParameters.GetValueDouble(doc, Autodesk.Revit.DB.UnitType.UT_Length, "Default_X", Default_X);
            Default_Y =
                rezultParameters.GetValueDouble(doc, Autodesk.Revit.DB.UnitType.UT_Length, "Default_Y", Default_Y);
            // Counts are parsed as integers from the Number_X and Number_Y rows, with the current
            // counts passed along.
            Number_X = rezultParameters.GetValueInteger("Number_X", Number_X);
            Number_Y = rezultParameters.GetValueInteger("Number_Y", Number_Y);

            // Booleans are read without passing the current value, so whatever GetValueBoolean
            // returns for the row replaces the field.
            Calculate_Array_Distance = rezultParameters.GetValueBoolean("Calculate_Array_Distance");


            if (gridType == VirtualGridType.Return)
            {
                Air_Speed_in_Space =
                    rezultParameters.GetValueDouble(doc, UnitType.UT_HVAC_Velocity, "Air_Speed_in_Space", Air_Speed_in_Space);
            }

            Distance_X =
                rezultParameters.GetValueDouble(doc, Autodesk.Revit.DB.UnitType.UT_Length, "Distance_X", Distance_X);
            Distance_Y =
                rezultParameters.GetValueDouble(doc, Autodesk.Revit.DB.UnitType.UT_Length, "Distance_Y", Distance_Y);

            // The mirror flags are read the same way as Calculate_Array_Distance, with no current
            // value passed.
            Reverse_X = rezultParameters.GetValueBoolean("Reverse_X");
            Reverse_Y = rezultParameters.GetValueBoolean("Reverse_Y");

            // The default elevation row feeds DefaultDiffuser_Elevation, which
            // SaveVirtualGridDefaults stores.
            DefaultDiffuser_Elevation =
                rezultParameters.GetValueDouble(doc, Autodesk.Revit.DB.UnitType.UT_Length, "Default_Diffuser_Elevation", DefaultDiffuser_Elevation);
            // The maximum counts are read last and inside a try, so an error there leaves every
            // value read above in place.
            try
            {
                MaximumCountX = rezultParameters.GetValueInteger("X_MaxNumber_Rule", MaximumCountX);
                MaximumCountY = rezultParameters.GetValueInteger("Y_MaxNumber_Rule", MaximumCountY);
            }
            catch { }
        }

        /// <summary>
        /// Updates the fileds from existing virtual grid
        /// </summary>
        /// <param name="vGrid"></param>
        private void UpdateFromVirtualGrid(VirtualGrid vGrid)
        {


            // Called after the grid has been updated from this object. It copies the grid's
            // results back, so the next form built from these fields shows them.
            if (gridType == VirtualGridType.Return)
            {
                Throw = vGrid.Throw;
            }

            Spacing = vGrid.Spacing;

            Diffuser_Elevation = vGrid.Diffuser_Elevation;
            if (gridType == VirtualGridType.Return)
            {
                Calculation_Elevation = vGrid.Calculation_Elevation;
            }
            else
            {
                // For non-Return grids, calculation elevation simply follows placement elevation;
                // for example, Diffuser_Elevation 8 makes Calculation_Elevation 8.
                Calculation_Elevation = Diffuser_Elevation;
            }



            Distances_Round_To = vGrid.Distances_Round_To;

            Width = vGrid.Width;
            Length = vGrid.Length;

            Min_Distance_From_Wall = vGrid.Min_Distance_From_Wall;

            Default_X = vGrid.Default_X;
            Default_Y = vGrid.Default_Y;
            Reverse_X = vGrid.Reverse_X;
            Reverse_Y = vGrid.Reverse_Y;

            Number_X = vGrid.Number_X;
            Number_Y = vGrid.Number_Y;
            Use_Predefined_Number = vGrid.Use_Predefined_Number;
            Calculate_Array_Distance = vGrid.Calculate_Array_Distance;


            if (gridType == VirtualGridType.Return)
            {
                Air_Speed_in_Space = vGrid.Air_Speed_in_Space;
            }

            // The true counts are computed by the grid and only copied here.
            X_Number_True = vGrid.X_Number_True;
            Y_Number_True = vGrid.Y_Number_True;

            Distance_X = vGrid.Distance_X;
            Distance_Y = vGrid.Distance_Y;


            MaximumCountX = vGrid.MaximumCountX;
            MaximumCountY = vGrid.MaximumCountY;


        }

        /// <summary>
        /// Click event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void buttonApply_Click(object sender, EventArgs e)
        {
            // The form is found from the clicked control. If it is not a
            // FormExtendedRuleParameters, nothing happens.
            FormExtendedRuleParameters frp = (sender as System.Windows.Forms.Control).FindForm() as FormExtendedRuleParameters;
            if(frp!=null)
            {
                // Relies on vgManager and _docStatic having been set by
                // PromptUserToUpdateParameters, which opened this form.
                frp.RefreshParameterSet();
                
                RuleParameterSet rezultParameters = frp.ParameterSet;
                UpdateFromRuleParameters(_docStatic, rezultParameters);
                GlobalTransaction.StartTransaction();
                try
                {
                    // Length and Width as just read from the form are captured and restored around
                    // the origin change.
                    double oldLe = Length;
                    double oldWi = Width;
                    if(!this.WallBased)
                        this.Origin = new XYZ(Origin.X, Origin.Y, Diffuser_Elevation);
                    Width = oldWi;
                    Length = oldLe;

                    // Pushes the settings into the grid proxy and re-reads the computed values, as
                    // the wall-pick path does.
                    vgManager.UpdateVirtualGridProxy(this, vgManager.VGridID, vgManager.Binding, true);
                    vgManager.CheckBinding(vgManager.Binding);
                    this.UpdateFromVirtualGrid(vgManager.VGrid);

                    // The same form is rebound to a freshly built set and its layout
                    // reinitialized, so it stays open showing updated values. Building the set
                    // again also resets Air_Speed_in_Space for Return grids.
                    frp.BindData(CreateRuleParameterSet(_docStatic, vgManager.Space, vgManager));

                    frp.InitalizeGridLook();

                }
                catch { }
                // Committed even when a step above threw, since the catch is empty.
                GlobalTransaction.CommitTransaction();

                new UIDocument(_docStatic).RefreshActiveView();

                // Tells the prompt that the values were already applied, so a later OK returns
                // false without re-reading the form.
                frp.applyPerformed = true;
            }
        }

        /// <summary>
        /// Save changed vgrid defaults
        /// </summary>
        public void SaveVirtualGridDefaults()
        {
            // With no defaults loaded, nothing is saved.
            if (_defaults != null)
            {

                // Writes back the same eight values InitalizeDefaults read. The stored elevation
                // is DefaultDiffuser_Elevation, not the current placement elevation.
                _defaults.Distance_X = this.Distance_X;
                _defaults.Distance_Y = this.Distance_Y;


                _defaults.Distances_Round_To = distances_Round_To;

                _defaults.Min_Distance_From_Wall = min_Distance_From_Wall;
                _defaults.Diffuser_Elevation = this.DefaultDiffuser_Elevation;

                _defaults.MaximumCountY = MaximumCountY;
                _defaults.MaximumCountX = MaximumCountX;

                // Persists to the space or the wall set according to WallBased, matching the set
                // InitalizeDefaults loaded.
                if (!WallBased)
                {
                    VirtualGridInfoDefaults.SetVirtualGridDefaultsSpace(_defaults);
                }
                else
                {
                    VirtualGridInfoDefaults.SetVirtualGridDefaultsWall(_defaults);
                }
            }
        }

        /// <summary>
        /// Exposes wallEnd, which starts as Invalid and is not set anywhere else in this class.
        /// </summary>
        public ZenneNia.Extentions.BID.WallJoins.Enums.WallEndType WallEnd
        {
            get { return wallEnd; }
            set { wallEnd = value; }
        }

        /// <summary>
        /// When face is obtained by creating a reference plane it is important to know if the source face is vertical or horizontal
        /// </summary>
        public bool FaceBasedReplaceWithFloor { get; set; }
    }
}
