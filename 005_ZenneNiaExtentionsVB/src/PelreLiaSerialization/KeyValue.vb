' Pairs a string key with a string value; the parameterless constructor leaves both Nothing.
Namespace PelreLiaSerialization
Public Class KeyValue
	Public Key As String
	Public Value As String
	Public Sub New()
	End Sub
	Public Sub New(Key As String, Value As String)
		Me.Key = Key
		Me.Value = Value
	End Sub
End Class
End Namespace
