Namespace View
	Partial Friend Class TaskTargetPage
	End Class
End Namespace
