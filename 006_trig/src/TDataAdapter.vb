Imports System.Data
Imports System.Data.Common

Partial Public Class TDataAdapter
  Inherits DbDataAdapter
  Implements IDbDataAdapter

  ''' <summary>
  ''' All four start as Nothing; each is the single store for its command, so a value set through
  ''' the typed property is exactly what the matching IDbDataAdapter property returns, and the
  ''' reverse.
  ''' </summary>
  Private m_selectCommand, m_updateCommand, m_insertCommand, m_deleteCommand As TDbCommand

  ''' <summary>
  ''' These typed properties hide the base DbCommand ones. They share the fields with the
  ''' IDbDataAdapter implementations below.
  ''' </summary>
  Public Overloads Property SelectCommand() As TDbCommand
    Get
      SelectCommand = m_selectCommand
    End Get
    Set(ByVal Value As TDbCommand)
      m_selectCommand = Value
    End Set
  End Property

  ''' <summary>
  ''' A plain read and write of m_updateCommand with no checks, so assigning Nothing clears it.
  ''' </summary>
  Public Overloads Property UpdateCommand() As TDbCommand
    Get
      UpdateCommand = m_updateCommand
    End Get
    Set(ByVal Value As TDbCommand)
      m_updateCommand = Value
    End Set
  End Property

  Public Overloads Property InsertCommand() As TDbCommand
    Get
      InsertCommand = m_insertCommand
    End Get
    Set(ByVal Value As TDbCommand)
      m_insertCommand = Value
    End Set
  End Property

  Public Overloads Property DeleteCommand() As TDbCommand
    Get
      DeleteCommand = m_deleteCommand
    End Get
    Set(ByVal Value As TDbCommand)
      m_deleteCommand = Value
    End Set
  End Property

  ''' <summary>
  ''' Declared Private, so it is reachable only through an IDbDataAdapter reference; the getter
  ''' widens the stored TDbCommand to IDbCommand without conversion.
  ''' </summary>
  Private Property IDbDataAdapter_SelectCommand() As IDbCommand Implements IDbDataAdapter.SelectCommand
    Get
      IDbDataAdapter_SelectCommand = m_selectCommand
    End Get
    Set(ByVal Value As IDbCommand)
      ' CType throws InvalidCastException for any command that is not a TDbCommand; Nothing passes
      ' through.
      m_selectCommand = CType(Value, TDbCommand)
    End Set
  End Property

  Private Property IDbDataAdapter_UpdateCommand() As IDbCommand Implements IDbDataAdapter.UpdateCommand
    Get
      IDbDataAdapter_UpdateCommand = m_updateCommand
    End Get
    Set(ByVal Value As IDbCommand)
      ' If the cast fails, the exception is raised before the assignment, so m_updateCommand keeps
      ' its previous value.
      m_updateCommand = CType(Value, TDbCommand)
    End Set
  End Property

  Private Property IDbDataAdapter_InsertCommand() As IDbCommand Implements IDbDataAdapter.InsertCommand
    Get
      IDbDataAdapter_InsertCommand = m_insertCommand
    End Get
    Set(ByVal Value As IDbCommand)
      ' A value that is not a TDbCommand throws here and leaves m_insertCommand unchanged.
      m_insertCommand = CType(Value, TDbCommand)
    End Set
  End Property

  Private Property IDbDataAdapter_DeleteCommand() As IDbCommand Implements IDbDataAdapter.DeleteCommand
    Get
      IDbDataAdapter_DeleteCommand = m_deleteCommand
    End Get
    Set(ByVal Value As IDbCommand)
      m_deleteCommand = CType(Value, TDbCommand)
    End Set
  End Property

End Class
