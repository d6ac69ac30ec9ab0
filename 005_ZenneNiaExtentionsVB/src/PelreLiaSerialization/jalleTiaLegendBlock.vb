' Stores, per legend view, which elements were chosen and which were arrayed, for three sections:
' grouping, family and quantity. The whole object is kept as XML in a text parameter on the view.
' init reads that parameter, creating the shared parameter when it is absent, and SaveData writes
' it back, so changes made through the sub-blocks in between persist only after SaveData.
' DeleteArrayedElements reconciles a section's arrayed list against its selected list, and
' CheckDuplicateView tests whether the chosen family elements are absent from a view. Elements are
' tracked by UniqueId strings and resolved on each use; the lookups check for Nothing or swallow
' the error, so ids of removed elements are passed over.
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Xml
Imports Autodesk.Revit.DB
Imports View = Autodesk.Revit.DB.View
Imports Autodesk.Revit.UI
Imports Autodesk.Revit
Imports Autodesk.Revit.DB.Architecture
Imports System.ComponentModel
Imports TelveTor.ElementUtils.CollectorUtils
Namespace PelreLiaSerialization

    Public Class jalleTiaLegendBlock

        ''' <summary>
        ''' Three independent sections; only Family is consulted by CheckDuplicateView.
        ''' </summary>
        Public Grouping As jalleTiaLegendSubBlock
        Public Family As jalleTiaLegendSubBlock
        Public Quantity As jalleTiaLegendSubBlock

        ''' <summary>
        ''' Leaves all three sections Nothing, whereas New(True) builds empty lists throughout.
        ''' </summary>
        Public Sub New()
            '
        End Sub
        ''' <summary>
        ''' for setting by reflaction
        ''' </summary>
        ''' <param name="init">dummy value</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal init As Boolean)
            ' With False, the sections stay Nothing exactly as with the parameterless constructor.
            If init Then
                Me.Grouping = New jalleTiaLegendSubBlock(init)
                Me.Family = New jalleTiaLegendSubBlock(init)     'Family(fields)
                Me.Quantity = New jalleTiaLegendSubBlock(init)
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when Family has at least one selected id and none of those ids matches
        ''' a row of the view's element table; with nothing selected it returns False. Example:
        ''' Family.Selected holds two ids and the view's table contains neither, so the "Selected =
        ''' true" filter leaves zero rows and the result is True.
        ''' </summary>
        Public Function CheckDuplicateView(ByVal objView As View) As Boolean
            If Me.Family IsNot Nothing _
            AndAlso Me.Family.Selected IsNot Nothing _
            AndAlso Me.Family.Selected.Count > 0 Then
                Dim oDataTable As DataTable = MyBid.GetViewEelments(objView)
                ' The new column starts as DBNull in every row, so only rows explicitly marked
                ' below pass the later "Selected = true" filter.
                oDataTable.Columns.Add("Selected", GetType(Boolean))
                Dim oDataView As DataView = oDataTable.DefaultView
                For Each oUId As ZenneNia.Extentions.VB.PelreLiaSerialization.euid In Me.Family.Selected
                    ' The id is quoted into the filter expression; a row is marked only when
                    ' exactly one row matches it.
                    oDataView.RowFilter = "UniqueId='" & oUId.UID & "'"
                    If oDataView.Count = 1 Then oDataView.Item(0)("Selected") = True
                Next
                oDataView.RowFilter = "Selected = true"
                If oDataView.Count = 0 Then Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Arrayed ids that also appear in Selected are kept and, if hidden in the active view,
        ''' unhidden. Every other arrayed id is deleted from the document when it still resolves to
        ''' an element with a category. Example: Arrayed {A,B,C} with Selected {B} unhides B and
        ''' deletes A and C. Arrayed is emptied afterwards; Selected is unchanged and must not be
        ''' Nothing whenever Arrayed is set.
        ''' </summary>
        Public Sub DeleteArrayedElements(ByVal uiApp As UIApplication, ByVal oSubBlock As jalleTiaLegendSubBlock)
            If oSubBlock.Arrayed IsNot Nothing Then
                Dim selection = New List(Of String)()
                For Each oUId As ZenneNia.Extentions.VB.PelreLiaSerialization.euid In oSubBlock.Arrayed
                    Dim ItemCounted As Boolean = True
                    For Each oSelected As ZenneNia.Extentions.VB.PelreLiaSerialization.euid In oSubBlock.Selected
                        If oSelected.UID = oUId.UID Then
                            ItemCounted = False
                            ' Lookup or unhide failures, including an id no longer in the
                            ' document, are ignored so the remaining arrayed ids are still
                            ' processed.
                            Try
                                Dim objElement As Element = TelveTor.ElementUtils.CollectorUtils.GetElement(uiApp.ActiveUIDocument.Document, oSelected.UID)
                                If objElement.IsHidden(uiApp.ActiveUIDocument.Document.ActiveView) Then
                                    Dim oElementSet As New ElementSet
                                    oElementSet.Insert(objElement)
                                    TelveTor.ElementUtils.ViewUtils.UnHideElements(uiApp.ActiveUIDocument.Document.ActiveView, oElementSet)
                                End If
                            Catch ex As Exception
                            End Try
                            Exit For
                        End If
                    Next
                    If ItemCounted Then selection.Add(oUId.UID)
                Next
                ' Elements without a category are left in place, and a failing delete is swallowed
                ' so the loop continues.
                For Each oUId As String In selection
                    Dim objElement As Element = TelveTor.ElementUtils.CollectorUtils.GetElement(uiApp.ActiveUIDocument.Document, oUId)
                    If objElement IsNot Nothing Then
                        Try
                            If objElement.Category IsNot Nothing Then
                                TelveTor.ElementUtils.DocumentUtils.DeleteElement(uiApp.ActiveUIDocument.Document, objElement)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
                ' Cleared even for ids whose delete failed, so those elements are no longer
                ' tracked.
                oSubBlock.Arrayed.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Returns a block with empty lists unless the active view is a legend whose parameter
        ''' holds readable XML. If the parameter does not exist yet, it is created as a text shared
        ''' parameter bound to the Views category and the empty block is returned. Empty or
        ''' unreadable stored text also falls back to the empty block.
        ''' </summary>
        Public Shared Function init(ByVal uiApp As UIApplication) As jalleTiaLegendBlock

            Dim oBidLegendBlock As New jalleTiaLegendBlock(True)
            If uiApp.ActiveUIDocument.Document.ActiveView.ViewType = ViewType.Legend Then
                Dim oView As View = uiApp.ActiveUIDocument.Document.ActiveView
                Dim oParameter As Autodesk.Revit.DB.Parameter = oView.Parameter(AnalyzeQuantities.BidLegendBlock)
                If oParameter Is Nothing Then
                    'add parameter
                    Dim d As New Dictionary(Of String, ZenneNia.Extentions.Utilities.SharedParameters.Definition)
                    Dim oCategory As Category = uiApp.ActiveUIDocument.Document.Settings.Categories(BuiltInCategory.OST_Views)
                    Dim oCategorySet As CategorySet = uiApp.Application.Create.NewCategorySet()
                    oCategorySet.Insert(oCategory)
                    d(AnalyzeQuantities.BidLegendBlock) = New ZenneNia.Extentions.Utilities.SharedParameters.Definition(AnalyzeQuantities.BidLegendBlock, Autodesk.Revit.DB.ParameterType.Text, oCategorySet, False)
                    ' A SubTransaction needs an enclosing open transaction, so init must run
                    ' inside one when the parameter may be missing. If Start does not report
                    ' Started, the parameter is simply not created.
                    Dim oSubTransaction As New SubTransaction(uiApp.ActiveUIDocument.Document)
                    If oSubTransaction.Start() = TransactionStatus.Started Then
                        ZenneNia.Extentions.Utilities.SharedParameters.CreateSharedParametersNew(uiApp.ActiveUIDocument.Document, "T4R_SharedParameters.txt", "AnalyzeQuanties", d, False, True, False, False, False, False)
                        oSubTransaction.Commit()
                    End If
                Else
                    If oParameter.StorageType = StorageType.String Then
                        Dim oValue As String = oParameter.AsString
                        If oValue IsNot Nothing AndAlso oValue.Trim <> "" Then
                            Try
                                ' On success the stored block replaces the freshly initialised
                                ' one; any exception keeps the initialised one.
                                oBidLegendBlock = CType(TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(oValue, oBidLegendBlock.GetType), jalleTiaLegendBlock)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            End If
            init = oBidLegendBlock
        End Function

        ''' <summary>
        ''' Writes the whole block as XML into the view's parameter. Nothing happens when the
        ''' parameter is missing or is not text, so init should have run on a legend view first.
        ''' Setting a parameter value requires an open transaction.
        ''' </summary>
        Public Sub SaveData(ByVal oView As View)
            Dim oParameter As Autodesk.Revit.DB.Parameter = oView.Parameter(AnalyzeQuantities.BidLegendBlock)
            If oParameter IsNot Nothing Then
                If oParameter.StorageType = StorageType.String Then
                    Dim sValue As String
                    sValue = ZenneNia.Extentions.Utilities.Serializer.SerializeXml(Me)
                    oParameter.Set(sValue)
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Per section, Selected holds chosen elements and Arrayed holds elements that
    ''' DeleteArrayedElements removes unless they are also selected.
    ''' </summary>
    Public Class jalleTiaLegendSubBlock

        Public Selected As List(Of euid)
        Public Arrayed As List(Of euid)

        ''' <summary>
        ''' Leaves both lists Nothing, so the Add, Select and GetElementSet methods throw until the
        ''' lists are set; New(True) creates empty lists.
        ''' </summary>
        Public Sub New()
            '
        End Sub
        ''' <summary>
        ''' for setting by reflaction
        ''' </summary>
        ''' <param name="init">dummy value</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal init As Boolean)
            If init Then
                Me.Selected = New List(Of euid)
                Me.Arrayed = New List(Of euid)
            End If
        End Sub


        ''' <summary>
        ''' Appends each element's unique id with no duplicate check, so adding the same element
        ''' twice records it twice.
        ''' </summary>
        Public Sub AddSelected(ByVal oElementSet As ElementSet)
            For Each oElement As Element In oElementSet
                Me.Selected.Add(New euid(oElement.UniqueId))
            Next
        End Sub

        Public Sub AddArrayed(ByVal oElementSet As ElementSet)
            For Each oElement As Element In oElementSet
                Me.Arrayed.Add(New euid(oElement.UniqueId))
            Next
        End Sub

        ''' <summary>
        ''' Replaces the current UI selection with the Selected elements that still exist; missing
        ''' ids are skipped silently.
        ''' </summary>
        Public Sub SelectSelected(ByVal oDocument As UIDocument)
            oDocument.Selection.Elements.Clear()
            For Each item As euid In Me.Selected
                Dim element As Element = TelveTor.ElementUtils.CollectorUtils.GetElement(oDocument.Document, item.UID)
                If element IsNot Nothing Then oDocument.Selection.Elements.Add(element)
            Next
        End Sub

        ''' <summary>
        ''' True reads Selected, False reads Arrayed. UIDs no longer in the document are skipped.
        ''' </summary>
        Public Function GetElementSet(ByVal oDocument As Document, ByVal selected As Boolean) As ElementSet

            Dim oElementSet = New ElementSet
            If selected Then
                For Each oUId As euid In Me.Selected
                    Dim element As Element = TelveTor.ElementUtils.CollectorUtils.GetElement(oDocument, oUId.UID)
                    If element IsNot Nothing Then oElementSet.Insert(element)
                Next
            Else
                For Each oUId As euid In Me.Arrayed
                    Dim element As Element = TelveTor.ElementUtils.CollectorUtils.GetElement(oDocument, oUId.UID)
                    If element IsNot Nothing Then oElementSet.Insert(element)
                Next
            End If
            Return oElementSet
        End Function

    End Class

End Namespace
