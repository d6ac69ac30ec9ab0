' Adds a DataTable column named after a Revit parameter, choosing the column's .NET type from the
' parameter's storage. It takes either a live Revit parameter or a settings row. Each method does
' nothing when a column of that name already exists, so repeated calls for the same parameter are
' harmless. Columns added without a type are String columns.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Namespace PelreLiaSerialization
Friend Class utilities

    ''' <summary>
    ''' Integer parameters become Boolean for YesNo and String for Integer; any other Integer
    ''' parameter type adds no column.
    ''' </summary>
    Public Shared Sub AddColumnElements(ByRef oDataTable As DataTable, ByVal oParRevit As Autodesk.Revit.DB.Parameter)

        Dim parName As String
        parName = oParRevit.Definition.Name

        If Not oDataTable.Columns.Contains(parName) Then
            Select Case oParRevit.StorageType
                Case StorageType.String
                    oDataTable.Columns.Add(parName)
                Case StorageType.Double
                    oDataTable.Columns.Add(parName, GetType(Double))
                Case StorageType.Integer
                    If oParRevit.Definition.ParameterType = Autodesk.Revit.DB.ParameterType.YesNo Then
                        oDataTable.Columns.Add(parName, GetType(Boolean))
                    ElseIf oParRevit.Definition.ParameterType = Autodesk.Revit.DB.ParameterType.Integer Then
                        oDataTable.Columns.Add(parName)
                    End If
                Case StorageType.ElementId
                    oDataTable.Columns.Add(parName)
            End Select

        End If
    End Sub
    ''' <summary>
    ''' Same as AddColumnElements, except that ElementId parameters get no column.
    ''' </summary>
    Public Shared Sub AddColumnParameters(ByRef oDataTable As DataTable, ByVal oParRevit As Autodesk.Revit.DB.Parameter)

        Dim parName As String
        parName = oParRevit.Definition.Name

        If Not oDataTable.Columns.Contains(parName) Then
            Select Case oParRevit.StorageType
                Case StorageType.String
                    oDataTable.Columns.Add(parName)
                Case StorageType.Double
                    oDataTable.Columns.Add(parName, GetType(Double))
                Case StorageType.Integer
                    If oParRevit.Definition.ParameterType = Autodesk.Revit.DB.ParameterType.YesNo Then
                        oDataTable.Columns.Add(parName, GetType(Boolean))
                    ElseIf oParRevit.Definition.ParameterType = Autodesk.Revit.DB.ParameterType.Integer Then
                        oDataTable.Columns.Add(parName)
                    End If

            End Select

        End If
    End Sub

    ''' <summary>
    ''' Row-based form. It reads Name, StorageType and DisplayUnitType from the row, and "Invalid"
    ''' Integers also become String columns. An unknown StorageType adds nothing.
    ''' </summary>
    Public Shared Sub AddColumnElements(ByRef oDataTable As DataTable, ByVal dr As DataRow)
        If oDataTable.Columns.Contains(dr("Name")) Then
            Exit Sub
        End If
        Dim strAdd As String
        Select Case dr("StorageType").ToString
            Case "String"
                oDataTable.Columns.Add(dr("Name"))
            Case "Double"
                oDataTable.Columns.Add(dr("Name"), GetType(Double))
            Case "Integer"
                If dr("DisplayUnitType") = "YesNo" Then
                    oDataTable.Columns.Add(dr("Name"), GetType(Boolean))
                ElseIf dr("DisplayUnitType") = "Integer" Then
                    oDataTable.Columns.Add(dr("Name"))
                ElseIf dr("DisplayUnitType") = "Invalid" Then
                    oDataTable.Columns.Add(dr("Name"))
                End If
            Case "ElementId"
                oDataTable.Columns.Add(dr("Name"))

            Case Else
                strAdd = ""
        End Select


    End Sub
End Class
End Namespace
