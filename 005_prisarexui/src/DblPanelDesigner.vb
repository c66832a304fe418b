' Designer that hides BackColor, Margin and Padding from the property grid of the panels using it,
' after the base filtering has run.
Imports System.ComponentModel.Design
Imports System.Windows.Forms.Design
Imports System.Collections

Public Class DblPanelDesigner
    Inherits System.Windows.Forms.Design.ControlDesigner

    Protected Overrides Sub PostFilterProperties(ByVal properties As System.Collections.IDictionary)
        MyBase.PostFilterProperties(properties)
      
        With properties
            .Remove("BackColor")
            .Remove("Margin")
            .Remove("Padding")
        End With
    End Sub
    'end sub
End Class
