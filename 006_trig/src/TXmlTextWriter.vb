Imports System.Xml
Imports System.Text
Imports System.Globalization

''' <summary>
''' Attributes are formatted with InvariantCulture, so files read the same under any machine locale.
''' For example, Decimal 1.5 writes "1.5", not "1,5" under fr-FR.
''' </summary>
Public Class TXmlTextWriter
  Inherits XmlTextWriter

  ''' <summary>
  ''' Every overload below uses this culture instead of the thread's current culture, so output does
  ''' not shift if that culture changes.
  ''' </summary>
  Dim m_culture As CultureInfo = CultureInfo.InvariantCulture

  Public Sub New(ByVal filename As String, ByVal encoding As Encoding)
    MyBase.New(filename, encoding)
  End Sub


  Public Overloads Sub WriteAttributeString(ByVal localName As String, ByVal value As Boolean)
    ' Each overload turns its value into a string and hands it to the inherited String overload,
    ' which does the writing; Boolean gives "True" or "False".
    WriteAttributeString(localName, value.ToString(m_culture))
  End Sub
  Public Overloads Sub WriteAttributeString(ByVal localName As String, ByVal value As Date)
    ' Invariant dates put the month before the day and use a 24-hour clock, with no time-zone
    ' marker.
    WriteAttributeString(localName, value.ToString(m_culture))
  End Sub
  Public Overloads Sub WriteAttributeString(ByVal localName As String, ByVal value As Integer)
    ' No group separators are written, so 12345 stays "12345" in any locale.
    WriteAttributeString(localName, value.ToString(m_culture))
  End Sub
  Public Overloads Sub WriteAttributeString(ByVal localName As String, ByVal value As Long)
    WriteAttributeString(localName, value.ToString(m_culture))
  End Sub

  Public Overloads Sub WriteAttributeString(ByVal localName As String, ByVal value As Decimal)
    ' Decimal keeps its scale, so 1.50 writes "1.50", not "1.5".
    WriteAttributeString(localName, value.ToString(m_culture))
  End Sub

End Class
