<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblCorrectionReportsView
    Inherits DblReportsBaseView

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pcnt.SuspendLayout()
        Me.SuspendLayout()
        '
        'pcols
        '
        Me.pcols.Location = New System.Drawing.Point(0, 68)
        '
        'pOutfile
        '
        Me.pOutfile.Padding = New System.Windows.Forms.Padding(6, 0, 6, 6)
        Me.pOutfile.Size = New System.Drawing.Size(578, 68)
        '
        'pcnt
        '
        Me.pcnt.Size = New System.Drawing.Size(578, 393)
        '
        'cmd
        '
        Me.cmd.Location = New System.Drawing.Point(0, 172)
        '
        'DblCorrectionReportsView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Name = "DblCorrectionReportsView"
        Me.Size = New System.Drawing.Size(590, 405)
        Me.pcnt.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
