' Stand-in for Autodesk.Revit.DB.Transaction and SubTransaction (Revit API, not available here).
' Start takes a snapshot of the model; RollBack puts it back.
Namespace Autodesk.Revit.DB

    Public Enum TransactionStatus
        Uninitialized = 0
        Started = 1
        RolledBack = 2
        Committed = 3
    End Enum

    ''' <summary>What the transaction kinds share.</summary>
    Public MustInherit Class TransactionBase
        Implements IDisposable

        Friend ReadOnly Document As Document
        Private _status As TransactionStatus = TransactionStatus.Uninitialized

        Friend Sub New(document As Document)
            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            Me.Document = document
        End Sub

        Public Function GetStatus() As TransactionStatus
            Return _status
        End Function

        Public Function HasStarted() As Boolean
            Return _status = TransactionStatus.Started
        End Function

        Public Function HasEnded() As Boolean
            Return _status = TransactionStatus.Committed OrElse _status = TransactionStatus.RolledBack
        End Function

        Friend Function StartCore() As TransactionStatus
            If _status = TransactionStatus.Started Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has already been started.")
            Document.PushSnapshot()
            Document.OpenTransactions += 1
            _status = TransactionStatus.Started
            Return _status
        End Function

        Friend Function EndCore(commit As Boolean) As TransactionStatus
            If _status <> TransactionStatus.Started Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has not been started.")
            Document.OpenTransactions -= 1
            If commit Then
                Document.DropSnapshot()
                _status = TransactionStatus.Committed
            Else
                Document.RestoreSnapshot()
                _status = TransactionStatus.RolledBack
            End If
            Return _status
        End Function

        Public Function RollBack() As TransactionStatus
            Return EndCore(False)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _status = TransactionStatus.Started Then EndCore(False)
        End Sub
    End Class

    Partial Public Class Transaction
        Inherits TransactionBase

        Public Sub New(document As Document)
            MyBase.New(document)
        End Sub

        ''' <summary>
        ''' The name is ignored in this stub. Revit keeps it as the transaction's name.
        ''' </summary>
        Public Sub New(document As Document, name As String)
            MyBase.New(document)
        End Sub

        ''' <summary>
        ''' Here Start runs whether or not the transaction has a name, and even while another
        ''' transaction is open in the document. Revit throws in both cases, because a transaction
        ''' needs a name and transactions cannot nest (SubTransaction is for that).
        ''' </summary>
        Public Function Start() As TransactionStatus
            Return StartCore()
        End Function

        ''' <summary>
        ''' The name is ignored here. In Revit, Start(transactionName) sets the transaction's name.
        ''' </summary>
        Public Function Start(transactionName As String) As TransactionStatus
            Return StartCore()
        End Function

        ''' <summary>Commits; a failures preprocessor set in the options sees the failures first and may roll back.</summary>
        Public Function Commit() As TransactionStatus
            Dim preprocessor = _failureOptions.Preprocessor
            If preprocessor IsNot Nothing AndAlso GetStatus() = TransactionStatus.Started Then
                If preprocessor.PreprocessFailures(New FailuresAccessor()) = FailureProcessingResult.ProceedWithRollBack Then Return EndCore(False)
            End If
            If GetStatus() = TransactionStatus.Started Then Document.RunUpdaters()
            Return EndCore(True)
        End Function

        Private _failureOptions As New FailureHandlingOptions()

        Public Function GetFailureHandlingOptions() As FailureHandlingOptions
            Return _failureOptions
        End Function

        Public Sub SetFailureHandlingOptions(options As FailureHandlingOptions)
            If options Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("options")
            _failureOptions = options
        End Sub
    End Class

    Public Enum FailureProcessingResult
        [Continue] = 0
        ProceedWithRollBack = 3
    End Enum

    Public Enum FailureSeverity
        Warning = 1
    End Enum

    Public Interface IFailuresPreprocessor
        Function PreprocessFailures(failuresAccessor As FailuresAccessor) As FailureProcessingResult
    End Interface

    Public Class FailureHandlingOptions
        Friend Preprocessor As IFailuresPreprocessor

        Friend Sub New()
        End Sub

        Public Function SetFailuresPreprocessor(preprocessor As IFailuresPreprocessor) As FailureHandlingOptions
            Me.Preprocessor = preprocessor
            Return Me
        End Function

        ''' <summary>
        ''' The flag is ignored in this stub. In Revit it decides whether failures are cleared after
        ''' the transaction rolls back.
        ''' </summary>
        Public Function SetClearAfterRollback(clearAfterRollback As Boolean) As FailureHandlingOptions
            Return Me
        End Function
    End Class

    ''' <summary>The failures of a transaction being committed; the stand-in's model posts none.</summary>
    Public Class FailuresAccessor
        Private ReadOnly _messages As New List(Of FailureMessageAccessor)

        Friend Sub New()
        End Sub

        Public Function GetFailureMessages() As IList(Of FailureMessageAccessor)
            Return New List(Of FailureMessageAccessor)(_messages)
        End Function

        Public Sub DeleteWarning(failure As FailureMessageAccessor)
            If failure.GetSeverity() <> FailureSeverity.Warning Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The failure is not a warning.")
            _messages.Remove(failure)
        End Sub
    End Class

    Public Class FailureMessageAccessor
        Private ReadOnly _severity As FailureSeverity

        Friend Sub New(severity As FailureSeverity)
            _severity = severity
        End Sub

        Public Function GetSeverity() As FailureSeverity
            Return _severity
        End Function
    End Class

    Partial Public Class SubTransaction
        Inherits TransactionBase

        Public Sub New(document As Document)
            MyBase.New(document)
        End Sub

        Public Function Start() As TransactionStatus
            If Not Document.IsModifiable Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("A sub-transaction can only be started inside a transaction.")
            Return StartCore()
        End Function

        Public Function Commit() As TransactionStatus
            Return EndCore(True)
        End Function
    End Class

End Namespace
