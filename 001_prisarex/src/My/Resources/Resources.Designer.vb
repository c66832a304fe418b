Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("prisarex.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property about() As String
            Get
                Return ResourceManager.GetString("about", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property activationErr() As String
            Get
                Return ResourceManager.GetString("activationErr", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property activationKeyFormatInv() As String
            Get
                Return ResourceManager.GetString("activationKeyFormatInv", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property activationLimitExportRecords() As String
            Get
                Return ResourceManager.GetString("activationLimitExportRecords", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property activationLimitFiles() As String
            Get
                Return ResourceManager.GetString("activationLimitFiles", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property activationLimitRecords() As String
            Get
                Return ResourceManager.GetString("activationLimitRecords", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property activationOk() As String
            Get
                Return ResourceManager.GetString("activationOk", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property activationUnlimited() As String
            Get
                Return ResourceManager.GetString("activationUnlimited", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property appEval() As String
            Get
                Return ResourceManager.GetString("appEval", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property appEval0() As String
            Get
                Return ResourceManager.GetString("appEval0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property appEval1() As String
            Get
                Return ResourceManager.GetString("appEval1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property chv_down() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("chv_down", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property chv_left() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("chv_left", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property chv_right() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("chv_right", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property chv_up() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("chv_up", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property cmd_filtrer() As String
            Get
                Return ResourceManager.GetString("cmd_filtrer", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmd_relancer_trt() As String
            Get
                Return ResourceManager.GetString("cmd_relancer_trt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmd_rename() As String
            Get
                Return ResourceManager.GetString("cmd_rename", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmdActivate() As String
            Get
                Return ResourceManager.GetString("cmdActivate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmdCancel() As String
            Get
                Return ResourceManager.GetString("cmdCancel", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmdClose() As String
            Get
                Return ResourceManager.GetString("cmdClose", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmdContinue() As String
            Get
                Return ResourceManager.GetString("cmdContinue", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmdCorriger() As String
            Get
                Return ResourceManager.GetString("cmdCorriger", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmdDelete() As String
            Get
                Return ResourceManager.GetString("cmdDelete", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmdOk() As String
            Get
                Return ResourceManager.GetString("cmdOk", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmdRéunir() As String
            Get
                Return ResourceManager.GetString("cmdRéunir", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmdUpdateNow() As String
            Get
                Return ResourceManager.GetString("cmdUpdateNow", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_civ() As String
            Get
                Return ResourceManager.GetString("cor_civ", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_civ_conf() As String
            Get
                Return ResourceManager.GetString("cor_civ_conf", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_civ_corr() As String
            Get
                Return ResourceManager.GetString("cor_civ_corr", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_civ_init() As String
            Get
                Return ResourceManager.GetString("cor_civ_init", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_editRecordTitle() As String
            Get
                Return ResourceManager.GetString("cor_editRecordTitle", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_man_conf() As String
            Get
                Return ResourceManager.GetString("cor_man_conf", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_nb() As String
            Get
                Return ResourceManager.GetString("cor_nb", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_normpost_conf() As String
            Get
                Return ResourceManager.GetString("cor_normpost_conf", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_prenom() As String
            Get
                Return ResourceManager.GetString("cor_prenom", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_prenom_conf() As String
            Get
                Return ResourceManager.GetString("cor_prenom_conf", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_prenom_corr() As String
            Get
                Return ResourceManager.GetString("cor_prenom_corr", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_prenom_init() As String
            Get
                Return ResourceManager.GetString("cor_prenom_init", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_report_fprompt() As String
            Get
                Return ResourceManager.GetString("cor_report_fprompt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_report_pvtCommunes_tmpl() As String
            Get
                Return ResourceManager.GetString("cor_report_pvtCommunes_tmpl", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_report_tmpl() As String
            Get
                Return ResourceManager.GetString("cor_report_tmpl", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_stats_nex() As String
            Get
                Return ResourceManager.GetString("cor_stats_nex", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_stats_ok_rtf() As String
            Get
                Return ResourceManager.GetString("cor_stats_ok_rtf", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_stats_title() As String
            Get
                Return ResourceManager.GetString("cor_stats_title", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_ville_confModif() As String
            Get
                Return ResourceManager.GetString("cor_ville_confModif", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_ville_errCodePostal() As String
            Get
                Return ResourceManager.GetString("cor_ville_errCodePostal", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_ville_VilleDeptDiff() As String
            Get
                Return ResourceManager.GetString("cor_ville_VilleDeptDiff", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_ville_VilleInconnue() As String
            Get
                Return ResourceManager.GetString("cor_ville_VilleInconnue", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cor_ville_VilleOk() As String
            Get
                Return ResourceManager.GetString("cor_ville_VilleOk", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CorrectionAuto_ihelp() As String
            Get
                Return ResourceManager.GetString("CorrectionAuto_ihelp", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CorrectionCivilites_ihelp() As String
            Get
                Return ResourceManager.GetString("CorrectionCivilites_ihelp", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CorrectionCommunes_ihelp() As String
            Get
                Return ResourceManager.GetString("CorrectionCommunes_ihelp", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CorrectionPrenoms_ihelp() As String
            Get
                Return ResourceManager.GetString("CorrectionPrenoms_ihelp", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property dblFileFilter() As String
            Get
                Return ResourceManager.GetString("dblFileFilter", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_change_ChangeState() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_change_ChangeState", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_change_ChangeState_s() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_change_ChangeState_s", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_change_GroupAsExisting() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_change_GroupAsExisting", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_change_GroupAsExisting_s() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_change_GroupAsExisting_s", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_change_GroupAsNew() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_change_GroupAsNew", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_change_RemoveFromGroup() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_change_RemoveFromGroup", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_change_RemoveFromGroup_s() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_change_RemoveFromGroup_s", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_change_SetRef() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_change_SetRef", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_cxm_GroupAsExisting() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_cxm_GroupAsExisting", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_rappelParam() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_rappelParam", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_recordCol() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_recordCol", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_scoreCol() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_scoreCol", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_sort_Matches() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_sort_Matches", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_sort_MaxScore() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_sort_MaxScore", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_sort_Name() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_sort_Name", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_pnt_undo() As String
            Get
                Return ResourceManager.GetString("ddbl_pnt_undo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddbl_report_filenameTemplate() As String
            Get
                Return ResourceManager.GetString("ddbl_report_filenameTemplate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddblGroupCount() As String
            Get
                Return ResourceManager.GetString("ddblGroupCount", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddblItemCount() As String
            Get
                Return ResourceManager.GetString("ddblItemCount", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddblRecordCountFmt() As String
            Get
                Return ResourceManager.GetString("ddblRecordCountFmt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddblSingleRecCount1() As String
            Get
                Return ResourceManager.GetString("ddblSingleRecCount1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddblSingleRecCountN() As String
            Get
                Return ResourceManager.GetString("ddblSingleRecCountN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ddp_report_filenameTemplate() As String
            Get
                Return ResourceManager.GetString("ddp_report_filenameTemplate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DedupReportInvFileType() As String
            Get
                Return ResourceManager.GetString("DedupReportInvFileType", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DedupTraitementConf() As String
            Get
                Return ResourceManager.GetString("DedupTraitementConf", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DedupTraitementUnSeulFichier() As String
            Get
                Return ResourceManager.GetString("DedupTraitementUnSeulFichier", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property dfile() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("dfile", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property dirNotFound() As String
            Get
                Return ResourceManager.GetString("dirNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property evalExportLimitWarning() As String
            Get
                Return ResourceManager.GetString("evalExportLimitWarning", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fieldName_Adr1() As String
            Get
                Return ResourceManager.GetString("fieldName_Adr1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fieldName_Adr2() As String
            Get
                Return ResourceManager.GetString("fieldName_Adr2", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fieldName_Adr3() As String
            Get
                Return ResourceManager.GetString("fieldName_Adr3", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fieldName_CodePostal() As String
            Get
                Return ResourceManager.GetString("fieldName_CodePostal", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fieldName_Email() As String
            Get
                Return ResourceManager.GetString("fieldName_Email", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property file_stat_cor() As String
            Get
                Return ResourceManager.GetString("file_stat_cor", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property file_stat_ddbl_grp() As String
            Get
                Return ResourceManager.GetString("file_stat_ddbl_grp", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property file_stat_ddbl_rec() As String
            Get
                Return ResourceManager.GetString("file_stat_ddbl_rec", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property file_stat_dedup() As String
            Get
                Return ResourceManager.GetString("file_stat_dedup", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property file_stat_found() As String
            Get
                Return ResourceManager.GetString("file_stat_found", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property file_stat_nf() As String
            Get
                Return ResourceManager.GetString("file_stat_nf", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property file_stat_undet() As String
            Get
                Return ResourceManager.GetString("file_stat_undet", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fileNotFound() As String
            Get
                Return ResourceManager.GetString("fileNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fileNotWriteable() As String
            Get
                Return ResourceManager.GetString("fileNotWriteable", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fileReplacePrompt() As String
            Get
                Return ResourceManager.GetString("fileReplacePrompt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property filter() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("filter", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property filter_en() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("filter_en", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property help() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("help", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property loaderFileFilter() As String
            Get
                Return ResourceManager.GetString("loaderFileFilter", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property mainFormTitle() As String
            Get
                Return ResourceManager.GetString("mainFormTitle", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property mainFormTitleNoProj() As String
            Get
                Return ResourceManager.GetString("mainFormTitleNoProj", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_cor() As String
            Get
                Return ResourceManager.GetString("menu_cor", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_CorrectionAuto() As String
            Get
                Return ResourceManager.GetString("menu_CorrectionAuto", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_CorrectionCivilites() As String
            Get
                Return ResourceManager.GetString("menu_CorrectionCivilites", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_CorrectionCommunes() As String
            Get
                Return ResourceManager.GetString("menu_CorrectionCommunes", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_CorrectionManuelle() As String
            Get
                Return ResourceManager.GetString("menu_CorrectionManuelle", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_CorrectionPrenoms() As String
            Get
                Return ResourceManager.GetString("menu_CorrectionPrenoms", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_CorrectionReports() As String
            Get
                Return ResourceManager.GetString("menu_CorrectionReports", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_Dedou() As String
            Get
                Return ResourceManager.GetString("menu_Dedou", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_DedouPointage() As String
            Get
                Return ResourceManager.GetString("menu_DedouPointage", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_DedouReports() As String
            Get
                Return ResourceManager.GetString("menu_DedouReports", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_DedouTraitement() As String
            Get
                Return ResourceManager.GetString("menu_DedouTraitement", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_DedouTraitement_re() As String
            Get
                Return ResourceManager.GetString("menu_DedouTraitement_re", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_Dedup() As String
            Get
                Return ResourceManager.GetString("menu_Dedup", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_DedupPointage() As String
            Get
                Return ResourceManager.GetString("menu_DedupPointage", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_DedupReports() As String
            Get
                Return ResourceManager.GetString("menu_DedupReports", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_DedupTraitement() As String
            Get
                Return ResourceManager.GetString("menu_DedupTraitement", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_DedupTraitement_re() As String
            Get
                Return ResourceManager.GetString("menu_DedupTraitement_re", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_FileLoader() As String
            Get
                Return ResourceManager.GetString("menu_FileLoader", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_Projet() As String
            Get
                Return ResourceManager.GetString("menu_Projet", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property menu_ProjetConfig() As String
            Get
                Return ResourceManager.GetString("menu_ProjetConfig", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property normpost_fin() As String
            Get
                Return ResourceManager.GetString("normpost_fin", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_dropFilePrompt() As String
            Get
                Return ResourceManager.GetString("prj_dropFilePrompt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_load_conf() As String
            Get
                Return ResourceManager.GetString("prj_load_conf", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_load_emptyStruct() As String
            Get
                Return ResourceManager.GetString("prj_load_emptyStruct", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_load_invalidChars() As String
            Get
                Return ResourceManager.GetString("prj_load_invalidChars", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_load_maxFiles() As String
            Get
                Return ResourceManager.GetString("prj_load_maxFiles", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_load_maxRecords() As String
            Get
                Return ResourceManager.GetString("prj_load_maxRecords", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_load_noName() As String
            Get
                Return ResourceManager.GetString("prj_load_noName", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_load_selectFilePrompt() As String
            Get
                Return ResourceManager.GetString("prj_load_selectFilePrompt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_load_structInvalide() As String
            Get
                Return ResourceManager.GetString("prj_load_structInvalide", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_new_createDirPrompt() As String
            Get
                Return ResourceManager.GetString("prj_new_createDirPrompt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_new_nullFields() As String
            Get
                Return ResourceManager.GetString("prj_new_nullFields", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_new_replacePrompt() As String
            Get
                Return ResourceManager.GetString("prj_new_replacePrompt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_new_sql_nullFields() As String
            Get
                Return ResourceManager.GetString("prj_new_sql_nullFields", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_new_sql_nullUser() As String
            Get
                Return ResourceManager.GetString("prj_new_sql_nullUser", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_new_strJet() As String
            Get
                Return ResourceManager.GetString("prj_new_strJet", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_new_strSql() As String
            Get
                Return ResourceManager.GetString("prj_new_strSql", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_reinitFileConf() As String
            Get
                Return ResourceManager.GetString("prj_reinitFileConf", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prj_reinitFilePrompt() As String
            Get
                Return ResourceManager.GetString("prj_reinitFilePrompt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prjOpenExclusiveEx() As String
            Get
                Return ResourceManager.GetString("prjOpenExclusiveEx", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property refUpdated() As String
            Get
                Return ResourceManager.GetString("refUpdated", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property rpt_Excel12NotInstalled() As String
            Get
                Return ResourceManager.GetString("rpt_Excel12NotInstalled", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property rpt_ExcelNotInstalled() As String
            Get
                Return ResourceManager.GetString("rpt_ExcelNotInstalled", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property rpt_selectTargetFile_title() As String
            Get
                Return ResourceManager.GetString("rpt_selectTargetFile_title", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property rpt_UnknownFormat() As String
            Get
                Return ResourceManager.GetString("rpt_UnknownFormat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property rptTargetFileFilter() As String
            Get
                Return ResourceManager.GetString("rptTargetFileFilter", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property undo() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("undo", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property updater_check() As String
            Get
                Return ResourceManager.GetString("updater_check", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property updater_dl() As String
            Get
                Return ResourceManager.GetString("updater_dl", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property updater_dldir() As String
            Get
                Return ResourceManager.GetString("updater_dldir", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property updater_fprompt() As String
            Get
                Return ResourceManager.GetString("updater_fprompt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property updater_installprompt() As String
            Get
                Return ResourceManager.GetString("updater_installprompt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property updater_noupd() As String
            Get
                Return ResourceManager.GetString("updater_noupd", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property updater_prompt() As String
            Get
                Return ResourceManager.GetString("updater_prompt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property updater_updprompt() As String
            Get
                Return ResourceManager.GetString("updater_updprompt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property updaterNotification() As String
            Get
                Return ResourceManager.GetString("updaterNotification", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property updaterRefNotification() As String
            Get
                Return ResourceManager.GetString("updaterRefNotification", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property xlsFileFilter() As String
            Get
                Return ResourceManager.GetString("xlsFileFilter", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
