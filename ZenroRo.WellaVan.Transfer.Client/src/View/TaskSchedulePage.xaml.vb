Namespace View
	Partial Friend Class TaskSchedulePage
	End Class
End Namespace
