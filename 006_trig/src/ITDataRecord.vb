Imports System.Data
Imports System.Data.Common

''' <summary>
''' Adds name-based getters on top of IDataRecord's ordinal getters (declared Overloads, so both
''' stay callable on an ITDataRecord). The names follow VB types: Short, Integer, Long.
''' </summary>
Public Interface ITDataRecord
  Inherits IDataRecord

  Overloads Function GetBoolean(ByVal name As String) As Boolean
  Overloads Function GetDateTime(ByVal name As String) As DateTime
  Overloads Function GetDecimal(ByVal name As String) As Decimal
  Overloads Function GetDouble(ByVal name As String) As Double
  Overloads Function GetShort(ByVal name As String) As Short
  Overloads Function GetInteger(ByVal name As String) As Integer
  Overloads Function GetLong(ByVal name As String) As Long
  Overloads Function GetString(ByVal name As String) As String
  Overloads Function GetValue(ByVal name As String) As Object

  Overloads Function IsDBNull(ByVal name As String) As Boolean

  ' these versions don't throw an error when fetching fields. More
  ' suited for file (importing) stuff
  Overloads Function GetInteger(ByVal index As Integer) As Integer

  ' not entirely safe because it works with the raw type from the db
  Overloads Function GetValues() As Object()

  ' this imports only specified fields and not all
  Overloads Sub GetValues(ByVal fields() As String, ByVal values() As Object)
  ''' <summary>
  ''' values is passed ByVal as an array and cannot be replaced, so the caller allocates it before
  ''' the call.
  ''' </summary>
  Overloads Sub GetValues(ByVal fields() As Integer, ByVal values() As Object)

End Interface
