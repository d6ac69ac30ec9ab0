Imports System.Runtime.CompilerServices

Namespace PelreLiaSerialization
    ''' <summary>
    ''' Grouping field names shown in their translated caption.
    ''' </summary>
    Public Module FieldNameExtensions
        <Extension()>
        Public Function Translate(ByVal fieldName As String) As String
            Return zaltezaChoosedCategories.Translate(fieldName)
        End Function
    End Module
End Namespace
