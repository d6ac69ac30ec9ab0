' Stand-in for Autodesk.Revit.DB.RevitLinkInstance (Revit API, not available here): a link instance
' names another stand-in model file in its "Path" property (relative to the host model's folder, or
' absolute). The application opens each linked file once and hands out that same document.
Imports System.IO

Namespace Autodesk.Revit.DB

    Partial Public Class RevitLinkInstance
        Inherits Instance

        ''' <summary>The linked model, or Nothing when its file is not there (an unloaded link).</summary>
        Public Function GetLinkDocument() As Document
            Dim linkPath = GetProperty("Path")
            If String.IsNullOrEmpty(linkPath) Then Return Nothing
            If Not Path.IsPathRooted(linkPath) AndAlso Document.PathName <> "" Then
                linkPath = Path.Combine(Path.GetDirectoryName(Document.PathName), linkPath)
            End If
            linkPath = Path.GetFullPath(linkPath)
            If Not File.Exists(linkPath) Then Return Nothing
            If Document.Application Is Nothing Then Return New ApplicationServices.Application().OpenDocumentFile(linkPath)
            Return Document.Application.LinkDocument(linkPath)
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.ApplicationServices

    Partial Public Class Application
        Private ReadOnly _linkDocuments As New Dictionary(Of String, Autodesk.Revit.DB.Document)(StringComparer.OrdinalIgnoreCase)

        Friend Function LinkDocument(fullPath As String) As Autodesk.Revit.DB.Document
            Dim document As Autodesk.Revit.DB.Document = Nothing
            If Not _linkDocuments.TryGetValue(fullPath, document) Then
                document = OpenDocumentFile(fullPath)
                _linkDocuments(fullPath) = document
            End If
            Return document
        End Function
    End Class

End Namespace
