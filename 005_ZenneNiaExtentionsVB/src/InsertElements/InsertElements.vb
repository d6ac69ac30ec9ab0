' Holds the state of an InsertElements session. Public fields are set by a caller before
' ElementParametersInsert: mode, preset category, selection and form options. The other fields are
' shared by the partial files across passes, such as the category, element, row filter and data
' set.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB

Imports System.Windows.Forms
Imports System.ComponentModel

Namespace InsertElements
Partial Public Class InsertElements
    Public SelectedElements As ElementSet
    Public Modless As Boolean
    Public LeaveSelectedComponents As Boolean
    Public SelectedElementsInfo As List(Of TelveTor.ElementExtentions.ElementInfoCS)
    Public HideRelatedElementsTab As Boolean
    Public ParameterInfoList As List(Of TelveTor.ElementExtentions.ParameterInfo)
    Public SelectedColumnsNames As List(Of String)
    Public FormFrom As ZenneNia.Extentions.Common.Controls.MODIFY2_TEST
    Public FormFromBidData As ZenneNia.Extentions.BIDGUI.Forms.FormBidData
    Public SelectedCategory As Category
    Public TabControlMainSelectedIndex As Integer
    Public CloseForm As Boolean
    Public SelectedFamilySymbolsData As Common.StorageClasses.FamilySymbolsData
    ''' <summary>
    ''' Loaded per category by PrepareElements and replaced by ChooseCategory and ConfigureGrouping.
    ''' </summary>
    Friend categoriesAndGroups As PelreLiaSerialization.zaltezaChoosedCategories
    ''' <summary>
    ''' Used by a single PrepareElements pass, then cleared.
    ''' </summary>
    Friend elementViewer As PelreLiaSerialization.zaltezaElementViewer
    Friend modifyParametersMode As FormElementsBid.WorkMode

    Friend _dsData As DataSet
    Friend _uiApp As UIApplication

    Friend _selectQualifyed As Boolean
    Friend _transactionGroupName As String
    Friend elementSet As HashSet(Of ElementInfo)
    Friend groupingFormLocation As System.Drawing.Point
    Friend groupingTreeRoot As TreeNode
    Private revitApp As UIApplication
    ''' <summary>
    ''' Set while the modeless form waits for the Idling handler to show it; cleared once shown.
    ''' </summary>
    Private CanShowForm As Boolean

    Private modifyFormModless As System.Windows.Forms.Form
    Private updaterIDGuid As Guid
    Private selectedComponentsIdList As Dictionary(Of Integer, Integer)

    Dim oCategory As Category
    Dim oElement As Element
    Private oFormData As ZenneNia.Extentions.VB.PelreLiaSerialization.zaltezaFormData

    ''' <summary>
    ''' Remembered Elements filter, reapplied through SetRowFilter after each rebuild.
    ''' </summary>
    Private rowFilter As String
    Private groupingFileName As String
    Private dtSelectedElements As DataTable

    Private bRunAgain As Boolean
    Private bForceElementParameters As Boolean

    Private _libraryLocation As String

    ''' <summary>
    ''' Given to each viewer that PrepareElements loads, as its AllowElementFilter.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()>
    Public AllowElementFilter As Predicate(Of Element)
End Class
End Namespace
