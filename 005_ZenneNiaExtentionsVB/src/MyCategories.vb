' Builds category lists from a Revit document for pickers: an Id/Name DataTable of model
' categories and another of a fixed set of insertable categories, each optionally led by a
' localized "None" row with Id -1. GetModelCategoryTable draws on GetModelCategories, which
' filters the document's categories once and keeps the result in a shared dictionary. The typed
' overload of GetModelCategories then removes exception lists for analysis or legend use. Each
' table is built on the first call, stored in a shared field and handed out as copies, so later
' calls reuse that table and no longer read the document.
Imports System.Text
Imports Autodesk
Imports Autodesk.Revit.DB
Imports Tallenex.Mui

Friend Class MyCategories
    ''' <summary>
    ''' The insert table builder reads this cache. It is assigned only in FillCategories and is kept
    ''' until the process ends.
    ''' </summary>
    Private Shared CategoriesCache As DataTable = Nothing
    ''' <summary>
    ''' Holds the model category table built on the first GetModelCategoryTable call; later calls
    ''' edit its leading None row in place, so whether the stored table has that row depends on the
    ''' latest bAddNone value.
    ''' </summary>
    Private Shared SystemCategoriesCache As DataTable = Nothing

    ''' <summary>
    ''' Filled once from the Categories passed on the first call and then returned as is, so the
    ''' Categories argument of any later call is not read.
    ''' </summary>
    Private Shared _modelCategoryIds As Dictionary(Of Integer, String) = Nothing

    ''' <summary>
    ''' Ids kept in the model category set even when a category does not both allow bound parameters
    ''' and allow subcategories.
    ''' </summary>
    Private Shared ReadOnly additionalCategoryIds As Integer() = {-2003200, -2005301, -2000340, -2001370, -2000051, -2000560, -2000160, -2003600, -2005204, -2005210, -2005200, -2003100, -2000267}
    ''' <summary>
    ''' Ids removed from both filtered sets, Categories4AnalyseData and Categories4Legends.
    ''' </summary>
    Private Shared ReadOnly AnalyseDataCategoryExceptions As Integer() = {-2000090, -2002000, -2000051, -2000560, -2001220, -2005210, -2001340}
    ''' <summary>
    ''' Ids removed from every filtered set except Categories4AnalyseData.
    ''' </summary>
    Private Shared ReadOnly LegendCategoryExceptions As Integer() = {-2003200, -2000171, -2008000, -2008020, -2008050, -2008107, -2008044, -2000175, -2000180, -2000160, -2000996, -2003600, -2000120, -2009003, -2001327, -2005204, -2005200, -2009009, -2009000, -2008039}

    Public Shared Function GetModelCategoryTable(document As Document, Optional bAddNone As Boolean = True, Optional bJustStructure As Boolean = False) As DataTable
        ' A structure-only request returns a fresh empty table with the same two columns, reading
        ' neither the cache nor the document.
        If bJustStructure Then
            Dim dt = New DataTable("Categories")
            dt.Columns.Add("Id", GetType(Int32))
            dt.Columns.Add("Name")
            Return dt
        End If

        Dim cache As Boolean = False
        Dim dataT As DataTable
        If SystemCategoriesCache IsNot Nothing Then
            dataT = SystemCategoriesCache
            cache = True
        Else
            dataT = New DataTable("Categories")
            dataT.Columns.Add("Id", GetType(Int32))
            dataT.Columns.Add("Name")
        End If
        If bAddNone Then
            ' The None row is inserted only when row 0 is not already Id -1, so repeated calls on
            ' the cached table do not stack it; with bAddNone False an existing leading None row
            ' is deleted instead.
            If dataT.Rows.Count = 0 OrElse Not dataT.Rows(0)("Id") = -1 Then
                Dim row = dataT.NewRow()
                row("Id") = -1
                row("Name") = Localization.GetString("gNone")
                dataT.Rows.InsertAt(row, 0)
            End If
        Else
            If dataT.Rows.Count > 0 AndAlso dataT.Rows(0)("Id") = -1 Then dataT.Rows(0).Delete()
        End If
        If Not cache Then
            ' Uses AllCategories, so no exception list is applied and the table gets every id of
            ' the shared dictionary, after the None row when one was inserted.
            Dim modelCategoryIds = GetModelCategories(document.Settings.Categories, CategorySetType.AllCategories)

            For Each kvp As KeyValuePair(Of Integer, String) In modelCategoryIds
                dataT.Rows.Add(kvp.Key, kvp.Value)
            Next
            SystemCategoriesCache = dataT
        End If
        ' Returning a copy lets callers bind or edit the table without changing the cached one.
        Return dataT.Copy
    End Function
    ''' <summary>
    ''' For Categories4AnalyseData only AnalyseDataCategoryExceptions are dropped; for
    ''' Categories4Legends both lists are. Example: -2000051 is in additionalCategoryIds, so it
    ''' enters the shared set, yet it is dropped from both filtered sets; -2003200 stays for
    ''' analysis data but is dropped for legends.
    ''' </summary>
    Public Shared Function GetModelCategories(ByRef cats As Categories, type As CategorySetType) As Dictionary(Of Integer, String)
        If type = CategorySetType.AllCategories Then
            ' AllCategories returns the shared dictionary itself, so a caller that changes it
            ' changes what every later call returns.
            Return GetModelCategories(cats)
        End If
        Dim cats0 As New Dictionary(Of Integer, String)
        For Each kvp As KeyValuePair(Of Integer, String) In GetModelCategories(cats)
            If AnalyseDataCategoryExceptions.Contains(kvp.Key) Then Continue For
            If type <> CategorySetType.Categories4AnalyseData AndAlso LegendCategoryExceptions.Contains(kvp.Key) Then Continue For
            cats0.Add(kvp.Key, kvp.Value)
        Next
        Return cats0
    End Function
    Public Shared Function GetModelCategories(ByRef cats As Categories) As Dictionary(Of Integer, String)
        If _modelCategoryIds Is Nothing Then
            _modelCategoryIds = New Dictionary(Of Integer, String)

            For Each Category As Category In cats
                ' A category is kept when it both allows bound parameters and can take
                ' subcategories, or when its id is listed in additionalCategoryIds.
                If Not (Category.AllowsBoundParameters AndAlso Category.CanAddSubcategory) AndAlso Not additionalCategoryIds.Contains(Category.Id.IntegerValue) Then Continue For
                _modelCategoryIds.Add(Category.Id.IntegerValue, Category.Name)
            Next
        End If

        Return _modelCategoryIds
    End Function

    ''' <summary>
    ''' Works like GetModelCategoryTable, but its rows come from FillCategories and are stored in
    ''' CategoriesCache.
    ''' </summary>
    Public Shared Function GetCategories4ElementInsert(oDocument As Document, Optional bAddNone As Boolean = True, Optional bJustStructure As Boolean = False) As DataTable
        If bJustStructure Then
            Dim dt = New DataTable("Categories")
            dt.Columns.Add("Id", GetType(Int32))
            dt.Columns.Add("Name")
            Return dt
        End If

        Dim cache As Boolean = False
        Dim dataT As DataTable
        If CategoriesCache IsNot Nothing Then
            dataT = CategoriesCache
            cache = True
        Else
            dataT = New DataTable("Categories")
            dataT.Columns.Add("Id", GetType(Int32))
            dataT.Columns.Add("Name")
        End If
        If bAddNone Then
            If dataT.Rows.Count = 0 OrElse Not dataT.Rows(0)("Id") = -1 Then
                Dim row = dataT.NewRow()
                row("Id") = -1
                row("Name") = Localization.GetString("gNone")
                dataT.Rows.InsertAt(row, 0)
            End If
        Else
            If dataT.Rows.Count > 0 AndAlso dataT.Rows(0)("Id") = -1 Then dataT.Rows(0).Delete()
        End If
        ' The document is read only on the call that fills the table; later calls reuse the cached
        ' rows.
        If Not cache Then FillCategories(oDocument, dataT)
        Return dataT.Copy
    End Function
    ''' <summary>
    ''' Appends one row per category in the fixed order below, after any None row the caller already
    ''' inserted, and stores the same table object as CategoriesCache; two entries are looked up by
    ''' raw BuiltInCategory values instead of named members.
    ''' </summary>
    Private Shared Sub FillCategories(oDocument As Document, ByRef dt As DataTable)
        Dim cats As Categories = oDocument.Settings.Categories
        Dim cat As Category = cats.Item(BuiltInCategory.OST_DuctTerminal)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(CType(-2005301, BuiltInCategory))
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_CableTrayFitting)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_Casework)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_Columns)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_CommunicationDevices)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_ConduitFitting)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_DataDevices)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_Doors)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_DuctAccessory)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_DuctFitting)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_ElectricalEquipment)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_ElectricalFixtures)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_Entourage)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_FireAlarmDevices)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_Furniture)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_FurnitureSystems)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)

        cat = cats.Item(BuiltInCategory.OST_GenericModel)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)

        cat = cats.Item(BuiltInCategory.OST_LightingDevices)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_LightingFixtures)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_Mass)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_MechanicalEquipment)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_NurseCallDevices)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_Parking)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_PipeAccessory)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_PipeFitting)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_Planting)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_PlumbingFixtures)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_SecurityDevices)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_Site)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_SpecialityEquipment)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_Sprinklers)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_StructuralColumns)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(CType(-2009030, BuiltInCategory))
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_StructuralFoundation)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_StructuralFraming)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_StructuralStiffener)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_TelephoneDevices)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        cat = cats.Item(BuiltInCategory.OST_Windows)
        dt.Rows.Add(cat.Id.IntegerValue, cat.Name)
        CategoriesCache = dt
    End Sub


    ''' <summary>
    ''' Selects which exception lists the typed GetModelCategories overload applies.
    ''' </summary>
    Friend Enum CategorySetType As Integer
        AllCategories = 0
        Categories4AnalyseData = 1
        Categories4Legends = 2
    End Enum

End Class
