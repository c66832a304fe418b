Imports System.IO, System.Math, System.Reflection, System.Windows.Forms, System.Windows.Forms.Design
Imports System.ComponentModel.Design, System.ComponentModel, System.Drawing, System.Threading, System.Text

Namespace trig.windows
''' <summary>
''' Caption, path box, browse button and optional open link, laid out in code. A file only becomes
''' current once the host accepts it through FileSelectionValidating.
''' </summary>
Public Class TFileSelectionTextbox

#Region " Fields"
    Private m_savesAs As Boolean = False, m_shopen As Boolean = False, m_overwritePrompt As Boolean = True
    Private m_fdFilter As String = String.Empty, m_fdTitle As String = String.Empty, m_fdInitDir As String = String.Empty, m_fdFile As String = String.Empty
    ''' <summary>
    ''' Handlers set e.Cancel to reject the file name.
    ''' </summary>
    Event FileSelectionValidating(ByVal sender As Object, ByVal e As TFileSelectionEventArgs)
#End Region

    ''' <summary>
    ''' Texte à afficher au dessus de la zone d'édition de texte
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DefaultValue("")> _
    <Browsable(True)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    <EditorBrowsable(EditorBrowsableState.Always)> _
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
            Me.prompt.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Indique qu'on sélectionne un nom de fichier valable pour écritue plutôt que pour lecture
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("FileSelection")> _
    <DefaultValue(False)> _
    <Browsable(True)> _
    Public Property FsSaveAs() As Boolean
        Get
            Return m_savesAs
        End Get
        Set(ByVal value As Boolean)
            m_savesAs = value
        End Set
    End Property

    ''' <summary>
    ''' Indique qu'on affiche un lien pour ouvrir ce fichier après sélection.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("FileSelection")> _
    <DefaultValue(False)> _
    <Browsable(True)> _
    Public Property FsShowOpenLink() As Boolean
        Get
            Return m_shopen
        End Get
        Set(ByVal value As Boolean)
            m_shopen = value

            'we only show it if the file field is not empty
            If m_shopen AndAlso Not m_savesAs AndAlso Not String.IsNullOrEmpty(m_fdFile) Then
                lnkopen.Visible = m_shopen
            Else
                lnkopen.Visible = false
            End If
            ' The link's visibility changes the width left for the text box.
            TLayout()
        End Set
    End Property

    ''' <summary>
    ''' Indique qu'on affiche une alerte si on sélectionne un nom de fichier qui existe déjà
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("FileSelection")> _
    <DefaultValue(true)> _
    <Browsable(True)> _
    Public Property FsOverwritePrompt() As Boolean
        Get
            Return m_overwritePrompt
        End Get
        Set(ByVal value As Boolean)
            m_overwritePrompt = value
        End Set
    End Property

    ''' <summary>
    ''' Filtres utilisés par le sélecteur de fichier
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("FileSelection")> _
    <DefaultValue("")> _
    Public Property FsFilter() As String
        Get
            Return m_fdFilter
        End Get
        Set(ByVal value As String)
            m_fdFilter = value
        End Set
    End Property

    ''' <summary>
    ''' Titre à donner au sélecteur de fichiers
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("FileSelection")> _
    <DefaultValue("")> _
    Public Property FsTitle() As String
        Get
            Return m_fdTitle
        End Get
        Set(ByVal value As String)
            m_fdTitle = value
        End Set
    End Property

    ''' <summary>
    ''' Répertoire initial du sélecteur de fichier
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("FileSelection")> _
    <DefaultValue("")> _
    Public Property FsInitialDirectory() As String
        Get
            Return m_fdInitDir
        End Get
        Set(ByVal value As String)
            m_fdInitDir = value
        End Set
    End Property

    ''' <summary>
    ''' Fichier courant.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("FileSelection")> _
    <DefaultValue("")> _
    Public Property FsCurrentFile() As String
        Get
            Return m_fdFile
        End Get
        Set(ByVal value As String)
            ' Sets the file directly, with no existence check and no validation event. Because the
            ' box then matches the file, leaving the box does not validate it either.
            m_fdFile = value
            Me.txt.Text = m_fdFile
            lnkopen.Visible = m_shopen AndAlso Not m_savesAs AndAlso Not String.IsNullOrEmpty(m_fdFile)
            TLayout()
        End Set
    End Property

    ''' <summary>
    ''' Affiche un sélecteur de fichier permettant de choisir un fichier selon les propriétés choisies
    ''' </summary>
    ''' <returns>True si un fichier valide a été choisi</returns>
    ''' <remarks></remarks>
    Public Function TSelectFile() As Boolean
        Dim fd As FileDialog
        If m_savesAs Then
            Dim sfd As New SaveFileDialog
            sfd.OverwritePrompt = m_overwritePrompt
            sfd.CheckPathExists = True
            fd = sfd
        Else
            Dim ofd As New OpenFileDialog
            ofd.CheckFileExists = True
            fd = ofd
        End If
        Try
            fd.Filter = m_fdFilter
            fd.InitialDirectory = m_fdInitDir
            ' The dialog starts from the text in the box, which may differ from the current file.
            fd.FileName = txt.Text
            fd.Title = m_fdTitle
            fd.AddExtension = True
            If fd.ShowDialog = DialogResult.OK Then
                Dim f As String = fd.FileName
                ' Even a file the dialog already checked goes through validation, so the host gets the
                ' same say as for typed input.
                Return TValidateFile(f, True)
            Else
                Return false
            End If
        Finally
            fd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Valide un fichier sélectionné
    ''' </summary>
    ''' <param name="f">Nom de fichier à sélectionner.</param>
    ''' <param name="fseldlg">Si true, on provient d'un dialogue de sélection. Sinon, de la saisie manuelle du nom de fichier.</param>
    ''' <returns>True si l'opération réussit</returns>
    ''' <remarks></remarks>
    Protected Function TValidateFile(ByVal f As String, ByVal fseldlg As Boolean) As Boolean 

        'If the file must exists but doesn't, forget it
        If m_savesAs = False AndAlso Not String.IsNullOrEmpty(f) AndAlso Not File.Exists(f) Then
            ' The existence check applies only in open mode and only to a non-empty path. An empty
            ' path still reaches the host event and clears the file if accepted.
            TMsgbox.Warn(Global.My.Resources.fileNotFound, f)
            Return False
        End If

        'We create an event args and send an event to check with the outer program if it's ok for him
        Dim e As New TFileSelectionEventArgs(f, fseldlg)
        OnFileSelectionValidating(e)

        'If the operation is OK, we modify our state and fire the modified event
        If Not e.Cancel Then
            ' State changes only on acceptance. On rejection both the current file and the box
            ' keep their values, so a rejected typed path is checked again on the next Validating.
            Me.m_fdFile = f
            Me.txt.Text = f

            'Shows or hides the Open link
            If Not String.IsNullOrEmpty(f) AndAlso m_shopen AndAlso Not m_savesAs Then
                lnkopen.Visible = true
            Else
                lnkopen.Visible = false
            End If
            TLayout()
        End If

        ' True only when the host did not cancel.
        Return Not e.Cancel
        
    End Function

    ''' <summary>
    ''' Évènement déclenché par la classe lorsqu'on sélectionne un nom de fichier.
    ''' Le gestionnaire a ici le dernier mot pour valider ou refuser le nom de fichier
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnFileSelectionValidating(ByVal e As TFileSelectionEventArgs)
        RaiseEvent FileSelectionValidating(Me, e)
    End Sub

    ''' <summary>
    ''' Redimensionne et repositionne les composants de manière à ce qu'ils s'adaptent aux changements de largeur
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub TLayout()

        Dim m As Padding = Margin
        Dim maxheight As Integer = max(prompt.Height, txt.Height)
        maxheight = max(maxheight, brb.Height)
        ' The link's height counts only while it is shown.
        If m_shopen AndAlso Not m_savesAs AndAlso lnkopen.Visible Then maxheight = max(maxheight, lnkopen.Height)
        Dim l As Integer = prompt.Left
        Dim r As Integer
        Dim t As Integer = prompt.Bottom + m.Horizontal
        Dim d As Rectangle = DisplayRectangle

        'Lays out right elements, first bouton, then open-link
        r = d.Right
        If m_shopen AndAlso Not m_savesAs AndAlso lnkopen.Visible Then
            r -= lnkopen.Width
            ' Centred in the row; for a 23-pixel row and a 13-pixel link, (23 - 13) \ 2 = 5.
            lnkopen.Location = New Point(r, t + (maxheight - lnkopen.Height) \ 2)
            r -= m.Horizontal
        End If
        ' Children are placed from the right edge inward. With width 539, link 35, button 75 and
        ' the default margin of 3 per side, the box gets 539 - 35 - 6 - 75 - 6 = 417.
        r -= brb.Width
        brb.Location = New Point(r, t + (maxheight - brb.Height) \ 2) 'CenterY for the button
        r -= m.Horizontal

        'L'épaisseur du textbox correspond au reste de l'espace
        If r > l Then
            txt.SetBounds(l, t + (maxheight - txt.Height) \ 2, r - l, 0, BoundsSpecified.X Or BoundsSpecified.Y Or BoundsSpecified.Width)
        Else 'On est vraiment trop étroit
            ' Only the position is set here; the width stays as it was.
            txt.SetBounds(l, t + (maxheight - txt.Height) \ 2, 0, 0, BoundsSpecified.Location)
        End If
    End Sub

    Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
        ' Base layout runs first, and this placement then overrides it.
        MyBase.OnLayout(e)
        TLayout()
    End Sub

    Private Sub brb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles brb.Click
        TSelectFile()
    End Sub    

    Private Sub txt_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt.Validating
        Dim f As String = Me.txt.Text
        ' Runs only when the typed text differs from the current file. The comparison is
        ' case-sensitive, so a case-only edit is validated too. A rejected path cancels Validating
        ' and keeps focus in the box.
        If 0 <> String.Compare(m_fdFile, f) Then e.Cancel = Not TValidateFile(f, False)
    End Sub    
    
    Private Sub lnkOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkopen.Click
        If Not String.IsNullOrEmpty(m_fdFile) Then
            tgWindowsForms.shlOpenFile(m_fdFile)
        End If
    End Sub    
End Class
End Namespace
