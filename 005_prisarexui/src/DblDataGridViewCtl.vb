' A grid control that, when constructed, takes the current theme's grid style object and applies
' it to itself. It exposes that same object read-only, hidden from the designer and the property
' grid.
Imports trig
Imports trig.windows

Public Class DblDataGridViewCtl
    Inherits TDataGridViewCtl

    Private m_stl As DblDataGridViewStyle

    Public Sub New()
        m_stl = DblTheme.Current.DataGridViewStyle
        m_stl.SetStyle(Me)
    End Sub

    <System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property DblStyle() As DblDataGridViewStyle
        Get
            Return m_stl
        End Get
    End Property

End Class
