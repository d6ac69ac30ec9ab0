' Stand-in for Autodesk.Revit.ApplicationServices.Application (Revit API, not available here).
Imports RevitStandIn

Namespace Autodesk.Revit.ApplicationServices

    Partial Public Class Application

        Friend Sub New()
        End Sub

        Public ReadOnly Property VersionNumber As String
            Get
                Return "2014"
            End Get
        End Property

        Public ReadOnly Property VersionName As String
            Get
                Return "Autodesk Revit 2014"
            End Get
        End Property

        Public ReadOnly Property VersionBuild As String
            Get
                Return "20130709_2115(x64)"
            End Get
        End Property

        Public ReadOnly Property Product As ProductType
            Get
                Return ProductType.Revit
            End Get
        End Property

        Private _sharedParametersFilename As String = ""

        Public Property SharedParametersFilename As String
            Get
                Return _sharedParametersFilename
            End Get
            Set(value As String)
                _sharedParametersFilename = If(value, "")
            End Set
        End Property

        ''' <summary>Reads the shared parameter file that SharedParametersFilename names; Nothing when there is none.</summary>
        Public Function OpenSharedParameterFile() As Autodesk.Revit.DB.DefinitionFile
            If _sharedParametersFilename = "" OrElse Not System.IO.File.Exists(_sharedParametersFilename) Then Return Nothing
            Return New Autodesk.Revit.DB.DefinitionFile(_sharedParametersFilename)
        End Function

        ''' <summary>Reads a stand-in XML model file.</summary>
        Public Function OpenDocumentFile(fileName As String) As Autodesk.Revit.DB.Document
            Return New Autodesk.Revit.DB.Document(Me, ModelRecord.Load(fileName), fileName)
        End Function
    End Class

    Public Enum ProductType
        Unknown = 0
        Revit = 1
        MEP = 2
        Architecture = 3
        [Structure] = 4
    End Enum

End Namespace

Namespace Autodesk.Revit.Creation

    ''' <summary>Stand-in for Autodesk.Revit.Creation.Application: the creators that are not geometric.</summary>
    Partial Public Class Application

        Public Function NewCategorySet() As Autodesk.Revit.DB.CategorySet
            Return New Autodesk.Revit.DB.CategorySet()
        End Function
    End Class

End Namespace
