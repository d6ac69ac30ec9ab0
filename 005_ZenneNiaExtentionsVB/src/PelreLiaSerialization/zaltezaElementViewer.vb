' Keeps a per-category choice of parameters for Revit elements, saves it as XML through
' ApplicationData and turns it into DataSet tables filled with element values. PrepareData first
' rebuilds the "Elements" and "Parameters" tables and the stored parameter list from the
' "SelectedParameters" table. It then collects elements of the category from every document, or
' from a supplied selection, and writes one row per element. Each cell is read from an
' ElementInfo: first a public field of the same name, then a fixed set of names, then instance
' parameters, then type parameters. init reloads a saved instance and falls back to an empty one
' when the file is unreadable, has no version or is older than GetCurrentVersion.
' Elements.Parameters is shared state: the Prepare methods rebuild it, and the other methods read
' it and often check it for Nothing first.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.Extentions
Imports ZenneNia.UnitUtilities
Imports TelveTor.ElementExtentions
Imports TelveTor.MepUtils
Imports TelveTor.ElementUtils
Imports TelveTor.Utilities
Imports TelveTor.Geometry

Namespace PelreLiaSerialization
    ''' <summary>
    ''' Public fields are what XmlSerializer writes and reads back, so every public field not marked
    ''' XmlIgnore ends up in the category's XML file.
    ''' </summary>
    Public Class zaltezaElementViewer
        ''' <summary>
        ''' Stamped with GetCurrentVersion whenever tables are prepared; init compares it against
        ''' the current value to reject older files.
        ''' </summary>
        Public Version As Version
        Public Category As String
        ''' <summary>
        ''' Holds the parameter descriptors that drive column creation and value lookup; Nothing
        ''' until a Prepare method runs or a file is loaded.
        ''' </summary>
        Public Elements As ElementsViewer
        Public Parameters As ParametersViewer
        ''' <summary>
        ''' These lists are not created in this class, so they must be assigned, for example by
        ''' deserialization, before AddSelectedElement or AddArrayedElement is called.
        ''' </summary>
        Public SelectedElements As List(Of euid)
        Public ArrayedElements As List(Of euid)
        Public RasterElements As List(Of euid)
        Public CollectElementsType As CollectElementsType

        Public Function GetCurrentVersion() As Version
            Return New Version(0, 0, 0, 8)
        End Function

        Public Function IsOldVersion() As Boolean
            Dim ve As Version = GetCurrentVersion()
            If Me.Version.Major < ve.Major Then Return True
            If Me.Version.Minor < ve.Minor Then Return True
            If Me.Version.Build < ve.Build Then Return True
            If Me.Version.Build < ve.Build Then Return True
            If Me.Version.Revision < ve.Revision Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Writes to the category name plus ".xml". On any write error the file is deleted, and
        ''' errors from that delete are ignored, so this method never throws.
        ''' </summary>
        Public Sub Serialize()
            Try
                ApplicationData.SerializeXml(Me, Me.Category + ".xml")
            Catch ex As Exception
                Try
                    ApplicationData.DeleteFile(Me.Category + ".xml")
                Catch deleteEx As Exception
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Not saved. Filldata adds rows only while this list is empty.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()>
        Public filters As New List(Of ElementFilterInfo)

        ''' <summary>
        ''' Passed to MyUnit.CovertFromApiWithRounding for every Double parameter value. Filldata
        ''' replaces it with a new dictionary for each collected document, so entries never carry
        ''' over between documents. Being private, it is not written by XmlSerializer.
        ''' </summary>
        Private _parameterDisplayUnitTypeDictionary As New Dictionary(Of DisplayUnitType, Integer)


        Private _BuiltInParameter As Object


        ''' <summary>
        ''' Checked by AddRow for every element before a row is built. The default accepts
        ''' everything. It is XmlIgnore because a delegate cannot be written to XML.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()>
        Public AllowElementFilter As New Predicate(Of Element)(Function(x As Element) True)



        ''' <summary>
        ''' Always returns a usable instance. A deserialization exception, a Nothing result, a
        ''' missing Version or an older Version all yield a fresh empty object instead of the stored
        ''' one.
        ''' </summary>
        Public Shared Function init(ByVal sFileName As String) As zaltezaElementViewer
            Dim self As New zaltezaElementViewer()

            Try
                self = DirectCast(ApplicationData.DeserializeXml(self.[GetType](), sFileName), zaltezaElementViewer)
            Catch ex As Exception
                Return New zaltezaElementViewer()
            End Try

            If self Is Nothing Then
                Return New zaltezaElementViewer()
            End If

            If self.Version Is Nothing Then
                Return New zaltezaElementViewer()
            End If

            If self.IsOldVersion() Then
                Return New zaltezaElementViewer()
            End If

            Return self
        End Function

        ''' <summary>
        ''' Moves rows from "ParametersList" to "SelectedParameters" for each stored parameter, in
        ''' the order of Elements.Parameters. The row filter matches both name and type, for example
        ''' "Name = 'Width' AND ParameterType='Instance'", and SqlEncode keeps a quote inside a name
        ''' from breaking the filter expression. A row moves only when exactly one row matches, so
        ''' zero or duplicate matches move nothing. The last filter stays set on the view
        ''' afterwards.
        ''' </summary>
        Public Sub PrepareParameters(ByRef dsData As DataSet)
            Dim smpTemplate As String = ""
            Dim dtAllParameters As DataTable = dsData.Tables("ParametersList")
            Dim dtSelectedParameters As DataTable = dsData.Tables("SelectedParameters")
            If Me.Elements IsNot Nothing Then
                If Me.Elements.Parameters IsNot Nothing Then
                    For Each oParameter As Parameter In Me.Elements.Parameters
                        smpTemplate = "Name = '" & DataSetUtilities.SqlEncode(oParameter.Name) & "' AND ParameterType='" & DataSetUtilities.SqlEncode(oParameter.ParameterType.ToString()) & "'"
                        dtAllParameters.DefaultView.RowFilter = smpTemplate
                        If dtAllParameters.DefaultView.Count = 1 Then
                            MyDataSet.MoveDataRow(dtAllParameters.DefaultView(0).Row, dtSelectedParameters)
                        End If
                    Next
                End If
            End If
        End Sub

        Public Sub AddSelectedElement(ByVal UniqueId As String)
            Me.SelectedElements.Add(New euid(UniqueId))
        End Sub

        Public Sub AddArrayedElement(ByVal UniqueId As String)
            Me.ArrayedElements.Add(New euid(UniqueId))
        End Sub

        ''' <summary>
        ''' Matches stored parameters to table rows by position, so the rows must be in the same
        ''' order as Elements.Parameters, as PrepareParameters produces. If the counts differ
        ''' nothing happens. System parameters are compared against the "ParameterGroup" column and
        ''' the others against "Name". The flag is only ever set to True here, never cleared.
        ''' </summary>
        Public Sub SetSelectedParametersTotal(ByRef dtSelectedParameters As DataTable)
            If Me.Elements.Parameters.Count = dtSelectedParameters.Rows.Count Then
                For i As Integer = 0 To Me.Elements.Parameters.Count - 1
                    If Me.Elements.Parameters(i).IsSystem Then
                        If Me.Elements.Parameters(i).Name = dtSelectedParameters.Rows(i)("ParameterGroup") Then
                            If Me.Elements.Parameters(i).CalculateTotal Then dtSelectedParameters.Rows(i)("Total") = True
                        End If
                    Else
                        If Me.Elements.Parameters(i).Name = dtSelectedParameters.Rows(i)("Name") Then
                            If Me.Elements.Parameters(i).CalculateTotal Then dtSelectedParameters.Rows(i)("Total") = True
                        End If
                    End If
                Next
            End If
        End Sub

        Private Property BuiltInParameter() As Object
            Get
                Return _BuiltInParameter
            End Get
            Set(ByVal value As Object)
                _BuiltInParameter = value
            End Set
        End Property

        ''' <summary>
        ''' Linear search by name only; group and type are ignored, so with duplicate names the
        ''' first match wins. Returns Nothing when there is no match or no parameter list.
        ''' </summary>
        Public Function GetElementsParameter(ByVal name As String) As Parameter
            If Me.Elements IsNot Nothing Then
                If Me.Elements.Parameters IsNot Nothing Then
                    For Each item As Parameter In Me.Elements.Parameters
                        If item.Name = name Then Return item
                    Next
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' -1 means no parameter list exists, which callers can tell apart from an empty list
        ''' returning 0.
        ''' </summary>
        Public Function GetElementsParametersCount() As Integer
            If Me.Elements IsNot Nothing Then
                If Me.Elements.Parameters IsNot Nothing Then
                    Return Me.Elements.Parameters.Count
                End If
            End If
            Return -1
        End Function

        ''' <summary>
        ''' The tables and the parameter list must be rebuilt before rows are filled, because AddRow
        ''' fills only the columns that already exist in "Elements".
        ''' </summary>
        Public Sub PrepareData(ByVal uiApp As Autodesk.Revit.UI.UIApplication, ByVal oCategory As Category, ByRef dsData As DataSet, ByVal paramsToRemove As IEnumerable(Of Parameter), ByVal fileName As String, _
                         uiAppp As Autodesk.Revit.UI.UIApplication,
           Optional ByVal SelecteElementsInfo As List(Of ElementInfoCS) = Nothing)


            ' This also saves the new configuration to the XML file before any element data is
            ' read.
            PrepareElementsTable(dsData, oCategory, paramsToRemove, fileName)
            Filldata(uiApp, oCategory, dsData, uiApp, SelecteElementsInfo)
        End Sub

        ''' <summary>
        ''' Builds the parameter list from "SelectedParameters" and saves it without adding any
        ''' element rows. dsData must not already hold an "Elements" table, since Tables.Add throws
        ''' on a duplicate name; PrepareElementsTable removes the old one, but this method does not.
        ''' </summary>
        Public Sub PrepareDataElement(ByRef dsData As DataSet, ByVal oElement As Element,
                                      Optional ByVal collectElementsType As CollectElementsType = CollectElementsType.None,
                      Optional fileName As String = Nothing)

            Me.Elements = New ElementsViewer()
            Me.Elements.Parameters = New List(Of Parameter)()
            Dim oParamType As ParameterType = ParameterType.Instance

            Dim oElementsDataTable As New DataTable("Elements")
            oElementsDataTable.Columns.Add("Id", GetType(Int32))
            dsData.Tables.Add(oElementsDataTable)

            Dim oRow As DataRow

            'Preparing selected parameters
            For Each oRow In dsData.Tables("SelectedParameters").Rows
                ' One descriptor per selected row, kept in table order.
                Me.Elements.Parameters.Add(New Parameter(oRow))
            Next

            'Filling version parameter
            Me.Version = GetCurrentVersion()

            'Filling selected category
            Me.Category = oElement.Category.Name

            'Filling selected collect element type
            Me.CollectElementsType = collectElementsType

            ' Without an explicit name, the file is named after the element's category.
            If String.IsNullOrEmpty(fileName) Then
                fileName = oElement.Category.Name & ".xml"
            End If
            ' Both supplied and default names pass through PrepareFileName before use.
            fileName = StringUtils.PrepareFileName(fileName)

            ApplicationData.SerializeXml(Me, fileName)

        End Sub

        ''' <summary>
        ''' Adds an "Elements" table with an Id column and one column per stored parameter. The same
        ''' duplicate-table precondition as PrepareDataElement applies. Columns.Add(name) without a
        ''' type creates a String column, so the named special cases hold text, except the two Res_
        ''' columns, which hold Int32. All other parameters choose their own column through
        ''' AddColumn.
        ''' </summary>
        Public Sub PrepareElementDataColumns(ByRef dsData As DataSet)
            Dim oParamType As ParameterType = ParameterType.Instance
            Dim oElementsDataTable As New DataTable("Elements")
            oElementsDataTable.Columns.Add("Id", GetType(Int32))
            dsData.Tables.Add(oElementsDataTable)

            'Adding columns
            For Each oParameter As Parameter In Me.Elements.Parameters
                Select Case oParameter.Name
                    Case "LevelProp"
                        oElementsDataTable.Columns.Add("LevelProp")
                    Case "Room Number"
                        oElementsDataTable.Columns.Add("Room Number")
                    Case "Room Name"
                        oElementsDataTable.Columns.Add("Room Name")
                    Case "Family Name"
                        oElementsDataTable.Columns.Add("Family Name")
                    Case "Family Type"
                        oElementsDataTable.Columns.Add("Family Type")
                    Case "Res_Quantity"
                        oElementsDataTable.Columns.Add("Res_Quantity", GetType(Int32))
                    Case "Res_RowNumber"
                        oElementsDataTable.Columns.Add("Res_RowNumber", GetType(Int32))
                    Case Else
                        oParameter.AddColumn(oElementsDataTable)
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Same column mapping as PrepareElementDataColumns, but into a new table that is not
        ''' attached to any DataSet, which the caller then owns.
        ''' </summary>
        Public Function PrepareElementParametersDataTableColumns(ByVal tableName As String) As DataTable
            Dim table As New DataTable(tableName)
            'Adding columns
            For Each oParameter As Parameter In Me.Elements.Parameters
                Select Case oParameter.Name
                    Case "LevelProp"
                        table.Columns.Add("LevelProp")
                    Case "Room Number"
                        table.Columns.Add("Room Number")
                    Case "Room Name"
                        table.Columns.Add("Room Name")
                    Case "Family Name"
                        table.Columns.Add("Family Name")
                    Case "Family Type"
                        table.Columns.Add("Family Type")
                    Case "Res_Quantity"
                        table.Columns.Add("Res_Quantity", GetType(Int32))
                    Case "Res_RowNumber"
                        table.Columns.Add("Res_RowNumber", GetType(Int32))
                    Case Else
                        oParameter.AddColumn(table)
                End Select
            Next
            Return table
        End Function

        ''' <summary>
        ''' Removing the previous "Elements" table lets this run repeatedly on the same DataSet. The
        ''' "Parameters" table, by contrast, is reused if it exists, so its columns and rows build
        ''' up over repeated calls.
        ''' </summary>
        Private Sub PrepareElementsTable(ByRef dsData As DataSet, ByVal oCategory As Category, ByVal paramsToRemove As IEnumerable(Of Parameter), ByVal fileName As String)
            If dsData.Tables.Contains("Elements") Then
                dsData.Tables.Remove("Elements")
            End If

            Me.Elements = New ElementsViewer()
            Me.Elements.Parameters = New List(Of Parameter)()
            Dim oParamType As ParameterType = ParameterType.Instance

            Dim oElementsDataTable As New DataTable("Elements")
            oElementsDataTable.Columns.Add("Id", GetType(Int32))
            ' Holds the Element itself so later passes, such as AddParametersData4agregation1, can
            ' read values without a second lookup.
            oElementsDataTable.Columns.Add("ElementObject", GetType(Element))
            dsData.Tables.Add(oElementsDataTable)

            Dim oParametersDataTable As DataTable
            If Not dsData.Tables.Contains("Parameters") Then
                oParametersDataTable = New DataTable("Parameters")
                dsData.Tables.Add(oParametersDataTable)
            Else
                oParametersDataTable = dsData.Tables("Parameters")
            End If

            Dim oRow As DataRow
            'Preparing selected parameters
            For Each oRow In dsData.Tables("SelectedParameters").Rows
                ' OrElse evaluates the DBNull test first, so a missing type is treated as System
                ' and never compared to a string. System names are added once each as String
                ' columns and stored with the system flag set.
                If oRow("ParameterType") Is DBNull.Value OrElse oRow("ParameterType") = "System" Then
                    If Not oElementsDataTable.Columns.Contains(oRow("Name")) Then
                        oElementsDataTable.Columns.Add(oRow("Name"))
                        Me.Elements.Parameters.Add(New Parameter(oRow("Name"), True, ParameterType.System, "", True, "", ""))
                    End If
                Else
                    ' Typed parameters get their column from AddColumnElements, and a descriptor
                    ' is built from the row's name, type, group, read-only flag, display unit and
                    ' storage fields.
                    Utilities.AddColumnElements(oElementsDataTable, oRow)
                    Me.Elements.Parameters.Add(New Parameter(oRow("Name").ToString(), oRow("ParameterType").ToString(), False, oRow("ParameterGroup").ToString(),
                                                             CType(oRow("IsReadOnly"), Boolean),
                                                             oRow("DisplayUnitType").ToString(),
                                                            oRow("StorageType").ToString()))
                    ' Only editable instance parameters whose storage is not ElementId reach the
                    ' "Parameters" table. A DBNull StorageType counts as not ElementId. Example: a
                    ' read-only parameter or a Type parameter is skipped here, even though it
                    ' still has a column in "Elements".
                    If Not oRow("IsReadOnly") AndAlso oRow("ParameterType") = "Instance" AndAlso Not If(Not TypeOf oRow("StorageType") Is DBNull, oRow("StorageType") = "ElementId", False) Then
                        If Not TypeOf oRow("DisplayUnitType") Is DBNull Then
                            ' A display unit of "Invalid" also keeps the parameter out of the
                            ' "Parameters" table; a DBNull display unit does not.
                            If oRow("DisplayUnitType") = "Invalid" Then Continue For
                        End If
                        Utilities.AddColumnElements(oParametersDataTable, oRow)
                    End If
                End If
            Next
            'add empty row
            oParametersDataTable.Rows.Add(oParametersDataTable.NewRow())
            'Filling version parameter
            Me.Version = GetCurrentVersion()

            ' A parameter is removed only when name, group and type all match an entry in
            ' paramsToRemove, which must not be Nothing. ToList takes a snapshot of the query
            ' results before removal, so the list is not changed while the query is still
            ' enumerating it. Columns already added for removed parameters stay in the tables.
            Dim query As IEnumerable(Of Parameter) = From param As Parameter In Me.Elements.Parameters
                                                     Where paramsToRemove.Any(Function(p) p.Name = param.Name AndAlso p.ParameterGroup = param.ParameterGroup AndAlso p.ParameterType = param.ParameterType)
                                                     Select param

            For Each param As Parameter In query.ToList()
                Me.Elements.Parameters.Remove(param)
            Next

            If String.IsNullOrEmpty(fileName) Then
                fileName = oCategory.Name & ".xml"
            End If
            fileName = StringUtils.PrepareFileName(fileName)

            ' Saves the configuration after removal, so the file holds the trimmed list and the
            ' current version.
            ApplicationData.SerializeXml(Me, fileName)


        End Sub

        ''' <summary>
        ''' Adds a prefixed column for each non-system parameter marked CalculateTotal, then fills
        ''' those columns for every existing row. oDataTable must already have rows whose
        ''' "ElementObject" column holds an Element, as PrepareElementsTable and AddRow create.
        ''' </summary>
        Public Sub AddParametersData4agregation1(uiApp As UIApplication, ByRef oDataTable As DataTable)
            Dim LinkedDocuments As List(Of Document) = DocumentUtils.GetAllDocuments(uiApp.ActiveUIDocument.Document)
            Dim selectedParameters As New List(Of Parameter)
            'Add Parameter columns
            If (Me.Elements IsNot Nothing) Then
                If (Me.Elements.Parameters IsNot Nothing) Then
                    For Each oParameter As Parameter In Me.Elements.Parameters
                        If oParameter.IsSystem Then Continue For
                        If oParameter.CalculateTotal = False Then Continue For
                        oParameter.AddColumn2DataTableWithPrefix1(oDataTable)
                        selectedParameters.Add(oParameter)
                    Next
                End If
            End If

            ' With no qualifying parameters, the rows are left untouched.
            If selectedParameters.Count > 0 Then
                Dim oRow As DataRow
                Dim oElement As Element
                Dim oValue As Object

                For Each oRow In oDataTable.Rows
                    ' CType throws if a row's "ElementObject" cell is DBNull or not an Element.
                    oElement = CType(oRow("ElementObject"), Element)
                    For Each oParameter As Parameter In selectedParameters
                        ' A Nothing value leaves the cell as it was.
                        oValue = oParameter.GetValueInstanceAndType(oElement)
                        If oValue IsNot Nothing Then
                            ' The value goes to the column "Res_" plus the parameter name. If that
                            ' column is missing or the value does not fit its type, the error is
                            ' swallowed and the cell keeps its previous content.
                            Try
                                oRow("Res_" & oParameter.Name) = oValue
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                Next
            End If
        End Sub


        ''' <summary>
        ''' Drains the enumerator and adds a row for each object that is not an ElementType. When
        ''' filters holds any entry, nothing is added at all. Door and window instances in the
        ''' active document first go through the room-orientation check; every other element goes
        ''' straight to AddRow.
        ''' </summary>
        Private Sub Filldata(ByVal iter As IEnumerator, ByVal dsData As DataSet, ByVal uiApp As UIApplication, ByVal linkedDocs As List(Of Document), ByVal documentsInfo As List(Of DocumentInfo))
            While iter.MoveNext()
                If Not (TypeOf (iter.Current) Is ElementType) AndAlso Me.filters.Count = 0 Then
                    If TypeOf (iter.Current) Is FamilyInstance Then
                        Dim curFamilyInstance As FamilyInstance = DirectCast(iter.Current, FamilyInstance)
                        ' Compares the category's integer id with the built-in door and window
                        ' category values.
                        If DocumentUtils.IsActiveUIDocument(uiApp, curFamilyInstance.Document) AndAlso (curFamilyInstance.Category.Id.IntegerValue = BuiltInCategory.OST_Doors OrElse curFamilyInstance.Category.Id.IntegerValue = BuiltInCategory.OST_Windows) Then
                            ' Looks for a room at the instance's bounding-box midpoint; see
                            ' GetToRoom.
                            Dim toRoom As Autodesk.Revit.DB.Architecture.Room = GetToRoom(curFamilyInstance)
                            Try
                                Dim phase = PhaseUtils.GetPhase(curFamilyInstance)
                                ' Runs only when no room was found at the midpoint and the
                                ' instance is missing a to-room or a from-room in its phase.
                                ' Trace: ToRoom is R1 and FromRoom is Nothing, so R1 differs from
                                ' the Nothing toRoom and the instance is flipped. When both rooms
                                ' are Nothing they compare equal and nothing changes.
                                If toRoom Is Nothing Then
                                    If curFamilyInstance.ToRoom(phase) Is Nothing OrElse curFamilyInstance.FromRoom(phase) Is Nothing Then
                                        Dim oRoom As Autodesk.Revit.DB.Architecture.Room = curFamilyInstance.ToRoom(phase)
                                        If Not ElementComparer(Of Autodesk.Revit.DB.Architecture.Room).Instance.Equals(toRoom, oRoom) Then
                                            ' This changes the model, which the Revit API allows
                                            ' only inside an open transaction. Any failure,
                                            ' including that one, is swallowed by the surrounding
                                            ' Catch and the row is still added.
                                            curFamilyInstance.FlipFromToRoom()
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        AddRow(dsData.Tables("Elements"), curFamilyInstance, linkedDocs, documentsInfo)
                    Else
                        ' Collectors and the selection path both yield Element objects, so the
                        ' cast holds for those sources.
                        Dim curElement As Element = DirectCast(iter.Current, Element)
                        AddRow(dsData.Tables("Elements"), curElement, linkedDocs, documentsInfo)
                    End If
                End If
            End While
        End Sub

        ''' <summary>
        ''' Fills one row per element that passes AllowElementFilter. For each column it looks in
        ''' this order: a public ElementInfo field with the same name, found by reflection, then the
        ''' fixed names below, then instance parameters, then type parameters. A column that matches
        ''' none of these stays DBNull.
        ''' </summary>
        Private Sub AddRow(ByRef oDataTable As DataTable, ByVal oElement As Element, ByVal linkedDocs As List(Of Document), ByVal documentsInfo As List(Of DocumentInfo))
            If AllowElementFilter(oElement) Then
                Dim oRow As DataRow = oDataTable.NewRow()
                Dim oElementInfo As New ElementInfo(oElement, True, linkedDocs, documentsInfo)
                Dim oType As Type = oElementInfo.[GetType]()

                For Each oColumn As DataColumn In oDataTable.Columns
                    ' Type.GetField with no binding flags finds only public fields by exact name,
                    ' not properties. The fixed cases below are reached only when no such field
                    ' exists.
                    Dim fi As Reflection.FieldInfo = oType.GetField(oColumn.ColumnName)
                    If fi IsNot Nothing Then
                        oRow(oColumn.ColumnName) = fi.GetValue(oElementInfo)
                    Else
                        Select Case oColumn.ColumnName
                            Case "Id"
                                oRow(oColumn.ColumnName) = oElementInfo.Id
                                Continue For
                            Case "ElementObject"
                                oRow(oColumn.ColumnName) = oElementInfo.Element
                                Continue For
                            Case "Department"
                                oRow(oColumn.ColumnName) = oElementInfo.Department
                                Continue For
                            Case "Level"
                                oRow(oColumn.ColumnName) = oElementInfo.Level
                                Continue For
                            Case "Family"
                                oRow(oColumn.ColumnName) = oElementInfo.Family
                                Continue For
                            Case "Type"
                                oRow(oColumn.ColumnName) = oElementInfo.Type
                                Continue For
                            Case "Category"
                                oRow(oColumn.ColumnName) = oElementInfo.Category
                                Continue For
                            Case "RoomName"
                                oRow(oColumn.ColumnName) = oElementInfo.RoomName
                                Continue For
                            Case "RoomNumber"
                                oRow(oColumn.ColumnName) = oElementInfo.RoomNumber
                                Continue For
                            Case "ZoneName"
                                oRow(oColumn.ColumnName) = oElementInfo.ZoneName
                                Continue For
                            Case "SpaceName"
                                oRow(oColumn.ColumnName) = oElementInfo.SpaceName
                                Continue For
                            Case "SpaceNumber"
                                oRow(oColumn.ColumnName) = oElementInfo.SpaceNumber
                                Continue For
                            Case "Phase"
                                oRow(oColumn.ColumnName) = oElementInfo.Phase
                                Continue For
                        End Select

                        ' Instance parameters are checked before type parameters, so a name found
                        ' in both takes the instance value.
                        If oElementInfo.Parameters.ContainsKey(oColumn.ColumnName) Then
                            Dim p As Autodesk.Revit.DB.Parameter = DirectCast(oElementInfo.Parameters(oColumn.ColumnName), Autodesk.Revit.DB.Parameter)
                            Select Case p.StorageType
                                Case StorageType.Double
                                    ' Converts from the API's internal units with rounding,
                                    ' passing the shared dictionary along.
                                    oRow(oColumn.ColumnName) = MyUnit.CovertFromApiWithRounding(p, _parameterDisplayUnitTypeDictionary)
                                    Continue For
                                Case StorageType.[Integer]
                                    ' Integer storage is always written as the raw AsInteger
                                    ' value, so Yes/No and enumerated parameters appear as
                                    ' numbers.
                                    Dim intDefinition As InternalDefinition = TryCast(p.Definition, InternalDefinition)
                                    If intDefinition IsNot Nothing Then
                                        If intDefinition.BuiltInParameter <> Autodesk.Revit.DB.BuiltInParameter.INVALID Then
                                            oRow(oColumn.ColumnName) = p.AsInteger()
                                            Continue For
                                        Else
                                            oRow(oColumn.ColumnName) = p.AsInteger()
                                            Continue For
                                        End If
                                    End If
                                    oRow(oColumn.ColumnName) = p.AsInteger()
                                    Continue For
                                Case StorageType.String
                                    oRow(oColumn.ColumnName) = p.AsString()
                                    Continue For
                                Case StorageType.ElementId
                                    ' The id is resolved in the parameter's own document, which
                                    ' may be a linked one. For a resolved element, the family name
                                    ' from ALL_MODEL_FAMILY_NAME is preferred when it is
                                    ' non-empty; otherwise elem.Name is used. A resolved element
                                    ' with an empty Name leaves the cell unset.
                                    Dim eid As ElementId = p.AsElementId()
                                    Dim elem As Element = CollectorUtils.GetElement(p.Element.Document, eid)
                                    If elem IsNot Nothing Then
                                        If Not String.IsNullOrEmpty(elem.Name) Then
                                            Try
                                                Dim nm As String = CStr(ParameterUtils.GetParameterValue(elem, Autodesk.Revit.DB.BuiltInParameter.ALL_MODEL_FAMILY_NAME))
                                                If Not String.IsNullOrEmpty(nm) Then
                                                    oRow(oColumn.ColumnName) = nm
                                                    Continue For
                                                End If
                                            Catch ex As Exception
                                            End Try
                                            oRow(oColumn.ColumnName) = elem.Name
                                        End If
                                    Else
                                        ' An unresolved id on a material parameter that is not
                                        ' built-in shows "<By Category>"; any other unresolved id
                                        ' gives an empty string.
                                        Dim intDefinition As InternalDefinition = TryCast(p.Definition, InternalDefinition)
                                        If p.Definition.ParameterType = Autodesk.Revit.DB.ParameterType.Material Then
                                            If intDefinition Is Nothing OrElse intDefinition.BuiltInParameter = Autodesk.Revit.DB.BuiltInParameter.INVALID Then
                                                oRow(oColumn.ColumnName) = "<By Category>"
                                                Continue For
                                            End If
                                        End If
                                        oRow(oColumn.ColumnName) = String.Empty
                                    End If
                                    Continue For
                                ' Other storage types, such as None, leave the cell DBNull.
                                Case Else
                                    Continue For
                            End Select
                        ElseIf oElementInfo.TypeParameters.ContainsKey(oColumn.ColumnName) Then
                            Dim p As Autodesk.Revit.DB.Parameter = DirectCast(oElementInfo.TypeParameters(oColumn.ColumnName), Autodesk.Revit.DB.Parameter)
                            Select Case p.StorageType
                                Case StorageType.Double
                                    oRow(oColumn.ColumnName) = MyUnit.CovertFromApiWithRounding(p, _parameterDisplayUnitTypeDictionary)
                                    Continue For
                                Case StorageType.[Integer]
                                    Dim intDefinition As InternalDefinition = TryCast(p.Definition, InternalDefinition)
                                    If intDefinition IsNot Nothing Then
                                        If intDefinition.BuiltInParameter <> Autodesk.Revit.DB.BuiltInParameter.INVALID Then
                                            oRow(oColumn.ColumnName) = p.AsInteger()
                                            Continue For
                                        Else
                                            oRow(oColumn.ColumnName) = p.AsInteger()
                                            Continue For
                                        End If
                                    End If
                                    oRow(oColumn.ColumnName) = p.AsInteger()
                                    Continue For
                                Case StorageType.String
                                    oRow(oColumn.ColumnName) = p.AsString()
                                    Continue For
                                Case StorageType.ElementId
                                    Dim eid As ElementId = p.AsElementId()
                                    Dim elem As Element = CollectorUtils.GetElement(p.Element.Document, eid)
                                    If elem IsNot Nothing Then
                                        Try
                                            ' For type parameters the fallback text comes from
                                            ' SYMBOL_FAMILY_AND_TYPE_NAMES_PARAM, and elem.Name is
                                            ' written even when it is empty.
                                            Dim nm As String = ParameterUtils.GetParameterValue(elem, Autodesk.Revit.DB.BuiltInParameter.SYMBOL_FAMILY_AND_TYPE_NAMES_PARAM)
                                            If Not String.IsNullOrEmpty(nm) Then
                                                oRow(oColumn.ColumnName) = nm
                                                Continue For
                                            End If
                                        Catch ex As Exception
                                        End Try
                                        oRow(oColumn.ColumnName) = elem.Name
                                    Else
                                        Dim intDefinition As InternalDefinition = TryCast(p.Definition, InternalDefinition)
                                        If p.Definition.ParameterType = Autodesk.Revit.DB.ParameterType.Material Then
                                            If intDefinition Is Nothing OrElse intDefinition.BuiltInParameter = Autodesk.Revit.DB.BuiltInParameter.INVALID Then
                                                oRow(oColumn.ColumnName) = "<By Category>"
                                                Continue For
                                            End If
                                        End If
                                        oRow(oColumn.ColumnName) = String.Empty
                                    End If
                                    Continue For
                                Case Else
                                    Continue For
                            End Select
                        End If
                    End If
                Next
                ' A row is added only for elements accepted by the filter.
                oDataTable.Rows.Add(oRow)
            End If
        End Sub

        ''' <summary>
        ''' When SelecteElementsInfo is given, even as an empty list, only those elements are used
        ''' and collection from documents is skipped; an empty list adds no rows. Otherwise every
        ''' document from GetAllDocuments is searched for elements of the category.
        ''' </summary>
        Private Sub Filldata(ByVal uiApp As Autodesk.Revit.UI.UIApplication, ByVal oCategory As Category, ByRef dsData As DataSet, _
                             uiAppp As Autodesk.Revit.UI.UIApplication,
           Optional ByVal SelecteElementsInfo As List(Of ElementInfoCS) = Nothing)

            Dim oFilter As New ElementCategoryFilter(oCategory.Id)

            ' GetAllDocuments supplies the documents to collect from, while linkedDocs and
            ' documentsInfo are handed on to ElementInfo for each row.
            Dim LinkedDocuments As List(Of Document) = DocumentUtils.GetAllDocuments(uiApp.ActiveUIDocument.Document)
            Dim linkedDocs As List(Of Document) = DocumentUtils.GetLinkedDocuments(uiApp.ActiveUIDocument.Document)
            Dim documentsInfo As List(Of DocumentInfo) = DocumentInfo.GetLinkedDocumentsInformation(uiApp.ActiveUIDocument.Document)
            If SelecteElementsInfo IsNot Nothing Then
                ' A deferred query over the selection's Element values; it is enumerated inside
                ' Filldata. The unit dictionary is not reset on this path.
                Dim selElems = From item As ElementInfoCS In SelecteElementsInfo
                               Select item.Element
                Dim iter As IEnumerator = selElems.GetEnumerator
                Filldata(iter, dsData, uiApp, linkedDocs, documentsInfo)
                Exit Sub
            End If

            For Each doc As Document In LinkedDocuments
                Dim oFilteredElementCollector As New FilteredElementCollector(doc)
                ' Each document gets its own collector, because a FilteredElementCollector is tied
                ' to a single document.
                Dim iter As IEnumerator = oFilteredElementCollector.WherePasses(oFilter).GetEnumerator()
                ' A new dictionary per document, so no entries are shared across documents.
                _parameterDisplayUnitTypeDictionary = New Dictionary(Of DisplayUnitType, Integer)
                Filldata(iter, dsData, uiApp, linkedDocs, documentsInfo)
            Next
        End Sub

        ''' <summary>
        ''' Returns the room containing the midpoint of the bounding box of a door or window,
        ''' searched in the instance's own document. Instances of any other category, or with no
        ''' midpoint, return Nothing.
        ''' </summary>
        Public Shared Function GetToRoom(ByVal familyinstance As FamilyInstance) As Autodesk.Revit.DB.Architecture.Room

            Dim app As Autodesk.Revit.ApplicationServices.Application
            Dim findRoom As Autodesk.Revit.DB.Architecture.Room = Nothing
            Dim testPt As XYZ = Nothing

            app = familyinstance.Document.Application


            If familyinstance.Category.Id.IntegerValue = BuiltInCategory.OST_Doors Or familyinstance.Category.Id.IntegerValue = BuiltInCategory.OST_Windows Then
                testPt = BoundingBoxUtils.GetBoundingBoxMidPoint(familyinstance)
            End If
            If testPt IsNot Nothing Then
                findRoom = familyinstance.Document.GetRoomAtPoint(testPt)
            End If

            Return findRoom
        End Function

    End Class

End Namespace
