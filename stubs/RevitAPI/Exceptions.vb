' Stand-in for Autodesk.Revit.Exceptions (Revit API, not available here).
Namespace Autodesk.Revit.Exceptions

    Public Class ApplicationException
        Inherits System.ApplicationException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class InvalidOperationException
        Inherits ApplicationException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ModificationOutsideTransactionException
        Inherits InvalidOperationException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ArgumentException
        Inherits ApplicationException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
