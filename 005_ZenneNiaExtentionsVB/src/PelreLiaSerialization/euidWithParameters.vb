' Holds plain data records keyed by element unique-id strings. One record type also carries
' key/value parameters. The other types are a category code holder and a four-part version number.
' The classes have public fields and constructors only; the sole lookup is GetValue.
#Region " Using "

Imports System.Collections.Generic

#End Region

Namespace PelreLiaSerialization

    ''' <summary>
    ''' ElementUniqueId with parameters
    ''' </summary>
    ''' <remarks></remarks>
    Public Class euidWithParameters

        Public UID As String
        Public Parameters As List(Of KeyValue)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Starts with an empty parameter list so GetValue works at once. The parameterless
        ''' constructor leaves Parameters Nothing, and GetValue would then throw.
        ''' </summary>
        Public Sub New(ByVal UID As String)
            Me.UID = UID
            Me.Parameters = New List(Of KeyValue)
        End Sub

        Public Sub New(ByVal UID As String, ByVal Parameters As List(Of KeyValue))
            Me.UID = UID
            Me.Parameters = Parameters
        End Sub

        ''' <summary>
        ''' Linear search that returns the value of the first matching key, so later duplicates are
        ''' ignored. A missing key gives an empty string, which looks the same as a stored empty
        ''' value.
        ''' </summary>
        Public Function GetValue(ByVal key As String) As String
            For Each item As KeyValue In Me.Parameters
                If item.Key = key Then Return item.Value
            Next
            Return ""
        End Function

    End Class

    ''' <summary>
    ''' ElementUniqueId
    ''' </summary>
    ''' <remarks></remarks>
    Public Class euid

        Public UID As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal UID As String)
            Me.UID = UID
        End Sub

    End Class

    Public Class ParametersViewer

    End Class

    Public Class ParameterGroup
        Public Code As String
    End Class

    ''' <summary>
    '''Name and Version
    ''' </summary>
    ''' <remarks>
    '''Plugin Version and Name
    ''' </remarks>
    Public Class Version
        Public Major As Integer
        Public Minor As Integer
        Public Build As Integer
        Public Revision As Integer

        Public Sub New()
            '
        End Sub

        Public Sub New(ByVal Major As Integer, ByVal Minor As Integer, ByVal Build As Integer, ByVal Revision As Integer)
            Me.Major = Major
            Me.Minor = Minor
            Me.Build = Build
            Me.Revision = Revision
        End Sub

    End Class

End Namespace
