' Builds an array of generic labeled entries by pairing each label with the value at the same
' index. The non-generic class only hosts this factory and cannot be instantiated.
Namespace Configuration
   Public NotInheritable Class LabeledValue
      Private Sub New()
      End Sub

      Public Shared Function GenerateLabels(Of TValue)(labels As String(), values As TValue()) As LabeledValue(Of TValue)()
         If labels Is Nothing Then Throw New ArgumentNullException("labels")
         If values Is Nothing Then Throw New ArgumentNullException("values")
         If labels.Length <> values.Length Then Throw New ArgumentException("Label and value arrays must be the same length.")

         ' An upper bound of Length - 1 sizes the array exactly. Two empty inputs give a bound of
         ' -1, which makes an empty array, and the loop then never runs.
         Dim retVal(labels.Length - 1) As LabeledValue(Of TValue)
         For i = 0 To retVal.Length - 1
            retVal(i) = New LabeledValue(Of TValue)(labels(i), values(i))
         Next

         Return retVal
      End Function
   End Class
End Namespace
