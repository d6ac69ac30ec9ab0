' Stand-in for Revit's schedules (Revit API, not available here): ViewSchedule.CreateSchedule, its
' ScheduleDefinition (schedulable fields, fields, sort/group fields, filters), SchedulableField,
' ScheduleField, ScheduleFieldId, ScheduleSortGroupField and ScheduleFilter. A schedule keeps its
' category ("CategoryId"), fields ("Fields": name|built-in parameter|field type per field),
' sort/group fields ("SortGroup": field indexes) and filters ("Filters": field index|value) as
' properties of its record, so transactions roll them back.
Imports System.Globalization

Namespace Autodesk.Revit.DB

    ''' <summary>
    ''' Only two field types are defined here, while Revit's ScheduleFieldType has more kinds of
    ''' field.
    ''' </summary>
    Public Enum ScheduleFieldType
        Instance = 0
        ElementType = 1
    End Enum

    ''' <summary>
    ''' Equal is the only filter type here, while Revit's ScheduleFilterType has more comparisons.
    ''' </summary>
    Public Enum ScheduleFilterType
        Equal = 2
    End Enum

    Partial Public Class ViewSchedule
        Public Shared Function CreateSchedule(document As Document, categoryId As ElementId) As ViewSchedule
            If document Is Nothing OrElse categoryId Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("document")
            Dim schedule = DirectCast(document.CreateElement("ViewSchedule", BuiltInCategory.INVALID, "Schedule"), ViewSchedule)
            schedule.SetProperty("CategoryId", categoryId.IntegerValue.ToString(CultureInfo.InvariantCulture))
            Return schedule
        End Function

        Public ReadOnly Property Definition As ScheduleDefinition
            Get
                Return New ScheduleDefinition(Me)
            End Get
        End Property
    End Class

    Public Class ScheduleFieldId
        Public ReadOnly Property IntegerValue As Integer

        Public Sub New(value As Integer)
            IntegerValue = value
        End Sub
    End Class

    Public Class SchedulableField
        Friend ReadOnly ParameterName As String

        Public Sub New(fieldType As ScheduleFieldType, parameterId As ElementId)
            Me.New(fieldType, parameterId, Nothing)
        End Sub

        Friend Sub New(fieldType As ScheduleFieldType, parameterId As ElementId, parameterName As String)
            Me.FieldType = fieldType
            Me.ParameterId = parameterId
            Me.ParameterName = parameterName
        End Sub

        Public ReadOnly Property FieldType As ScheduleFieldType
        Public ReadOnly Property ParameterId As ElementId

        Public Function GetName(document As Document) As String
            If ParameterName IsNot Nothing Then Return ParameterName
            Return LabelUtils.GetLabelFor(CType(ParameterId.IntegerValue, BuiltInParameter))
        End Function
    End Class

    Public Class ScheduleField
        Friend ReadOnly Field As SchedulableField

        Friend Sub New(index As Integer, field As SchedulableField)
            FieldId = New ScheduleFieldId(index)
            Me.Field = field
        End Sub

        Public ReadOnly Property FieldId As ScheduleFieldId

        Public ReadOnly Property ParameterId As ElementId
            Get
                Return Field.ParameterId
            End Get
        End Property

        Public Function GetName() As String
            Return Field.GetName(Nothing)
        End Function
    End Class

    Public Class ScheduleSortGroupField
        Public Sub New(fieldId As ScheduleFieldId)
            Me.FieldId = fieldId
        End Sub

        Public ReadOnly Property FieldId As ScheduleFieldId
        Public Property ShowHeader As Boolean
    End Class

    Public Class ScheduleFilter
        Public Sub New(fieldId As ScheduleFieldId, filterType As ScheduleFilterType, value As String)
            Me.FieldId = fieldId
            Me.FilterType = filterType
            Me.Value = value
        End Sub

        Public ReadOnly Property FieldId As ScheduleFieldId
        Public ReadOnly Property FilterType As ScheduleFilterType
        Friend ReadOnly Value As String

        Public Function GetStringValue() As String
            Return Value
        End Function
    End Class

    Public Class ScheduleDefinition
        Private ReadOnly _schedule As ViewSchedule

        Friend Sub New(schedule As ViewSchedule)
            _schedule = schedule
        End Sub

        Public ReadOnly Property CategoryId As ElementId
            Get
                Return New ElementId(Integer.Parse(_schedule.GetProperty("CategoryId"), CultureInfo.InvariantCulture))
            End Get
        End Property

        ''' <summary>The parameters of the category's elements (all categories' in a multi-category schedule) and of their types.</summary>
        Public Function GetSchedulableFields() As IList(Of SchedulableField)
            Dim document = _schedule.Document
            Dim category = CategoryId.IntegerValue
            Dim result As New List(Of SchedulableField)
            Dim instances = document.Elements.Values.Where(Function(e) e.Category IsNot Nothing AndAlso e.GetTypeId() IsNot Nothing AndAlso
                Not TypeOf e Is ElementType AndAlso (category = -1 OrElse e.Category.Id.IntegerValue = category)).ToList()
            Add(result, instances, ScheduleFieldType.Instance)
            Add(result, instances.Select(Function(e) document.GetElement(e.GetTypeId())).Where(Function(t) t IsNot Nothing), ScheduleFieldType.ElementType)
            ' The unstored parameters Revit schedules offer too.
            For Each builtIn In {BuiltInParameter.SCHEDULE_LEVEL_PARAM, BuiltInParameter.ELEM_FAMILY_PARAM, BuiltInParameter.ELEM_TYPE_PARAM}
                If instances.Exists(Function(e) e.Parameter(builtIn) IsNot Nothing) Then result.Add(New SchedulableField(ScheduleFieldType.Instance, New ElementId(builtIn)))
            Next
            Return result
        End Function

        Private Shared Sub Add(result As List(Of SchedulableField), elements As IEnumerable(Of Element), fieldType As ScheduleFieldType)
            For Each element In elements
                For Each parameter As Parameter In element.Parameters
                    Dim name = parameter.Definition.Name
                    If Not result.Exists(Function(f) f.ParameterName = name) Then result.Add(New SchedulableField(fieldType, parameter.Id, name))
                Next
            Next
        End Sub

        Private Function GetList(name As String) As List(Of String)
            Dim text = _schedule.GetProperty(name)
            Return If(String.IsNullOrEmpty(text), New List(Of String), text.Split(ChrW(10)).ToList())
        End Function

        Private Sub SetList(name As String, items As List(Of String))
            _schedule.Document.AssertModifiable()
            _schedule.SetProperty(name, If(items.Count = 0, Nothing, String.Join(ChrW(10), items)))
        End Sub

        Public Function AddField(field As SchedulableField) As ScheduleField
            Dim fields = GetList("Fields")
            fields.Add(field.GetName(_schedule.Document) & "|" & field.ParameterId.IntegerValue.ToString(CultureInfo.InvariantCulture) & "|" & CInt(field.FieldType).ToString(CultureInfo.InvariantCulture))
            SetList("Fields", fields)
            Return GetField(fields.Count - 1)
        End Function

        Public Function GetFieldCount() As Integer
            Return GetList("Fields").Count
        End Function

        Public Function GetField(index As Integer) As ScheduleField
            Dim parts = GetList("Fields")(index).Split("|"c)
            Return New ScheduleField(index, New SchedulableField(CType(Integer.Parse(parts(2), CultureInfo.InvariantCulture), ScheduleFieldType),
                New ElementId(Integer.Parse(parts(1), CultureInfo.InvariantCulture)), parts(0)))
        End Function

        ''' <summary>Removes every field with its sort/group fields and filters.</summary>
        Public Sub ClearFields()
            SetList("Fields", New List(Of String))
            ClearSortGroupFields()
            ClearFilters()
        End Sub

        Public Sub AddSortGroupField(field As ScheduleSortGroupField)
            Dim items = GetList("SortGroup")
            ' Only the field index is stored, so GetSortGroupField gives back a sort/group field
            ' with default settings (ShowHeader False), unlike Revit, which keeps the settings
            ' that were added.
            items.Add(field.FieldId.IntegerValue.ToString(CultureInfo.InvariantCulture))
            SetList("SortGroup", items)
        End Sub

        Public Function GetSortGroupFieldCount() As Integer
            Return GetList("SortGroup").Count
        End Function

        Public Function GetSortGroupField(index As Integer) As ScheduleSortGroupField
            Return New ScheduleSortGroupField(New ScheduleFieldId(Integer.Parse(GetList("SortGroup")(index), CultureInfo.InvariantCulture)))
        End Function

        Public Sub ClearSortGroupFields()
            SetList("SortGroup", New List(Of String))
        End Sub

        Public Sub AddFilter(filter As ScheduleFilter)
            Dim items = GetList("Filters")
            ' The filter type is not stored, so GetFilter always reports Equal, unlike Revit,
            ' which keeps each filter's type.
            items.Add(filter.FieldId.IntegerValue.ToString(CultureInfo.InvariantCulture) & "|" & filter.Value)
            SetList("Filters", items)
        End Sub

        Public Function GetFilterCount() As Integer
            Return GetList("Filters").Count
        End Function

        Public Function GetFilter(index As Integer) As ScheduleFilter
            Dim parts = GetList("Filters")(index).Split(New Char() {"|"c}, 2)
            Return New ScheduleFilter(New ScheduleFieldId(Integer.Parse(parts(0), CultureInfo.InvariantCulture)), ScheduleFilterType.Equal, parts(1))
        End Function

        Public Sub ClearFilters()
            SetList("Filters", New List(Of String))
        End Sub
    End Class

End Namespace
