Namespace trig.windows
Partial Public Class TCombobox

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ddl = New trig.windows.TBaseCombobox
        Me.SuspendLayout()
        '
        'ddl
        '
        Me.ddl.BackColor = System.Drawing.SystemColors.Window
        Me.ddl.Location = New System.Drawing.Point(184, 0)
        Me.ddl.MaxDropDownItems = 15
        Me.ddl.Name = "ddl"
        Me.ddl.Size = New System.Drawing.Size(121, 21)
        Me.ddl.TabIndex = 1
        '
        'TCombobox
        '
        Me.Controls.Add(Me.ddl)
        Me.Name = "TCombobox"
        Me.Size = New System.Drawing.Size(312, 21)
        Me.ResumeLayout(False)

    End Sub

    ' Required by the Windows Form Designer
    Friend WithEvents ddl As TBaseCombobox

End Class
End Namespace
