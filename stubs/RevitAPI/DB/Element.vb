' Stand-in for Autodesk.Revit.DB.Element (Revit API, not available here): an element of the
' in-memory model; its whole state lives in its ElementRecord.
Imports System.Drawing
Imports System.Globalization
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Partial Public Class Element

        Friend Record As ElementRecord
        Private _document As Document

        Protected Friend Sub New()
        End Sub

        Friend Sub Attach(document As Document, record As ElementRecord)
            _document = document
            Me.Record = record
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return _document
            End Get
        End Property

        Public ReadOnly Property Id As ElementId
            Get
                Return New ElementId(Record.Id)
            End Get
        End Property

        Public ReadOnly Property UniqueId As String
            Get
                ' Without a stored value, the stub builds one from a fixed text and the id as
                ' eight lowercase hex digits, so id 300 ends in -0000012c. The leading part is the
                ' same for every element here, whereas in Revit it varies with the editing
                ' session.
                If Not String.IsNullOrEmpty(Record.UniqueId) Then Return Record.UniqueId
                Return "5b6e0bd8-0000-4000-8000-000000000000-" & Record.Id.ToString("x8", CultureInfo.InvariantCulture)
            End Get
        End Property

        Public Overridable Property Name As String
            Get
                Return Record.Name
            End Get
            Set(value As String)
                _document.AssertModifiable()
                Record.Name = value
            End Set
        End Property

        Public ReadOnly Property Category As Category
            Get
                If Record.Category = BuiltInCategory.INVALID OrElse TypeOf Me Is Family Then Return Nothing
                Return _document.Settings.Categories.Item(Record.Category)
            End Get
        End Property

        Public ReadOnly Property LevelId As ElementId
            Get
                Return New ElementId(Record.LevelId)
            End Get
        End Property

        Public Function GetTypeId() As ElementId
            Return New ElementId(Record.TypeId)
        End Function

        Public Function ChangeTypeId(typeId As ElementId) As ElementId
            ' Any id is stored here without a check, and the element's own id is always returned.
            ' Revit throws ArgumentException for a type that is not valid for the element.
            _document.AssertModifiable()
            Record.TypeId = typeId.IntegerValue
            Return Id
        End Function

        ''' <summary>Whether the element's class takes a type: elements whose record names one.</summary>
        Public Function CanHaveTypeAssigned() As Boolean
            Return Record.TypeId <> -1
        End Function

        ''' <summary>A type fits when it is an element type of the element's category (and, for a family instance, a family symbol).</summary>
        Public Function IsValidType(typeId As ElementId) As Boolean
            If Not CanHaveTypeAssigned() Then Return False
            Dim type = TryCast(_document.GetElement(typeId), ElementType)
            If type Is Nothing OrElse type.Record.Category <> Record.Category Then Return False
            Return Not (TypeOf Me Is FamilyInstance) OrElse TypeOf type Is FamilySymbol
        End Function

        ''' <summary>The view an annotation or detail element belongs to ("OwnerViewId" property), else invalid.</summary>
        Public ReadOnly Property OwnerViewId As ElementId
            Get
                Dim text = GetProperty("OwnerViewId")
                Return New ElementId(If(text Is Nothing, -1, Integer.Parse(text, CultureInfo.InvariantCulture)))
            End Get
        End Property

        Public ReadOnly Property ViewSpecific As Boolean
            Get
                Return OwnerViewId.IntegerValue <> -1
            End Get
        End Property

        ''' <summary>Model elements of a category can be hidden; types, views and category-less elements cannot.</summary>
        Public Function CanBeHidden(view As View) As Boolean
            ' The view argument is ignored here, so the answer depends only on the element,
            ' whereas Revit judges it for the given view.
            Return Record.Category <> BuiltInCategory.INVALID AndAlso Not TypeOf Me Is ElementType AndAlso Not TypeOf Me Is View
        End Function

        Public Function IsHidden(view As View) As Boolean
            If view Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("view")
            Return view.HiddenIds().Contains(Record.Id)
        End Function

        Public ReadOnly Property Parameters As ParameterSet
            Get
                Dim result As New ParameterSet()
                For Each p In Record.Parameters
                    result.Items.Add(New Parameter(Me, p))
                Next
                Return result
            End Get
        End Property

        ''' <summary>The parameter of that name; a built-in one goes by its label, as in Revit.</summary>
        Public ReadOnly Property Parameter(name As String) As Parameter
            Get
                Return If(FindParameter(Function(p) p.Name = name), FindParameter(Function(p) String.IsNullOrEmpty(p.Name) AndAlso IsLabelled(p.BuiltIn, name)))
            End Get
        End Property

        Public ReadOnly Property Parameter(parameterId As BuiltInParameter) As Parameter
            Get
                Return If(FindParameter(Function(p) p.BuiltIn = parameterId), TypeParameter(parameterId))
            End Get
        End Property

        ''' <summary>What Revit gives every element unstored: an instance's type id (also as its family), a family instance's level, a type's name and family name.</summary>
        Private Function TypeParameter(parameterId As BuiltInParameter) As Parameter
            Dim value As String = Nothing
            Dim storage = StorageType.String
            Dim type = TryCast(Me, ElementType)
            Select Case parameterId
                Case BuiltInParameter.ELEM_TYPE_PARAM, BuiltInParameter.ELEM_FAMILY_PARAM
                    If Record.TypeId > 0 Then value = Record.TypeId.ToString(CultureInfo.InvariantCulture) : storage = StorageType.ElementId
                Case BuiltInParameter.SCHEDULE_LEVEL_PARAM
                    If TypeOf Me Is FamilyInstance AndAlso Record.LevelId > 0 Then value = Record.LevelId.ToString(CultureInfo.InvariantCulture) : storage = StorageType.ElementId
                Case BuiltInParameter.SYMBOL_NAME_PARAM
                    If type IsNot Nothing Then value = type.Name
                Case BuiltInParameter.SYMBOL_FAMILY_NAME_PARAM
                    If type IsNot Nothing Then value = type.FamilyName
            End Select
            If value Is Nothing Then Return Nothing
            Return New Parameter(Me, New ParameterRecord With {.BuiltIn = parameterId, .Storage = storage, .ReadOnly = True, .Value = value})
        End Function

        Public ReadOnly Property Parameter(guid As Guid) As Parameter
            Get
                Dim text = guid.ToString()
                Return FindParameter(Function(p) String.Equals(p.Guid, text, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Private Shared Function IsLabelled(builtIn As BuiltInParameter, name As String) As Boolean
            If builtIn = BuiltInParameter.INVALID Then Return False
            Try
                Return LabelUtils.GetLabelFor(builtIn) = name
            Catch ex As Autodesk.Revit.Exceptions.InvalidOperationException
                Return False
            End Try
        End Function

        Private Function FindParameter(match As Predicate(Of ParameterRecord)) As Parameter
            Dim found = Record.Parameters.Find(match)
            If found Is Nothing Then Return Nothing
            Return New Parameter(Me, found)
        End Function

        ' ---- state helpers of the stand-in ----

        Friend Function GetProperty(name As String) As String
            Dim p = Record.Properties.Find(Function(r) r.Name = name)
            Return If(p Is Nothing, Nothing, p.Value)
        End Function

        Friend Sub SetProperty(name As String, value As String)
            Dim p = Record.Properties.Find(Function(r) r.Name = name)
            If value Is Nothing Then
                If p IsNot Nothing Then Record.Properties.Remove(p)
            ElseIf p Is Nothing Then
                Record.Properties.Add(New PropertyRecord With {.Name = name, .Value = value})
            Else
                p.Value = value
            End If
        End Sub

        Friend Function GetEnumProperty(Of T As Structure)(name As String, defaultValue As T) As T
            Dim text = GetProperty(name)
            Return If(text Is Nothing, defaultValue, DirectCast([Enum].Parse(GetType(T), text), T))
        End Function

        Friend Function GetDoubleProperty(name As String, defaultValue As Double) As Double
            Dim text = GetProperty(name)
            If text Is Nothing Then Return defaultValue
            Return Double.Parse(text, CultureInfo.InvariantCulture)
        End Function

        Friend Sub SetDoubleProperty(name As String, value As Double)
            SetProperty(name, value.ToString("R", CultureInfo.InvariantCulture))
        End Sub

        Friend Function GetElementProperty(name As String) As Element
            Dim text = GetProperty(name)
            If text Is Nothing Then Return Nothing
            Return _document.GetElement(New ElementId(Integer.Parse(text, CultureInfo.InvariantCulture)))
        End Function
    End Class

    Partial Public Class ElementType
        Inherits Element

        ''' <summary>A copy of the type under a new name, in the same family.</summary>
        Public Function Duplicate(name As String) As ElementType
            Document.AssertModifiable()
            If String.IsNullOrEmpty(name) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The name is empty.")
            For Each e In Document.Elements.Values
                If e.GetType() Is [GetType]() AndAlso e.Name = name AndAlso DirectCast(e, ElementType).FamilyName = FamilyName Then
                    Throw New Autodesk.Revit.Exceptions.ArgumentException("The name is already in use for this type.")
                End If
            Next
            Dim copy = Record.Clone()
            copy.Id = Document.NextElementId()
            copy.Name = name
            copy.UniqueId = Nothing
            Return DirectCast(Document.AddElement(copy), ElementType)
        End Function

        ''' <summary>A preview of the requested size: the type's family and name written on a plain tile.</summary>
        Public Function GetPreviewImage(size As Size) As Bitmap
            Dim image As New Bitmap(Math.Max(1, size.Width), Math.Max(1, size.Height))
            Using g = Graphics.FromImage(image)
                g.Clear(Color.White)
                g.DrawRectangle(Pens.Gray, 0, 0, image.Width - 1, image.Height - 1)
                Using font As New Font(FontFamily.GenericSansSerif, 8)
                    g.DrawString(FamilyName & vbLf & Name, font, Brushes.Black, New RectangleF(2, 2, image.Width - 4, image.Height - 4))
                End Using
            End Using
            Return image
        End Function

        Public ReadOnly Property FamilyName As String
            Get
                Dim symbol = TryCast(Me, FamilySymbol)
                If symbol IsNot Nothing AndAlso symbol.Family IsNot Nothing Then Return symbol.Family.Name
                Return If(GetProperty("FamilyName"), "")
            End Get
        End Property
    End Class

    Partial Public Class Instance
        Inherits Element
    End Class

End Namespace
