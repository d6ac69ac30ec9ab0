' Stand-in for Autodesk.Revit.ApplicationServices.Application (Revit API, not available here).
Imports RevitStandIn

Namespace Autodesk.Revit.ApplicationServices

    Partial Public Class Application

        Friend Sub New()
        End Sub

        Public ReadOnly Property VersionName As String
            Get
                ' This stub always gives this fixed name, unlike Revit, where it names the release
                ' that is running.
                Return "Autodesk Revit 2014"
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
        Revit = 1
    End Enum

End Namespace
