' Stand-in for family loading in Autodesk.Revit.DB (Document.LoadFamily, IFamilyLoadOptions,
' FamilySource; Revit API, not available here). A family file is a stand-in model file that holds
' one Family and its FamilySymbols; the family takes the file's name, as in Revit.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Public Enum FamilySource
        Family = 0
    End Enum

    Public Interface IFamilyLoadOptions
        Function OnFamilyFound(familyInUse As Boolean, <Out> ByRef overwriteParameterValues As Boolean) As Boolean
        Function OnSharedFamilyFound(sharedFamily As Family, familyInUse As Boolean, <Out> ByRef source As FamilySource, <Out> ByRef overwriteParameterValues As Boolean) As Boolean
    End Interface

    Partial Public Class Document

        ''' <summary>Adds the file's family and types; a family of that name already here is reloaded only when
        ''' the options say so (its types' parameter values are replaced only when they ask for it).</summary>
        Public Function LoadFamily(filename As String, familyLoadOptions As IFamilyLoadOptions, <Out> ByRef family As Family) As Boolean
            AssertModifiable()
            family = Nothing
            If Not File.Exists(filename) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The file does not exist: " & filename)
            Dim source = ModelRecord.Load(filename)
            Dim familyRecord = source.Elements.Find(Function(r) r.Class = "Family")
            If familyRecord Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The file holds no family: " & filename)
            Dim name = Path.GetFileNameWithoutExtension(filename)
            Dim symbols = source.Elements.FindAll(Function(r) r.Class = "FamilySymbol")

            Dim existing As Family = Nothing
            For Each e In Elements.Values
                If TypeOf e Is Family AndAlso e.Name = name Then existing = DirectCast(e, Family)
            Next
            If existing IsNot Nothing Then
                Dim overwrite As Boolean
                ' This stub never calls OnSharedFamilyFound; only OnFamilyFound decides whether a
                ' family already in the document is reloaded. Revit also consults
                ' OnSharedFamilyFound for shared nested families.
                If familyLoadOptions Is Nothing OrElse Not familyLoadOptions.OnFamilyFound(IsInUse(existing), overwrite) Then Return False
                For Each symbol In symbols
                    Dim found As Element = Nothing
                    For Each id In existing.GetFamilySymbolIds()
                        If GetElement(id).Name = symbol.Name Then found = GetElement(id)
                    Next
                    If found Is Nothing Then
                        AddLoaded(symbol, existing.Record.Id)
                    ElseIf overwrite Then
                        found.Record.Parameters = symbol.Parameters
                    End If
                Next
                existing.Record.FamilyParameters = familyRecord.FamilyParameters
                family = existing
                Return True
            End If

            familyRecord.Name = name
            familyRecord.Id = NextElementId()
            familyRecord.UniqueId = Nothing
            family = DirectCast(AddElement(familyRecord), Family)
            For Each symbol In symbols
                AddLoaded(symbol, familyRecord.Id)
            Next
            Return True
        End Function

        Private Sub AddLoaded(symbol As ElementRecord, familyId As Integer)
            symbol.Id = NextElementId()
            symbol.UniqueId = Nothing
            symbol.Properties.RemoveAll(Function(p) p.Name = "FamilyId")
            symbol.Properties.Add(New PropertyRecord With {.Name = "FamilyId", .Value = familyId.ToString(CultureInfo.InvariantCulture)})
            AddElement(symbol)
        End Sub

        Private Function IsInUse(family As Family) As Boolean
            Dim symbolIds = family.GetFamilySymbolIds()
            For Each e In Elements.Values
                If symbolIds.Contains(e.GetTypeId()) Then Return True
            Next
            Return False
        End Function
    End Class

End Namespace
