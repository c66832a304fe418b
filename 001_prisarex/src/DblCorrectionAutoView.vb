' Runs an automatic postal-norm correction on the view's file after the user confirms, then
' reports its counts. Accepting the view starts the run: the chosen case options and the
' protect-user-changes checkbox configure a DblNormePostaleWorker, which is stored in m_trt and
' executed asynchronously; the end-of-processing override reads that worker's statistics to log
' and display a summary.
Option Strict On

Imports trig.windows
Imports trig
Imports trig.records
Imports prisarex.ui

Public Class DblCorrectionAutoView
    Inherits DblView

    Private Sub DblExécuterCorrectionAuto()


        ' On refusal the cursor is reset to the default before leaving, and no worker is created.
        If Not TMsgbox.QuestionYesNo1(My.Resources.cor_normpost_conf) Then
            System.Windows.Forms.Cursor.Current = Cursors.Default
            Exit Sub
        End If

        Dim protect As Boolean = chkProtectUserChanges.Checked
        Dim optCsPrenom, optCsAdresse As DblCorrectionOptionsCasse

        ' Caractéristique prénom
        If optCsPrenom1.Checked Then optCsPrenom = DblCorrectionOptionsCasse.MajLettre1 _
        Else If optCsPrenomTout.Checked Then optCsPrenom = DblCorrectionOptionsCasse.Majuscules _
        Else optCsPrenom = DblCorrectionOptionsCasse.Inchangée

        ' Caractéristique adresse
        If optCsAdr1.Checked Then optCsAdresse = DblCorrectionOptionsCasse.MajLettre1 _
        Else If optCsAdrTout.Checked Then optCsAdresse = DblCorrectionOptionsCasse.Majuscules _
        Else optCsAdresse = DblCorrectionOptionsCasse.Inchangée

        ' The worker is stored before the asynchronous launch because DblNotifierFinTraintement
        ' reads its Stats.
        m_trt = New DblNormePostaleWorker(m_file, protect, optCsPrenom, optCsAdresse)
        DblExécuterTraitementAsync(m_trt)

    End Sub


    Protected Overrides Sub DblNotifierFinTraintement(ByVal canceled As Boolean)

        ' A cancelled run gets no summary, neither logged nor shown.
        If canceled Then Exit Sub

        Dim msg As String = String.Format(My.Resources.normpost_fin, _
                            m_trt.Stats.RecordsRead, _
                            m_trt.Stats.FieldsRead, _
                            m_trt.Stats.RecordsUpdated, _
                            m_trt.Stats.FieldsUpdated)
        TLog.LogWrite(msg)
        TMsgbox.Info(msg)

    End Sub

    Private m_trt As DblNormePostaleWorker

    Protected Overrides Function DblAcceptInternal() As Boolean

        DblExécuterCorrectionAuto()
        Return False

    End Function

    Public Sub New()
        MyBase.New()

        ' Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

    End Sub

End Class
