Imports ZenneNia.Extentions.Utilities
Imports System.Resources
Imports System.Windows.Forms
Imports ZenneNia.Extentions.VB.PelreLiaSerialization

''' <summary>
''' One instance, built on first use, holds the saved settings for every form class; each save
''' writes them to the file (its own: the C# manager's file holds another value type).
''' </summary>
Friend Class FormSettingsManager
    Implements IDisposable

    Private Shared _instance As FormSettingsManager
    Private Shared ReadOnly Property Instance As FormSettingsManager
        Get
            If _instance Is Nothing Then _instance = New FormSettingsManager
            Return _instance
        End Get
    End Property

    Public Items As New SerializableDictionary(Of String, zaltezaFormData)
    Private Const FileName As String = "FormSettingsManagerVB.xml"


    Private Sub New()
        ' A missing or unreadable file is ignored, and the empty dictionary is kept.
        Try : Items = CType(ApplicationData.DeserializeXml(Items.GetType(), FileName), SerializableDictionary(Of String, zaltezaFormData))
        Catch : End Try
        If Items Is Nothing Then Items = New SerializableDictionary(Of String, zaltezaFormData)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ApplicationData.SerializeXml(Items, FileName)
    End Sub

    Public Shared Sub SaveFormData(form As Form)
        ' Entries are keyed by the full type name, so there is one entry per form class and the
        ' last save wins.
        Instance.Items(form.GetType.FullName) = New zaltezaFormData(form)
        Instance.Dispose()
    End Sub

    Public Shared Sub LoadFormData(form As Form)
        If Instance.Items.ContainsKey(form.GetType.FullName) Then
            Dim formData As zaltezaFormData = Instance.Items(form.GetType.FullName)
            formData?.SetData(form)
        End If
    End Sub
End Class
