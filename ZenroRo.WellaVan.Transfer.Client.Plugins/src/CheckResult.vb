''' <summary>
''' The outcome of checking a task's configuration: valid, or invalid with the message the
''' client shows before it refuses to save.
''' </summary>
Public NotInheritable Class CheckResult
	Private ReadOnly _isValid As Boolean
	Private ReadOnly _message As String

	Private Sub New(isValid As Boolean, message As String)
		_isValid = isValid
		_message = message
	End Sub

	Public Shared ReadOnly Valid As New CheckResult(True, String.Empty)

	Public Shared Function Invalid(message As String) As CheckResult
		Return New CheckResult(False, message)
	End Function

	''' <summary>
	''' Checks the items in order and returns the first invalid result, or Valid when every item
	''' passes (also when there are none).
	''' </summary>
	Public Shared Function Check(Of T)(items As IEnumerable(Of T), checkItem As Func(Of T, CheckResult)) As CheckResult
		For Each item In items
			Dim result = checkItem(item)
			If Not result.IsValid Then Return result
		Next
		Return Valid
	End Function

	Public ReadOnly Property IsValid As Boolean
		Get
			Return _isValid
		End Get
	End Property

	Public ReadOnly Property Message As String
		Get
			Return _message
		End Get
	End Property
End Class
