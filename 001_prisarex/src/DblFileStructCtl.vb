''' <summary> Onglet Structure : liste les champs d'un fichier. </summary>
Public Class DblFileStructCtl

    Public Sub New()

        ' Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Une ligne par champ du fichier, dans l'ordre du fichier : nom, champ identifié, type et
    ''' longueur (vide quand elle n'est pas limitée).
    ''' </summary>
    Public Sub DblInitialiser(ByVal file As prisarex.DblDatafile)
        dgv.Rows.Clear()
        For Each f As DblField In file.Champs
            Dim lg As String = String.Empty
            If f.Length > 0 Then lg = CStr(f.Length)
            dgv.Rows.Add(f.Text, DblApp.GetFieldText(f.FieldId), f.Type.ToString, lg)
        Next
    End Sub

End Class
