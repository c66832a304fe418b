' Defines what a grid cell editor bound to one TGrid must provide: hiding and positioning, state
' flags, cell drawing, notice of an entered cell, and an edit cycle that StartEdit begins and
' CommitEdit or AbortEdit ends. Being IDisposable, the editor is disposed by its owner.
Imports System.Drawing
Imports System.Windows.Forms

Namespace trig.windows
Public Interface ITGridEditControl
    Inherits IDisposable

    ReadOnly Property Grid() As TGrid
    Sub Hide()
    Sub SetBounds(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)

    ReadOnly Property IsEditing() As Boolean
    ReadOnly Property IsVisible() As Boolean
    ReadOnly Property ShowFocusRect() As Boolean

    Sub DrawCell(ByVal g As Graphics, ByVal rect As Rectangle, ByVal col As TGridColumn, ByVal rowIndex As Integer)
    Sub EnterCell(ByVal col As TGridColumn, ByVal rowIndex As Integer)
    Function StartEdit(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal bounds As Rectangle, ByVal data As Object) As Boolean
    Function CommitEdit(ByVal col As TGridColumn, ByVal rowIndex As Integer) As Boolean
    Sub AbortEdit(ByVal col As TGridColumn, ByVal rowIndex As Integer)
End Interface
End Namespace
