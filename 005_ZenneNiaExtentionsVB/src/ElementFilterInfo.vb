' Holds element filter criteria, mostly strings plus two integer ids that start at
' Integer.MinValue, and turns them into a DataTable row filter expression. Reflection over the
' String properties drives three paths. The DataRow constructor fills properties from columns of
' the same name. GetHashCode joins their values. GetRowFilter sends each value through
' GetFieldValueForDb and FormFieldRowFilterPart to MyDataSet.GetString4RowFilter, collecting the
' parts in a private builder that it clears after reading. Clone, Equals and IsEmpty list the
' properties by hand, so a new property has to be added to each of them.
Imports System.Reflection, System.Linq

Public Class ElementFilterInfo
    Implements IEquatable(Of ElementFilterInfo)
    Implements ICloneable

    ''' <summary>
    ''' Collects filter parts during one GetRowFilter call. It stays Nothing until the first part
    ''' arrives, which is how FormFieldRowFilterPart knows whether to put " AND " in front.
    ''' </summary>
    Private _rowFilterSB As System.Text.StringBuilder
    ''' <summary>
    ''' ICloneable entry point; it returns the typed Clone result.
    ''' </summary>
    Public Function IClonable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Public Property Document() As String
    ''' <summary>
    ''' Integer.MinValue marks the id as unset, and IsEmpty tests HostCategoryId against it.
    ''' </summary>
    Public Property HostCategoryId() As Integer = Integer.MinValue
    Public Property CategoryId() As Integer = Integer.MinValue


    Public Property Phase() As String
    Public Property Level() As String
    Public Property Department() As String
    Public Property RoomName() As String
    Public Property Category() As String
    Public Property Family() As String
    Public Property Type() As String
    ' Addin SPACES
    Public Property RoomNumber() As String
    Public Property SpaceName() As String
    Public Property SpaceNumber() As String
    Public Property Functionality() As String
    Public Property HostType() As String
    Public Property HostFamily() As String

    Public Property Mark() As String

    Public Property SystemType() As String
    Public Property SystemName() As String
    Public Property LevelSection() As String
    Public Property HostID() As String


    Public Property HostMark() As String


    Public Property Id() As String
    Public Property ZoneName() As String

    Public Property BID_Keynote() As String
    Public Property BID_Phase() As String

    ''' <summary>
    ''' Copies every public property one by one. The row filter builder is not copied, so the new
    ''' object starts with no pending filter parts.
    ''' </summary>
    Public Function Clone() As ElementFilterInfo
        Dim newObj As New ElementFilterInfo
        newObj.Category = Category
        newObj.Department = Department
        newObj.Type = Type
        newObj.Level = Level
        newObj.Phase = Phase
        newObj.RoomName = RoomName
        newObj.Family = Family
        newObj.RoomNumber = RoomNumber
        newObj.SpaceName = SpaceName
        newObj.Id = Id
        newObj.ZoneName = ZoneName
        newObj.SpaceNumber = SpaceNumber
        newObj.Functionality = Functionality
        newObj.HostFamily = HostFamily
        newObj.HostType = HostType
        newObj.Document = Document
        newObj.HostCategoryId = HostCategoryId
        newObj.CategoryId = CategoryId
        newObj.Mark = Mark
        newObj.SystemType = SystemType
        newObj.SystemName = SystemName
        newObj.LevelSection = LevelSection
        newObj.HostID = HostID
        newObj.HostMark = HostMark
        newObj.BID_Keynote = BID_Keynote
        newObj.BID_Phase = BID_Phase
        Return newObj
    End Function
    ''' <summary>
    ''' True only when every string is Nothing or empty and HostCategoryId is still
    ''' Integer.MinValue. CategoryId is not consulted, so an object with only CategoryId set still
    ''' counts as empty.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        If ((Phase Is Nothing OrElse Phase = String.Empty) AndAlso
            (Level Is Nothing OrElse Level = String.Empty) AndAlso
            (Department Is Nothing OrElse Department = String.Empty) AndAlso
            (RoomName Is Nothing OrElse RoomName = String.Empty) AndAlso
            (Category Is Nothing OrElse Category = String.Empty) AndAlso
            (Type Is Nothing OrElse Type = String.Empty) AndAlso
            (Family Is Nothing OrElse Family = String.Empty) AndAlso
            (SpaceName Is Nothing OrElse SpaceName = String.Empty) AndAlso
            (RoomNumber Is Nothing OrElse RoomNumber = String.Empty) AndAlso
            (Id Is Nothing OrElse Id = String.Empty) AndAlso
            (ZoneName Is Nothing OrElse ZoneName = String.Empty) AndAlso
            (SpaceNumber Is Nothing OrElse SpaceNumber = String.Empty) AndAlso
            (Functionality Is Nothing OrElse Functionality = String.Empty) AndAlso
            (HostType Is Nothing OrElse HostType = String.Empty) AndAlso
            (HostFamily Is Nothing OrElse HostFamily = String.Empty) AndAlso
            (Document Is Nothing OrElse Document = String.Empty) AndAlso
            (Mark Is Nothing OrElse Mark = String.Empty) AndAlso
            (SystemType Is Nothing OrElse SystemType = String.Empty) AndAlso
            (SystemName Is Nothing OrElse SystemName = String.Empty) AndAlso
            (LevelSection Is Nothing OrElse LevelSection = String.Empty) AndAlso
            (HostID Is Nothing OrElse HostID = String.Empty) AndAlso
            (HostCategoryId = Integer.MinValue) AndAlso
            (HostFamily Is Nothing OrElse HostFamily = String.Empty) AndAlso
            (HostType Is Nothing OrElse HostType = String.Empty) AndAlso
            (HostMark Is Nothing OrElse HostMark = String.Empty) AndAlso
            (BID_Keynote Is Nothing OrElse BID_Keynote = String.Empty) AndAlso
            (BID_Phase Is Nothing OrElse BID_Phase = String.Empty)) Then
            Return True
        End If


        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash depends on every String property plus CategoryId. Nothing counts as
        ' String.Empty, as in Equals.
        Return (String.Join("|", From p In Me.GetType().GetProperties() Where p.PropertyType Is GetType(String) Select If(CStr(p.GetValue(Me, Nothing)), String.Empty)) & CategoryId.ToString()).GetHashCode()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As ElementFilterInfo = TryCast(obj, ElementFilterInfo)
        ' TryCast yields Nothing for any other type, so AndAlso returns False without calling the
        ' typed overload.
        Return other IsNot Nothing AndAlso Equals(other)
    End Function

    Public Overloads Function Equals(other As ElementFilterInfo) As Boolean Implements IEquatable(Of ElementFilterInfo).Equals
        ' VB's string <> treats Nothing and "" as equal, which matches the Nothing-to-empty rule
        ' in GetHashCode. Both ids take part in the comparison. The argument must not be Nothing,
        ' because its properties are read directly.
        If Phase <> other.Phase OrElse Level <> other.Level OrElse Department <> other.Department OrElse RoomName <> other.RoomName OrElse Category <> other.Category OrElse Type <> other.Type OrElse Family <> other.Family OrElse SpaceName <> other.SpaceName OrElse RoomNumber <> other.RoomNumber OrElse Id <> other.Id OrElse ZoneName <> other.ZoneName OrElse SpaceNumber <> other.SpaceNumber OrElse Functionality <> other.Functionality OrElse HostType <> other.HostType OrElse HostFamily <> other.HostFamily OrElse Document <> other.Document OrElse BID_Keynote <> other.BID_Keynote OrElse BID_Phase <> other.BID_Phase OrElse Mark <> other.Mark OrElse SystemType <> other.SystemType OrElse SystemName <> other.SystemName OrElse LevelSection <> other.LevelSection OrElse HostID <> other.HostID OrElse HostCategoryId <> other.HostCategoryId OrElse CategoryId <> other.CategoryId OrElse HostFamily <> other.HostFamily OrElse HostType <> other.HostType OrElse HostMark <> other.HostMark Then Return False

        Return True
    End Function


    <Obsolete("User overload with DataTable - to get a valid rowfilter")>
    Public Function GetRowFilter() As String
        ' Passing Nothing skips the column check, so every String property that holds a value
        ' yields a part, whether or not any table has such a column.
        Dim t As DataTable = Nothing
        Return GetRowFilter(t)
    End Function

    ''' <summary>
    ''' Walks the String properties in the order GetProperties returns them and lets
    ''' FormFieldRowFilterPart append a part for each one. Example: Level = "L1", Category =
    ''' "&lt;Empty&gt;", all others Nothing, and a table with both columns. The result is two parts
    ''' joined by " AND ", and the Category part is built from DBNull.Value.
    ''' </summary>
    Public Function GetRowFilter(ByVal tableToFilter As DataTable) As String

        Dim sb As String
        Dim props() As PropertyInfo = Me.GetType().GetProperties()
        For Each pr In props
            If pr.PropertyType Is GetType(String) Then
                ' With a table, only properties whose name matches one of its columns are used, so
                ' the filter never names a column the table lacks.
                If tableToFilter Is Nothing OrElse tableToFilter.Columns.Contains(pr.Name) Then
                    ' A Nothing value adds no part. An empty string is not Nothing, so it still
                    ' adds a part, unlike in IsEmpty where it counts as blank.
                    FormFieldRowFilterPart(CStr(pr.GetValue(Me, Nothing)), pr.Name)
                End If
            End If
        Next
        ' With no parts the builder was never created, so the result is String.Empty. Resetting
        ' the builder keeps the next call from appending to this call's parts.
        sb = If(_rowFilterSB Is Nothing, String.Empty, _rowFilterSB.ToString())
        _rowFilterSB = Nothing
        Return sb
    End Function

    Private Sub FormFieldRowFilterPart(
        ByVal fieldValue As String,
        ByVal fieldName As String)
        ' Nothing here means the field is left out of the filter.
        Dim valueFromDb = GetFieldValueForDb(fieldValue)
        If (valueFromDb IsNot Nothing) Then
            ' The first part creates the builder, and each later part is preceded by " AND ".
            If (_rowFilterSB Is Nothing) Then
                _rowFilterSB = New Text.StringBuilder()
            Else
                _rowFilterSB.Append(" AND ")
            End If
            _rowFilterSB.Append(MyDataSet.GetString4RowFilter(fieldName, valueFromDb))
        End If
    End Sub


    'STATIC METHODS
    Private Shared Function GetFieldValueForDb(ByVal fieldValue As String) As Object
        Dim fieldValueForDb As Object = Nothing
        If (fieldValue IsNot Nothing) Then
            ' The literal "<Empty>" is a marker that is turned into DBNull.Value rather than being
            ' matched as text.
            If fieldValue.Equals("<Empty>") Then
                fieldValueForDb = DBNull.Value
            Else
                fieldValueForDb = fieldValue
            End If
        End If
        Return fieldValueForDb
    End Function

    Public Sub New()
    End Sub

    Public Sub New(ByVal row As DataRow)
        ' Only the names are kept. Both this Contains and the GetProperty call below compare
        ' case-sensitively, so a column must match a property name exactly.
        Dim propsOfElementFilterInfo = From p In Me.GetType().GetProperties() Select p.Name

        For Each col As DataColumn In row.Table.Columns
            If propsOfElementFilterInfo.Contains(col.ColumnName) Then
                ' DBNull becomes String.Empty. Any other value is assigned unchanged, so the data
                ' type of a matching column must fit the property it fills.
                Me.GetType().GetProperty(col.ColumnName).SetValue(Me, If(TypeOf row(col.ColumnName) Is DBNull, String.Empty, row(col.ColumnName)), Nothing)
            End If
        Next
    End Sub
End Class
