''' <summary>
''' Помощний об'єкт, що вказує на некоректність значення параметру
''' </summary>
Public NotInheritable Class TInvalidValue

	Private Sub New()
	End Sub

	''' <summary>
	''' Єдиний екземпляр об'єкту TInvalidValue
	''' </summary>
	Public Shared ReadOnly Value As New TInvalidValue

End Class
