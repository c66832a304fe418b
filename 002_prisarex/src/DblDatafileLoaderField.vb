''' <summary>
''' Holds one source column's mapping state: its column name, the field id it maps to, a display
''' text and a Selected flag. A new instance starts with the column name as its text, an Undefined
''' field id and Selected set to true.
''' </summary>
Public Class DblDatafileLoaderField
  Private m_columnName As String
  Private m_field As DblFieldId
  Private m_text As String
  Private m_selected As Boolean = True

  Public Sub New(ByVal columnName As String)
    m_columnName = columnName
    m_text = columnName
    m_field = DblFieldId.Undefined
  End Sub

  Public Property ColumnName As String
    Get
      Return m_columnName
    End Get
    Set(ByVal Value As String)
      m_columnName = Value
    End Set
  End Property

  Public Property FieldId As DblFieldId
    Get
      Return m_field
    End Get
    Set(ByVal value As DblFieldId)
      m_field = value
    End Set
  End Property

  Public Property Text As String
    Get
      Return m_text
    End Get
    Set(ByVal value As String)
      m_text = value
    End Set
  End Property

  Public Property Selected As Boolean
    Get
      Return m_selected
    End Get
    Set(ByVal value As Boolean)
      m_selected = value
    End Set
  End Property


End Class
