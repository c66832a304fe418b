Imports prisarex.ui

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblMainViewVPanel
	Inherits DblViewHost

	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)

		If disposing AndAlso components IsNot Nothing Then
			components.Dispose()
		End If

		MyBase.Dispose(disposing)

	End Sub

	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()

		Me.SuspendLayout()
		Me.AutoScaleDimensions = New SizeF(6.0!, 13.0!)
		Me.BackColor = Color.Transparent
		Me.Name = "DblMainViewVPanel"
		Me.Padding = New Padding(0)
		Me.Size = New Size(444, 241)
		Me.ResumeLayout(False)

	End Sub
End Class
