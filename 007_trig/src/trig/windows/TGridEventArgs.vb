Imports System.ComponentModel
Imports System.Windows.Forms

Namespace trig.windows

''' <summary>
''' Carries a grid cell's column and row indexes, plus an optional mouse position and button, to
''' event handlers. Handled is the only value a handler can change; the rest come from a constructor
''' or, within this assembly, from SetMouseEventArgs.
''' </summary>
Public Class TGridEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Both constructors start this at False, and only the Handled setter changes it afterwards.
    ''' </summary>
    Private mbHandled As Boolean

    ''' <summary>
    ''' X and Y stay 0 and Button stays None until SetMouseEventArgs is called.
    ''' </summary>
    Public Sub New(ByVal colIndex As Integer, ByVal rowIndex As Integer)
        miColumn = colIndex
        miRow = rowIndex
        mbHandled = False
    End Sub

    ''' <summary>
    ''' Sets the position and button in one step, so SetMouseEventArgs is not needed afterwards.
    ''' </summary>
    Public Sub New(ByVal colIndex As Integer, ByVal rowIndex As Integer, ByVal x As Integer, ByVal y As Integer, ByVal button As MouseButtons)
        miColumn = colIndex
        miRow = rowIndex
        Me.m_X = x
        Me.m_Y = y
        m_Button = button
        mbHandled = False
    End Sub

    Private miColumn As Integer

    Public ReadOnly Property ColIndex() As Integer
        Get
            Return miColumn
        End Get
    End Property

    Private miRow As Integer

    Public ReadOnly Property RowIndex() As Integer
        Get
            Return miRow
        End Get
    End Property

    ''' <summary>
    ''' This is the only writable property, so it is the only value a handler can hand back on the
    ''' same instance.
    ''' </summary>
    Public Property Handled() As Boolean
        Get
            Return mbHandled
        End Get
        Set(ByVal value As Boolean)
            mbHandled = value
        End Set
    End Property

    Private m_X As Integer

    Public ReadOnly Property X() As Integer
        Get
            Return m_X
        End Get
    End Property


    Private m_Y As Integer

    Public ReadOnly Property Y() As Integer
        Get
            Return m_Y
        End Get
    End Property

    Private m_Button As MouseButtons

    Public ReadOnly Property Button() As MouseButtons
        Get
            Return m_Button
        End Get
    End Property

    ''' <summary>
    ''' Lets an existing instance have its mouse position and button filled in after construction.
    ''' </summary>
    Friend Sub SetMouseEventArgs(ByVal x As Integer, ByVal y As Integer, ByVal button As MouseButtons)
        ' Overwrites whatever position and button a constructor set, and leaves the indexes and
        ' Handled unchanged.
        Me.m_X = x
        Me.m_Y = y
        Me.m_Button = button
    End Sub
End Class

End Namespace
