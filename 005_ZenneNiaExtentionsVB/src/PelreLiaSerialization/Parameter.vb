' Describes one report column that may be a Revit instance parameter, a type parameter or a system
' value, and uses it to read values from elements and to add matching typed columns to a
' DataTable. A definition comes from one of four sources: a settings DataRow, explicit values with
' an enum kind, explicit values with a text kind, or a live Revit parameter. The column methods
' choose the .NET column type from StorageType and DisplayUnitType, and the value methods read the
' parameter from the element or its type element.
Imports Autodesk.Revit.DB
Imports TelveTor.ElementUtils
Imports ZenneNia.UnitUtilities

Namespace PelreLiaSerialization

Public Class Parameter
    Public Name As String
    Public IsSystem As Boolean
    Public ParameterType As ParameterType
    Public ParameterGroup As String
    Public IsReadOnly As Boolean
    Public DisplayUnitType As String
    Public StorageType As String
    Public CalculateTotal As Boolean
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Reads a settings row. A "System" ParameterType takes its Name from the ParameterGroup column
    ''' and is marked read-only. Otherwise a non-string ParameterType cell, such as DBNull, or an
    ''' unknown text becomes System. Because the catch is empty, any failing cell read ends
    ''' construction early: fields already set keep their values and the rest stay at their
    ''' defaults.
    ''' </summary>
    Public Sub New(ByVal dr As DataRow)
        Try
            If TypeOf dr("ParameterType") Is String AndAlso dr("ParameterType") = "System" Then
                Name = dr("ParameterGroup")
                IsSystem = True
                IsReadOnly = True
                Me.ParameterType = ParameterType.System
                ' CalculateTotal is read only when the table has a Total column and the cell is
                ' not DBNull; otherwise it stays False.
                If dr.Table.Columns.Contains("Total") Then
                    If TypeOf (dr("Total")) Is System.DBNull Then

                    Else
                        CalculateTotal = dr("Total")
                    End If
                End If
            Else
                Me.Name = dr("Name")
                IsSystem = False
                If TypeOf dr("ParameterType") Is String Then
                    Select Case dr("ParameterType")
                        Case "Type"
                            Me.ParameterType = ParameterType.Type
                        Case "Instance"
                            Me.ParameterType = ParameterType.Instance
                        Case Else
                            Me.ParameterType = ParameterType.System
                    End Select
                Else
                    Me.ParameterType = ParameterType.System
                End If
                Me.ParameterGroup = dr("ParameterGroup")
                IsReadOnly = dr("IsReadOnly")
                ' A DBNull DisplayUnitType leaves the field Nothing, so the Integer branches of
                ' the column methods add no column for it.
                If TypeOf (dr("DisplayUnitType")) Is System.DBNull Then
                Else
                    Me.DisplayUnitType = dr("DisplayUnitType")
                End If

                Me.StorageType = dr("StorageType")
                If dr.Table.Columns.Contains("Total") Then
                    If TypeOf (dr("Total")) Is System.DBNull Then

                    Else
                        CalculateTotal = dr("Total")
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
    Public Sub New(ByVal Name As String, Optional ByVal IsSystem As Boolean = False, Optional ByVal ParameterType As ParameterType = ParameterType.Instance, Optional ByVal ParameterGroup As String = "", Optional ByVal IsReadOnly As Boolean = True, Optional ByVal DisplayUnitType As String = "", Optional ByVal StorageType As String = "")
        Me.Name = Name
        Me.IsSystem = IsSystem
        Me.ParameterType = ParameterType
        Me.ParameterGroup = ParameterGroup
        Me.IsReadOnly = IsReadOnly
        Me.DisplayUnitType = DisplayUnitType
        Me.StorageType = StorageType

    End Sub
    ''' <summary>
    ''' Unlike the DataRow constructor, every text other than "Instance" maps to Type here, so
    ''' "System" becomes Type.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal ParameterType As String, ByVal IsSystem As Boolean, ByVal ParameterGroup As String, ByVal IsReadOnly As Boolean, ByVal DisplayUnitType As String, ByVal StorageType As String)
        Me.Name = Name
        Me.IsSystem = IsSystem
        If ParameterType = "Instance" Then
            Me.ParameterType = PelreLiaSerialization.ParameterType.Instance
        Else
            Me.ParameterType = PelreLiaSerialization.ParameterType.Type
        End If
        Me.ParameterGroup = ParameterGroup
        Me.IsReadOnly = IsReadOnly
        Me.DisplayUnitType = DisplayUnitType
        Me.StorageType = StorageType

    End Sub
    ''' <summary>
    ''' When Definition is Nothing, every field keeps its default. DisplayUnitType is never set from
    ''' the Revit parameter.
    ''' </summary>
    Public Sub New(ByVal param As Autodesk.Revit.DB.Parameter, ByVal type As ParameterType)
        If Not param.Definition Is Nothing Then
            Name = param.Definition.Name
            IsSystem = False
            Me.ParameterType = type
            Me.ParameterGroup = param.Definition.ParameterGroup.ToString
            IsReadOnly = param.IsReadOnly

            Me.StorageType = param.StorageType.ToString
        End If
    End Sub
    Private LastElement As Element
    ''' <summary>
    ''' Returns Nothing when the parameter is missing, when the kind is System, or when an ElementId
    ''' points to no element. Doubles pass through MyUnit.CovertFromAPI with the parameter's own
    ''' display unit, integers come back raw, and element ids resolve to the referenced element's
    ''' name.
    ''' </summary>
    Public Function GetDisplayValue(ByVal oElement As Element) As Object
        Dim oPar As Autodesk.Revit.DB.Parameter = Nothing
        Select Case Me.ParameterType
            Case ParameterType.Instance
                oPar = oElement.Parameter(Name)
            Case ParameterType.Type
                ' Type parameters live on the element's type, which is fetched through its type
                ' id.
                Dim oElementType = CollectorUtils.GetElement(oElement.Document, oElement.GetTypeId)
                If Not oElementType Is Nothing Then
                    oPar = oElementType.Parameter(Name)
                End If
        End Select
        If Not oPar Is Nothing Then
            Select Case oPar.StorageType
                Case Autodesk.Revit.DB.StorageType.Double
                    Return MyUnit.CovertFromAPI(oPar.DisplayUnitType, oPar.AsDouble)
                Case Autodesk.Revit.DB.StorageType.String
                    Return oPar.AsString
                Case Autodesk.Revit.DB.StorageType.Integer
                    Return oPar.AsInteger
                Case Autodesk.Revit.DB.StorageType.ElementId
                    Dim oel = CollectorUtils.GetElement(oElement.Document, oPar.AsElementId.IntegerValue)
                    If Not oel Is Nothing Then
                        Return oel.Name
                    End If
            End Select
        End If
    End Function
    ''' <summary>
    ''' Ignores ParameterType: it tries the instance first and falls back to the type element only
    ''' when the instance has no parameter of that name. Doubles are returned in raw API units with
    ''' no unit conversion, unlike GetDisplayValue.
    ''' </summary>
    Public Function GetValueInstanceAndType(ByVal oElement As Element) As Object
        Dim oPar As Autodesk.Revit.DB.Parameter = Nothing

        oPar = oElement.Parameter(Name)
        If oPar Is Nothing Then
            Dim oElementType = ElementInfoUtils.GetObjectTypeAsElement(oElement, Nothing)
            If Not oElementType Is Nothing Then
                oPar = oElementType.Parameter(Name)
            End If
        End If
        If Not oPar Is Nothing Then
            Select Case oPar.StorageType
                Case Autodesk.Revit.DB.StorageType.Double
                    Return oPar.AsDouble
                Case Autodesk.Revit.DB.StorageType.String
                    Return oPar.AsString
                Case Autodesk.Revit.DB.StorageType.Integer
                    Return oPar.AsInteger
                Case Autodesk.Revit.DB.StorageType.ElementId
                    Dim oel = CollectorUtils.GetElement(oElement.Document, oPar.AsElementId.IntegerValue)
                    If Not oel Is Nothing Then
                        Return oel.Name
                    End If

            End Select
        End If
    End Function

    ''' <summary>
    ''' Instance parameters get a "Res_" + Name column typed by StorageType; for example, Name
    ''' "Area" with "Double" gives a Double column "Res_Area". Any other kind gets a Double column
    ''' only when CalculateTotal is set. DataColumnCollection.Add throws on a duplicate name, so
    ''' each name may be added once per table.
    ''' </summary>
    Public Sub AddColumn2DataTableWithPrefix1(ByRef oDataTable As DataTable)
        If Me.ParameterType = ParameterType.Instance Then
            Select Case Me.StorageType
                Case "String"
                    oDataTable.Columns.Add("Res_" & Me.Name)
                Case "Double"
                    oDataTable.Columns.Add("Res_" & Me.Name, GetType(Double))
                Case "Integer"
                    ' An Integer storage with any DisplayUnitType other than these three adds no
                    ' column.
                    If DisplayUnitType = "YesNo" Then
                        oDataTable.Columns.Add("Res_" & Me.Name, GetType(Boolean))
                    ElseIf DisplayUnitType = "Integer" Then
                        oDataTable.Columns.Add("Res_" & Me.Name, GetType(Integer))
                    ElseIf DisplayUnitType = "Invalid" Then
                        oDataTable.Columns.Add("Res_" & Me.Name, GetType(Integer))
                    End If
                Case "ElementId"
                    oDataTable.Columns.Add("Res_" & Me.Name)
            End Select
        Else
            If CalculateTotal Then
                oDataTable.Columns.Add("Res_" & Me.Name, GetType(Double))

            End If
        End If
    End Sub
    ''' <summary>
    ''' Same typing rules as the prefixed version, but for every ParameterType and under the bare
    ''' Name.
    ''' </summary>
    Public Sub AddColumn(ByRef oDataTable As DataTable)

        Select Case Me.StorageType
            Case "String"
                oDataTable.Columns.Add(Me.Name)
            Case "Double"
                oDataTable.Columns.Add(Me.Name, GetType(Double))
            Case "Integer"
                If DisplayUnitType = "YesNo" Then
                    oDataTable.Columns.Add(Me.Name, GetType(Boolean))
                ElseIf DisplayUnitType = "Integer" Then
                    oDataTable.Columns.Add(Me.Name, GetType(Integer))
                ElseIf DisplayUnitType = "Invalid" Then
                    oDataTable.Columns.Add(Me.Name, GetType(Integer))
                End If
            Case "ElementId"
                oDataTable.Columns.Add(Me.Name)
        End Select


    End Sub

    ''' <summary>
    ''' Reads display values. System entries handle only "Family Name" and "Family Type", in any
    ''' letter case, through built-in parameters of the type element. Non-system Instance entries
    ''' return Nothing.
    ''' </summary>
    Public Function GetDisplayValue1(ByVal oElement As Element) As Object

        Dim oElementType As Element = ElementInfoUtils.GetObjectTypeAsElement(oElement, Nothing)

        Dim oPar As Autodesk.Revit.DB.Parameter

        Dim sValue As String
        If Me.IsSystem Then
            ' ToUpper makes the match case-insensitive, so "family name" and "Family Name" both
            ' hit the first case.
            Select Case Me.Name.ToUpper
                Case "FAMILY NAME"

                    If oElement Is Nothing Then
                        Exit Function
                    Else
                        If Not oElementType Is Nothing Then
                            oPar = oElementType.Parameter(BuiltInParameter.SYMBOL_FAMILY_NAME_PARAM)
                            If Not oPar Is Nothing Then
                                If oPar.StorageType = Autodesk.Revit.DB.StorageType.String Then
                                    Return oPar.AsString
                                End If
                            End If
                        End If
                    End If
                Case "FAMILY TYPE"
                    If oElement Is Nothing Then
                        Exit Function
                    Else
                        If Not oElementType Is Nothing Then
                            oPar = oElementType.Parameter(BuiltInParameter.SYMBOL_NAME_PARAM)
                            If Not oPar Is Nothing Then
                                If oPar.StorageType = Autodesk.Revit.DB.StorageType.String Then
                                    Return oPar.AsString
                                End If
                            End If
                        End If
                    End If
            End Select
        Else


            Select Case Me.ParameterType
                Case ParameterType.Instance

                Case ParameterType.Type

                    If oElement Is Nothing Then
                        Exit Function
                    Else
                        If Not oElementType Is Nothing Then
                            oPar = oElementType.Parameter(Me.Name)
                            If Not oPar Is Nothing Then
                                Select Case oPar.StorageType
                                    Case Autodesk.Revit.DB.StorageType.Double
                                        ' Converted doubles are rounded to 3 decimals; for
                                        ' example, 12.34567 becomes 12.346, and exact midpoints
                                        ' round to even by Math.Round's default.
                                        Return Math.Round(MyUnit.CovertFromAPI(oPar.DisplayUnitType, oPar.AsDouble), 3)
                                    Case Autodesk.Revit.DB.StorageType.String
                                        Return oPar.AsString
                                    Case Autodesk.Revit.DB.StorageType.Integer
                                        Return oPar.AsInteger
                                    Case Autodesk.Revit.DB.StorageType.ElementId
                                        Dim oel = CollectorUtils.GetElement(oElement.Document, oPar.AsElementId.IntegerValue)
                                        If Not oel Is Nothing Then
                                            Return oel.Name
                                        Else
                                            sValue = ""
                                        End If
                                End Select
                            End If
                        End If
                    End If
            End Select

        End If

    End Function

End Class

End Namespace
