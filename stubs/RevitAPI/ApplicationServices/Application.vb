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

        ''' <summary>Reads a stand-in XML model file.</summary>
        Public Function OpenDocumentFile(fileName As String) As Autodesk.Revit.DB.Document
            Return New Autodesk.Revit.DB.Document(Me, ModelRecord.Load(fileName), fileName)
        End Function
    End Class

End Namespace
