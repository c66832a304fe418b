Namespace trig.windows
    Partial Class TButtonBar

        Private components As System.ComponentModel.IContainer

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

#Region " Component Designer generated code "

        'REMARQUE : la procédure suivante est requise par le Concepteur de composants Windows Forms
        'Elle peut être modifiée à l'aide du Concepteur de composants Windows Forms.
        'Ne la modifiez pas à l'aide de l'éditeur de code.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            '
            'TButtonBar
            '
            Me.Name = "TButtonBar"
            Me.Size = New System.Drawing.Size(336, 40)

        End Sub

#End Region

    End Class
End Namespace
