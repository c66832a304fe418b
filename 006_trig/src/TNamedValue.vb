''' <summary>
''' Елемент довідника <see cref="TNamedValueColl"/>
''' </summary>
Public Class TNamedValue
	Implements IComparable

	Protected m_Value As Object
	Protected m_Text As String

	''' <summary>
	''' Повертає елемент із <paramref name="items"></paramref> з вказаним символьним значенням
	''' </summary>
	''' <param name="items">Колекція елементів довідника</param>
	''' <param name="value">Значення елементів</param>
	''' <param name="ignoreCase">Ігнорувати регістр символів</param>
	''' <returns>Елемент довідника чи <c>Nothing</c></returns>
	Public Shared Function FindItemByValue(ByVal items As ICollection, ByVal value As String, ByVal ignoreCase As Boolean) As TNamedValue
		For Each nv As TNamedValue In items
			If 0 = String.Compare(nv.StringValue, value, ignoreCase) Then Return nv
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Повертає елемент із <paramref name="items">колекції елементів </paramref> з вказаним 
	''' символьним значенням. Якщо серед <paramref name="items"/> є декілька елементів, що відповідають 
	''' <paramref name="value"/>, то повертається перший із елемент, що відповідає <paramref name="value"/>.
	''' </summary>
	''' <param name="items">Колекція елементів довідника</param>
	''' <param name="value">Значення елементів</param>
	''' <returns>Елемент довідника чи <c>Nothing</c></returns>
	''' <remarks>Викликає <see cref="FindItemByValue(ICollection, String, Boolean)">FindItemByValue</see>(<paramref name="items">, </paramref> <paramref name="value">, </paramref> <c>False</c>)</remarks>
	Public Shared Function FindItemByValue(ByVal items As ICollection, ByVal value As String) As TNamedValue
		Return FindItemByValue(items, value, False)
	End Function


	''' <summary>
	''' Повертає елемент із <paramref name="items">колекції елементів </paramref> з вказаним 
	''' цілим значенням. 
	''' </summary>
	''' <param name="items">Колекція елементів довідника</param>
	''' <param name="value">Iнтегерове значення елементів</param>
	''' <returns>Елемент довідника чи <c>Nothing</c></returns>
	Public Shared Function FindItemByValue(ByVal items As ICollection, ByVal value As Integer) As TNamedValue
		For Each nv As TNamedValue In items
			If value = nv.IntegerValue Then Return nv
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Повертає елемент із <paramref name="items">колекції елементів</paramref> з вказаним 
	''' значенням в якості посилання на об'єкт. 
	''' </summary>
	''' <param name="items">Колекція елементів довідника</param>
	''' <param name="value">значення елементів</param>
	''' <returns>Елемент довідника чи <c>Nothing</c></returns>
	Public Shared Function FindItemByRef(ByVal items As ICollection, ByVal value As Object) As TNamedValue
		For Each nv As TNamedValue In items
			If nv.Value Is value Then Return nv
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Створення елементу
	''' </summary>
	''' <param name="value">Значення елементу</param>
	''' <param name="text">Відображуване значення елементу</param>
	Public Sub New(ByVal value As Object, ByVal text As String)
		m_Value = value
		m_Text = text
	End Sub

	''' <summary>
	''' Створення елементу
	''' </summary>
	''' <param name="value">Значення елементу</param>
	Public Sub New(ByVal value As Object)
		m_Value = value
		m_Text = NStr(value)
	End Sub

	''' <summary>
	''' Значення об'єкту
	''' </summary>
	Public ReadOnly Property Value() As Object
		Get
			Return m_Value
		End Get
	End Property

	Public ReadOnly Property StringValue() As String
		Get
			Return NStr(m_Value)
		End Get
	End Property

	Public ReadOnly Property IntegerValue() As Integer
		Get
			Return NInteger(m_Value)
		End Get
	End Property

	Public ReadOnly Property Text() As String
		Get
			Return m_Text
		End Get
	End Property


	Public Overrides Function ToString() As String
		If m_Text Is Nothing Then Return String.Empty
		Return m_Text
	End Function


#Region " IComparable "

	Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
		Return String.Compare(Me.ToString(), DirectCast(obj, TNamedValue).ToString())
	End Function

#End Region

End Class
