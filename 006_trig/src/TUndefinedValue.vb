''' <summary>
''' The private constructor keeps Value as the only instance, so test for it with Is.
''' </summary>
Public NotInheritable Class TUndefinedValue
  ' A singletong class that represents "Undefined" values 
  Public Shared ReadOnly Value As New TUndefinedValue()

  Private Sub New()
  End Sub
End Class
