Imports System.Collections.Generic

Namespace PelreLiaSerialization
''' <summary>
''' Result holder for the groups and parameters found on elements.
''' </summary>
Public Class ElementsViewer
	''' <summary>All Group Parameters for given elements</summary>
	Public ParameterGroups As List(Of ParameterGroup)
	''' <summary>All parameters for given elements </summary>
	Public Parameters As List(Of Parameter)
End Class
End Namespace
