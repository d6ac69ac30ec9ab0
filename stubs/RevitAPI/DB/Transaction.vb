' Stand-in for Autodesk.Revit.DB.Transaction, SubTransaction and TransactionGroup (Revit API, not
' available here). Start takes a snapshot of the model; RollBack puts it back.
Namespace Autodesk.Revit.DB

    Public Enum TransactionStatus
        Uninitialized = 0
        Started = 1
        RolledBack = 2
        Committed = 3
        Pending = 4
        [Error] = 5
        Proceed = 6
    End Enum

    ''' <summary>What the three transaction kinds share.</summary>
    Public MustInherit Class TransactionBase
        Implements IDisposable

        Private ReadOnly _document As Document
        Private _status As TransactionStatus = TransactionStatus.Uninitialized
        Private _name As String
        Private ReadOnly _makesModifiable As Boolean

        Protected Sub New(document As Document, name As String, makesModifiable As Boolean)
            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            _document = document
            _name = name
            _makesModifiable = makesModifiable
        End Sub

        Protected Function DocumentOf() As Document
            Return _document
        End Function

        Public Function GetName() As String
            Return _name
        End Function

        Public Function GetStatus() As TransactionStatus
            Return _status
        End Function

        Public Function HasStarted() As Boolean
            Return _status = TransactionStatus.Started
        End Function

        Public Function HasEnded() As Boolean
            Return _status = TransactionStatus.Committed OrElse _status = TransactionStatus.RolledBack
        End Function

        Protected Function StartCore(name As String) As TransactionStatus
            If _status = TransactionStatus.Started Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has already been started.")
            If name IsNot Nothing Then _name = name
            _document.PushSnapshot()
            If _makesModifiable Then _document.OpenTransactions += 1
            _status = TransactionStatus.Started
            Return _status
        End Function

        Protected Function EndCore(commit As Boolean) As TransactionStatus
            If _status <> TransactionStatus.Started Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has not been started.")
            If _makesModifiable Then _document.OpenTransactions -= 1
            If commit Then
                _document.DropSnapshot()
                _status = TransactionStatus.Committed
            Else
                _document.RestoreSnapshot()
                _status = TransactionStatus.RolledBack
            End If
            Return _status
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _status = TransactionStatus.Started Then EndCore(False)
        End Sub
    End Class

    Partial Public Class Transaction
        Inherits TransactionBase

        Public Sub New(document As Document)
            MyBase.New(document, "", True)
        End Sub

        Public Sub New(document As Document, name As String)
            MyBase.New(document, name, True)
        End Sub

        Public Function Start() As TransactionStatus
            Return StartCore(Nothing)
        End Function

        Public Function Start(transactionName As String) As TransactionStatus
            Return StartCore(transactionName)
        End Function

        ''' <summary>Commits; a failures preprocessor set in the options sees the failures first and may roll back.</summary>
        Public Function Commit() As TransactionStatus
            Dim preprocessor = _failureOptions.Preprocessor
            If preprocessor IsNot Nothing AndAlso GetStatus() = TransactionStatus.Started Then
                Dim accessor As New FailuresAccessor(DocumentOf())
                If preprocessor.PreprocessFailures(accessor) = FailureProcessingResult.ProceedWithRollBack Then Return EndCore(False)
            End If
            Return EndCore(True)
        End Function

        Public Function RollBack() As TransactionStatus
            Return EndCore(False)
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
        ProceedWithCommit = 1
        WaitForUserInput = 2
        ProceedWithRollBack = 3
    End Enum

    Public Enum FailureSeverity
        None = 0
        Warning = 1
        [Error] = 2
        DocumentCorruption = 3
    End Enum

    Public Interface IFailuresPreprocessor
        Function PreprocessFailures(failuresAccessor As FailuresAccessor) As FailureProcessingResult
    End Interface

    Public Class FailureHandlingOptions
        Friend Preprocessor As IFailuresPreprocessor
        Friend ClearAfterRollback As Boolean

        Friend Sub New()
        End Sub

        Public Function SetFailuresPreprocessor(preprocessor As IFailuresPreprocessor) As FailureHandlingOptions
            Me.Preprocessor = preprocessor
            Return Me
        End Function

        Public Function SetClearAfterRollback(clearAfterRollback As Boolean) As FailureHandlingOptions
            Me.ClearAfterRollback = clearAfterRollback
            Return Me
        End Function
    End Class

    ''' <summary>The failures of a transaction being committed; the stand-in's model posts none.</summary>
    Public Class FailuresAccessor
        Private ReadOnly _document As Document
        Private ReadOnly _messages As New List(Of FailureMessageAccessor)

        Friend Sub New(document As Document)
            _document = document
        End Sub

        Public Function GetDocument() As Document
            Return _document
        End Function

        Public Function GetFailureMessages() As IList(Of FailureMessageAccessor)
            Return New List(Of FailureMessageAccessor)(_messages)
        End Function

        Public Function GetSeverity() As FailureSeverity
            Dim worst = FailureSeverity.None
            For Each m In _messages
                If m.GetSeverity() > worst Then worst = m.GetSeverity()
            Next
            Return worst
        End Function

        Public Sub DeleteWarning(failure As FailureMessageAccessor)
            If failure.GetSeverity() <> FailureSeverity.Warning Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The failure is not a warning.")
            _messages.Remove(failure)
        End Sub

        Public Sub DeleteAllWarnings()
            _messages.RemoveAll(Function(m) m.GetSeverity() = FailureSeverity.Warning)
        End Sub
    End Class

    Public Class FailureMessageAccessor
        Private ReadOnly _severity As FailureSeverity
        Private ReadOnly _text As String

        Friend Sub New(severity As FailureSeverity, text As String)
            _severity = severity
            _text = text
        End Sub

        Public Function GetSeverity() As FailureSeverity
            Return _severity
        End Function

        Public Function GetDescriptionText() As String
            Return _text
        End Function
    End Class

    Partial Public Class SubTransaction
        Inherits TransactionBase

        Public Sub New(document As Document)
            MyBase.New(document, "", True)
        End Sub

        Public Function Start() As TransactionStatus
            If Not DocumentOf().IsModifiable Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("A sub-transaction can only be started inside a transaction.")
            Return StartCore(Nothing)
        End Function

        Public Function Commit() As TransactionStatus
            Return EndCore(True)
        End Function

        Public Function RollBack() As TransactionStatus
            Return EndCore(False)
        End Function
    End Class

    Partial Public Class TransactionGroup
        Inherits TransactionBase

        Public Sub New(document As Document)
            MyBase.New(document, "", False)
        End Sub

        Public Sub New(document As Document, name As String)
            MyBase.New(document, name, False)
        End Sub

        Public Function Start() As TransactionStatus
            Return StartCore(Nothing)
        End Function

        Public Function Start(transactionName As String) As TransactionStatus
            Return StartCore(transactionName)
        End Function

        Public Function Commit() As TransactionStatus
            Return EndCore(True)
        End Function

        Public Function Assimilate() As TransactionStatus
            Return EndCore(True)
        End Function

        Public Function RollBack() As TransactionStatus
            Return EndCore(False)
        End Function
    End Class

End Namespace
