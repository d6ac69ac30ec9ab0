' Stand-in for Autodesk.Revit.DB.Category and Categories (Revit API, not available here): one
' category per BuiltInCategory value, named after the value.
Imports System.Text.RegularExpressions
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Partial Public Class Category
        Private ReadOnly _builtIn As BuiltInCategory
        Private ReadOnly _name As String
        Private ReadOnly _document As Document

        Friend Sub New(document As Document, builtIn As BuiltInCategory, name As String)
            _document = document
            _builtIn = builtIn
            _name = name
        End Sub

        Public ReadOnly Property Id As ElementId
            Get
                Return New ElementId(_builtIn)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>Subcategories (walls' and floors' cut and projection lines) have their main category as parent.</summary>
        Public ReadOnly Property Parent As Category
            Get
                Dim main As BuiltInCategory
                Select Case _builtIn
                    Case BuiltInCategory.OST_WallsCutOutlines, BuiltInCategory.OST_WallsProjectionOutlines : main = BuiltInCategory.OST_Walls
                    Case BuiltInCategory.OST_FloorsCut, BuiltInCategory.OST_FloorsProjection : main = BuiltInCategory.OST_Floors
                    ' Only these four subcategories have a parent in this stub. Every other
                    ' subcategory gives Nothing, so AllowsBoundParameters and CanAddSubcategory
                    ' treat it as a main category. In Revit, each subcategory has its main
                    ' category as parent.
                    Case Else : Return Nothing
                End Select
                Return _document.Settings.Categories.Item(main)
            End Get
        End Property

        ''' <summary>Model categories take bound (project and shared) parameters; lines, reference planes and subcategories do not.</summary>
        Public ReadOnly Property AllowsBoundParameters As Boolean
            Get
                Select Case _builtIn
                    Case BuiltInCategory.OST_Lines, BuiltInCategory.OST_CLines, BuiltInCategory.OST_ReferenceLines
                        Return False
                End Select
                Return Parent Is Nothing
            End Get
        End Property

        Public ReadOnly Property CanAddSubcategory As Boolean
            Get
                Return Parent Is Nothing
            End Get
        End Property

        ''' <summary>Annotation, internal and analytical categories are listed; every other category (and subcategory) is a model one.</summary>
        Public ReadOnly Property CategoryType As CategoryType
            Get
                Select Case _builtIn
                    Case BuiltInCategory.OST_GenericAnnotation, BuiltInCategory.OST_Grids, BuiltInCategory.OST_Levels, BuiltInCategory.OST_CLines,
                         BuiltInCategory.OST_LegendComponents, BuiltInCategory.OST_RasterImages
                        Return CategoryType.Annotation
                    Case BuiltInCategory.OST_Views, BuiltInCategory.OST_Sheets, BuiltInCategory.OST_ProjectInformation, BuiltInCategory.OST_Materials
                        Return CategoryType.Internal
                    Case BuiltInCategory.OST_Loads, BuiltInCategory.OST_InternalLoads, BuiltInCategory.OST_LoadCases, BuiltInCategory.OST_BoundaryConditions
                        Return CategoryType.AnalyticalModel
                End Select
                Return If(_name.EndsWith(" Tags"), CategoryType.Annotation, CategoryType.Model)
            End Get
        End Property

        Friend ReadOnly Property BuiltIn As BuiltInCategory
            Get
                Return _builtIn
            End Get
        End Property

        ''' <summary>The name Revit shows; else "OST_MechanicalEquipment" gives "Mechanical Equipment".</summary>
        Friend Shared Function NameFor(builtIn As BuiltInCategory) As String
            Dim shown As String = Nothing
            If ShownNames.TryGetValue(builtIn, shown) Then Return shown
            Dim text = [Enum].GetName(GetType(BuiltInCategory), builtIn)
            If text.StartsWith("OST_") Then text = text.Substring(4)
            ' Outside the table, the name comes from the enum's spelling, which can differ from
            ' the name Revit shows for that category.
            Return Regex.Replace(text, "(?<=[a-z])(?=[A-Z])", " ")
        End Function
        Private Shared ReadOnly ShownNames As New Dictionary(Of BuiltInCategory, String) From {
            {BuiltInCategory.OST_GenericModel, "Generic Models"}, {BuiltInCategory.OST_GenericAnnotation, "Generic Annotations"},
            {BuiltInCategory.OST_IOSModelGroups, "Model Groups"}, {BuiltInCategory.OST_CLines, "Reference Planes"},
            {BuiltInCategory.OST_CurtainWallPanels, "Curtain Panels"}, {BuiltInCategory.OST_CurtaSystem, "Curtain Systems"},
            {BuiltInCategory.OST_Curtain_Systems, "Curtain Systems"}, {BuiltInCategory.OST_ShaftOpening, "Shaft Openings"},
            {BuiltInCategory.OST_SpecialityEquipment, "Specialty Equipment"}, {BuiltInCategory.OST_RvtLinks, "RVT Links"},
            {BuiltInCategory.OST_StructuralFoundation, "Structural Foundations"}, {BuiltInCategory.OST_StructuralFramingSystem, "Structural Beam Systems"},
            {BuiltInCategory.OST_StructuralTruss, "Structural Trusses"}, {BuiltInCategory.OST_StructuralStiffener, "Structural Stiffeners"},
            {BuiltInCategory.OST_DetailComponents, "Detail Items"}, {BuiltInCategory.OST_MEPSpaces, "Spaces"},
            {BuiltInCategory.OST_Loads, "Structural Loads"}, {BuiltInCategory.OST_InternalLoads, "Structural Internal Loads"},
            {BuiltInCategory.OST_LoadCases, "Structural Load Cases"}, {BuiltInCategory.OST_DuctCurves, "Ducts"},
            {BuiltInCategory.OST_DuctFitting, "Duct Fittings"}, {BuiltInCategory.OST_DuctTerminal, "Air Terminals"},
            {BuiltInCategory.OST_DuctAccessory, "Duct Accessories"}, {BuiltInCategory.OST_FlexDuctCurves, "Flex Ducts"},
            {BuiltInCategory.OST_Wire, "Wires"}, {BuiltInCategory.OST_PipeCurves, "Pipes"}, {BuiltInCategory.OST_PipeFitting, "Pipe Fittings"},
            {BuiltInCategory.OST_FlexPipeCurves, "Flex Pipes"}, {BuiltInCategory.OST_PipeAccessory, "Pipe Accessories"},
            {BuiltInCategory.OST_HVAC_Zones, "HVAC Zones"}, {BuiltInCategory.OST_CableTrayFitting, "Cable Tray Fittings"},
            {BuiltInCategory.OST_ConduitFitting, "Conduit Fittings"}, {BuiltInCategory.OST_CableTray, "Cable Trays"},
            {BuiltInCategory.OST_Conduit, "Conduits"}, {BuiltInCategory.OST_Rebar, "Structural Rebar"},
            {BuiltInCategory.OST_AreaRein, "Structural Area Reinforcement"}, {BuiltInCategory.OST_PathRein, "Structural Path Reinforcement"},
            {BuiltInCategory.OST_StructConnections, "Structural Connections"}, {BuiltInCategory.OST_AreaSchemeLines, "Area Boundary"}}
    End Class

    Public Enum CategoryType
        Model = 1
        Annotation = 2
        Internal = 4
        AnalyticalModel = 5
    End Enum

    Partial Public Class Categories
        Inherits ObjectArray(Of Category)

        Friend Sub New(document As Document)
            ' Every enum value except INVALID becomes a category in this one list, subcategories
            ' included. In Revit, the document's categories hold main categories only, and
            ' subcategories are reached through each category's SubCategories.
            For Each value As BuiltInCategory In [Enum].GetValues(GetType(BuiltInCategory))
                If value <> BuiltInCategory.INVALID AndAlso Not Items.Exists(Function(c) c.BuiltIn = value) Then
                    Items.Add(New Category(document, value, Category.NameFor(value)))
                End If
            Next
        End Sub

        Default Public ReadOnly Property Item(categoryId As BuiltInCategory) As Category
            Get
                Return Items.Find(Function(c) c.BuiltIn = categoryId)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Category
            Get
                Return Items.Find(Function(c) c.Name = name)
            End Get
        End Property
    End Class

    Partial Public Class CategorySet
        Inherits ObjectArray(Of Category)

        Public Function Insert(item As Category) As Boolean
            If Items.Exists(Function(c) c.Id = item.Id) Then Return False
            Items.Add(item)
            Return True
        End Function
    End Class

End Namespace
