''' <summary> Implémente un <see cref="DblWorker" /> pour le chargement d'un <see cref="DblDatafile" />. </summary>
Public Class DblFileLoaderWorker
    Inherits DblWorker

    Private m_prj As DblProjet
    Private m_par As DblDatafileLoaderParameters
    Private m_file As DblDatafile

    ''' <summary> Instancie. </summary>
    Public Sub New(ByVal prj As DblProjet, ByVal par As DblDatafileLoaderParameters)
        m_prj = prj
        m_par = par
    End Sub

    ''' <summary> Effectue le chargement. </summary>
    Public Overrides Sub Execute(ByVal wh As DblWorkerHelper)
        ' LoadedFile stays Nothing until this has run, and it keeps whatever the import
        ' returns.
        m_file = m_prj.ImporterFichier(m_par, wh)
    End Sub

    ''' <summary> Retourne le fichier chargé. </summary>
    Public ReadOnly Property LoadedFile() As DblDatafile
        Get
            ' Nothing when read before Execute has completed.
            Return m_file
        End Get
    End Property
End Class
