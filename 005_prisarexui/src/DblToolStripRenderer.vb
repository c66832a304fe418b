' Renders tool strips with the system renderer but draws no border, because the border override is
' empty.
Imports System.Drawing.Drawing2D
Imports System.Security
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles

Public Class DblToolStripRenderer
    Inherits ToolStripSystemRenderer

    Protected Overrides Sub OnRenderToolStripBorder(ByVal e As System.Windows.Forms.ToolStripRenderEventArgs)
    End Sub

End Class
