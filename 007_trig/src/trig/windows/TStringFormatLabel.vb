' Label that draws its own text through a StringFormat exposed by Format. Changing Format's
' settings does not repaint by itself; the next paint uses them.
Option Explicit On
Imports System.Drawing
Imports trig
Namespace trig.windows
Public Class TStringFormatLabel
    Inherits System.Windows.Forms.Label

    Private m_Format As New StringFormat

    Public ReadOnly Property Format() As StringFormat
        Get
            Return m_Format
        End Get
    End Property

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim br As SolidBrush
        Dim rect As RectangleF

        ' X and Y stay at their default 0, so the text fills the whole control.
        rect.Width = Me.Width
        rect.Height = Me.Height
        br = New SolidBrush(ForeColor)
        ' The base OnPaint is not called, so this DrawString is the only text drawing.
        e.Graphics.DrawString(Text, Font, br, rect, m_Format)
        br.Dispose()
    End Sub

End Class
End Namespace
