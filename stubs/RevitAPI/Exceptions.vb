' Stand-in for Autodesk.Revit.Exceptions (Revit API, not available here).
Namespace Autodesk.Revit.Exceptions

    ''' <summary>
    ''' Derives straight from System.ApplicationException, as do ArgumentException and
    ''' OperationCanceledException; in Revit they derive from
    ''' Autodesk.Revit.Exceptions.ApplicationException.
    ''' </summary>
    Public Class InvalidOperationException
        Inherits System.ApplicationException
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
        Inherits System.ApplicationException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ArgumentNullException
        Inherits ArgumentException
        Public Sub New(parameterName As String)
            MyBase.New("The input argument """ & parameterName & """ of function cannot be null.")
        End Sub
    End Class

    Public Class OperationCanceledException
        Inherits System.ApplicationException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ArgumentOutOfRangeException
        Inherits ArgumentException
        Public Sub New(parameterName As String)
            MyBase.New("The input argument """ & parameterName & """ is out of range.")
        End Sub
    End Class

End Namespace
