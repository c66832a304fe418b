<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblReportColumnsOptionsCtl
    Inherits System.Windows.Forms.UserControl

    'UserControl remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Me.chkInit = New System.Windows.Forms.CheckBox
		Me.SuspendLayout()
		'
		'chkInit
		'
		Me.chkInit.AutoSize = True
		Me.chkInit.Location = New System.Drawing.Point(8, 8)
		Me.chkInit.Name = "chkInit"
		Me.chkInit.Size = New System.Drawing.Size(291, 17)
		Me.chkInit.TabIndex = 2
		Me.chkInit.Text = "Inclure des colonnes avec les données avant correction"
		Me.chkInit.UseVisualStyleBackColor = True
		'
		'DblReportColumnsOptionsCtl
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.chkInit)
		Me.Name = "DblReportColumnsOptionsCtl"
		Me.Size = New System.Drawing.Size(319, 48)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents chkInit As System.Windows.Forms.CheckBox

End Class
