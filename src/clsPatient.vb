Imports System.Text.RegularExpressions
Imports DLL_Connection
Imports DLL_SQL
Imports DLL_Error_Log
Imports DLL_Others

''' <summary>
''' Patient screen helper that builds per-language DataGridView columns, validates entry fields, and
''' reads and saves patients together with their contacts and allergies. Reads and the HKID check
''' branch on sDBType. Saves come in two sets: insertPatRecord/updatePatRecord encrypt names and
''' HKID here with clsOther.AES_Encrypt, while the _MySQL ones pass plain values plus the key to the
''' clsSQL builders. Every save runs its writes on the shared dbPat instance between
''' beginTransaction and bCommitTransaction.
''' </summary>
Public Class clsPatient
    ''' <summary>
    ''' Backing store for the SavedPatID property; within this class it is set and read only through
    ''' that property.
    ''' </summary>
    Dim sSavedPatID As String
    ''' <summary>
    ''' Used here only for bIncreasePrimaryKey after a committed insert. It is a separate instance
    ''' from dbPat, on which the save transactions are begun.
    ''' </summary>
    Dim clsDB As New clsDB
    Dim clsSQL As New clsSQL
    ''' <summary>
    ''' Shared by every write and transaction in this class. readRegReord and drPatInfo replace it
    ''' with a new instance, so beginTransaction, bExNonQuery and bCommitTransaction act on
    ''' whichever instance was assigned last.
    ''' </summary>
    Dim dbPat As New clsDB
    Dim dbContact As New clsDB
    Dim dbAllergy As New clsDB
    Dim clsErrorLog As clsErrorLog
    Dim clsOther As New clsOther
    ''' <summary>
    ''' The constructor always overwrites this initializer. Calling New without psDBType stores "",
    ''' which is not "0", so isValidHKID and readPatData then take their non-"0" branches.
    ''' </summary>
    Dim sDBType As String = "0"
    ''' <summary>
    ''' Language code matched against "tc", "sc" and "en". It selects the column set in every
    ''' add...Column method and is the suffix of the rel_name_ columns. Any other value adds no
    ''' columns, and readRelName then returns Nothing once relation rows exist.
    ''' </summary>
    Dim msLang As String = "tc"
    Dim miGuard As Integer = 0
    ''' <summary>
    ''' Relation lookup table. readRelName loads it only when it is Nothing and reuses it
    ''' afterwards. processPatContact reloads it on every call, which also refreshes what later
    ''' readRelName calls return.
    ''' </summary>
    Dim dtRelation As DataTable
#Region "Patient List"
    ''' <summary>
    ''' All three arguments replace the field initializers. psLang should be one of the codes the
    ''' Select Case blocks below match, or the grids receive no columns.
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer, Optional ByVal psDBType As String = "")
        msLang = psLang
        miGuard = piGuard
        sDBType = psDBType
    End Sub
    ''' <summary>
    ''' Runs the query that clsSQL.GetSetting builds for the given name and returns the whole result
    ''' table. Any exception is logged and Nothing is returned, so callers must check for Nothing.
    ''' </summary>
    Public Function getSetting(ByVal name As String) As DataTable
        Try
            Dim db As New clsDB(clsSQL.GetSetting(name))
            Return db.DataTable
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Each sensitive value is bound twice: the raw field (pat_hkid, pat_tel_1, pat_tel_2) and a _d
    ''' column that readPatData fills with a masked copy, with the visible header on the _d column.
    ''' The Select has no Case Else, so an unmatched msLang leaves the grid unchanged.
    ''' </summary>
    Public Sub addPatientListColumn(ByVal pgrdPatientList As DataGridView)
        Try
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrdPatientList, "病人編號", "pat_id", 80, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "中文姓名", "pat_chi_name", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "英文姓名", "pat_eng_name", 193, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "性別", "pat_sex", 55, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_hkid", 78, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "身份證號碼", "pat_hkid_d", 85, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_tel_1", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "電話#1", "pat_tel_1_d", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_tel_2", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "電話#2", "pat_tel_2_d", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_dob", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_addr", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_remark", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_g6pd", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pg", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pg_time", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_consult_count", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_status", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pay_grp", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_remark", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_email", 80, 0, False, True)
                ' Unlike the tc and en sets, the sc set also binds location_name, placed after the
                ' second phone column.
                Case "sc"
                    clsOther.addColumn(pgrdPatientList, "病人编号", "pat_id", 80, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "中文姓名", "pat_chi_name", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "英文姓名", "pat_eng_name", 193, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "性别", "pat_sex", 55, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_hkid", 78, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "身分证号码", "pat_hkid_d", 85, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_tel_1", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "电话#1", "pat_tel_1_d", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_tel_2", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "电话#2", "pat_tel_2_d", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "来源", "location_name", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_dob", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_addr", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_remark", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_g6pd", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pg", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pg_time", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_consult_count", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_status", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pay_grp", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_remark", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_email", 80, 0, False, True)

                Case "en"
                    clsOther.addColumn(pgrdPatientList, "Patient ID", "pat_id", 80, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "Chi. Name", "pat_chi_name", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "Eng. Name", "pat_eng_name", 193, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "Sex", "pat_sex", 55, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_hkid", 78, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "Doc. No.", "pat_hkid_d", 85, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_tel_1", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "Tel. #1", "pat_tel_1_d", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_tel_2", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "Tel. #2", "pat_tel_2_d", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_dob", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_addr", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_remark", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_g6pd", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pg", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pg_time", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_consult_count", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_status", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pay_grp", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_remark", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_email", 80, 0, False, True)
            End Select
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Sub
#End Region
#Region "Contact"
    ''' <summary>
    ''' The relation column uses type code 3 and is the only one given parrRel, which should be the
    ''' readRelName list for the same msLang. processPatContact later matches the text chosen in
    ''' this column against rel_name_&lt;msLang&gt;. Each language makes its own rel_name_ column
    ''' the visible one and binds the other two with width 0.
    ''' </summary>
    Public Sub addContactColumn(ByVal pgrdPatientList As DataGridView, ByVal parrRel() As String)
        Try
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrdPatientList, "病人姓名", "patContact_pat_name_tc", 100, 0, True, False)
                    clsOther.addColumn(pgrdPatientList, "", "patContact_pat_name_sc", 0, 0, False, False)
                    clsOther.addColumn(pgrdPatientList, "", "patContact_pat_name_en", 0, 0, False, False)
                    clsOther.addColumn(pgrdPatientList, "電話", "patContact_pat_tel", 100, 0, True, False)
                    clsOther.addColumn(pgrdPatientList, "關係", "rel_name_tc", 100, 3, True, False, 1, Nothing, 16, parrRel)
                    clsOther.addColumn(pgrdPatientList, "", "rel_name_sc", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "rel_name_en", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "patContact_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "patContact_pat_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "rel_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "location_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_dt", 0, 0, False, True)
                Case "sc"
                    clsOther.addColumn(pgrdPatientList, "", "patContact_pat_name_tc", 0, 0, False, False)
                    clsOther.addColumn(pgrdPatientList, "病人姓名", "patContact_pat_name_sc", 100, 0, True, False)
                    clsOther.addColumn(pgrdPatientList, "", "patContact_pat_name_en", 0, 0, False, False)
                    clsOther.addColumn(pgrdPatientList, "电话", "patContact_pat_tel", 100, 0, True, False)
                    clsOther.addColumn(pgrdPatientList, "关系", "rel_name_sc", 100, 3, True, False, 1, Nothing, 16, parrRel)
                    clsOther.addColumn(pgrdPatientList, "", "rel_name_tc", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "rel_name_en", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "patContact_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "patContact_pat_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "rel_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "location_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_dt", 0, 0, False, True)
                Case "en"
                    clsOther.addColumn(pgrdPatientList, "", "patContact_pat_name_tc", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "patContact_pat_name_sc", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "Patient Name", "patContact_pat_name_en", 100, 0, True, False)
                    clsOther.addColumn(pgrdPatientList, "Tel", "patContact_pat_tel", 100, 0, True, False)
                    clsOther.addColumn(pgrdPatientList, "", "rel_name_tc", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "rel_name_sc", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "Relation", "rel_name_en", 100, 3, True, False, 1, Nothing, 16, parrRel)
                    clsOther.addColumn(pgrdPatientList, "", "patContact_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "patContact_pat_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "rel_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "location_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_dt", 0, 0, False, True)
            End Select
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Column set for picking a contact patient. Unlike addPatientListColumn it binds payGrp_id
    ''' instead of pat_pay_grp and uses narrower widths. The visible name is pat_chi_name for tc and
    ''' sc, and pat_eng_name under "Name" for en.
    ''' </summary>
    Public Sub addContactPatientListColumn(ByVal pgrdPatientList As DataGridView)
        Try
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrdPatientList, "病人編號", "pat_id", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "病人姓名", "pat_chi_name", 125, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_eng_name", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "性別", "pat_sex", 50, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "身份證號碼", "pat_hkid", 78, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "身份證號碼", "pat_hkid_d", 78, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "電話 #1", "pat_tel_1", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "電話#1", "pat_tel_1_d", 60, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "電話 #2", "pat_tel_2", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "電話#2", "pat_tel_2_d", 60, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_email", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_dob", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_addr", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_remark", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_g6pd", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pg", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pg_time", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_consult_count", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_status", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "payGrp_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_remark", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_dt", 0, 0, False, True)
                Case "sc"
                    clsOther.addColumn(pgrdPatientList, "病人编号", "pat_id", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "病人姓名", "pat_chi_name", 125, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_eng_name", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "性别", "pat_sex", 50, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "身分证号码", "pat_hkid", 78, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "身分证号码", "pat_hkid_d", 78, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "电话 #1", "pat_tel_1", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "电话#1", "pat_tel_1_d", 60, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "电话 #2", "pat_tel_2", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "电话#2", "pat_tel_2_d", 60, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_email", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_dob", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_addr", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_remark", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_g6pd", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pg", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pg_time", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_consult_count", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_status", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "payGrp_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_remark", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_dt", 0, 0, False, True)
                Case "en"
                    clsOther.addColumn(pgrdPatientList, "Patient ID", "pat_id", 70, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_chi_name", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "Name", "pat_eng_name", 125, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "Sex", "pat_sex", 50, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "Doc. No.", "pat_hkid", 78, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "Doc. No.", "pat_hkid_d", 78, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "Tel. #1", "pat_tel_1", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "Tel. #1", "pat_tel_1_d", 60, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "Tel. #2", "pat_tel_2", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "Tel. #2", "pat_tel_2_d", 60, 0, True, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_email", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_dob", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_addr", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_remark", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_g6pd", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pg", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_pg_time", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_consult_count", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_status", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "payGrp_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "pat_remark", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "create_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdPatientList, "", "update_dt", 0, 0, False, True)
            End Select
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Sub
#End Region
#Region "Allergy"
    ''' <summary>
    ''' patAllergy_herb is the only name column passed True in the flag that follows the 0 type
    ''' code. The Chinese, simplified, English and pinyin variants share its header text but are
    ''' passed False, and the ID and audit columns get width 0.
    ''' </summary>
    Public Sub addAllergyColumn(ByVal pgrdAllergyItem As DataGridView)
        Try
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrdAllergyItem, "敏感藥物", "patAllergy_herb", 100, 0, True, True)
                    clsOther.addColumn(pgrdAllergyItem, "敏感藥物", "patAllergy_herb_chi_name", 100, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "敏感藥物", "patAllergy_herb_sc_name", 100, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "敏感藥物", "patAllergy_herb_eng_name", 100, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "敏感藥物", "patAllergy_herb_full_pinyin", 100, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "patAllergy_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "pat_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "location_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "create_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "create_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "update_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "update_dt", 0, 0, False, True)
                Case "sc"
                    clsOther.addColumn(pgrdAllergyItem, "敏感药物", "patAllergy_herb", 100, 0, True, True)
                    clsOther.addColumn(pgrdAllergyItem, "敏感药物", "patAllergy_herb_chi_name", 100, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "敏感药物", "patAllergy_herb_sc_name", 100, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "敏感药物", "patAllergy_herb_eng_name", 100, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "敏感药物", "patAllergy_herb_full_pinyin", 100, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "patAllergy_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "pat_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "location_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "create_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "create_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "update_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "update_dt", 0, 0, False, True)
                Case "en"
                    clsOther.addColumn(pgrdAllergyItem, "Item Name", "patAllergy_herb", 100, 0, True, True)
                    clsOther.addColumn(pgrdAllergyItem, "Item Name", "patAllergy_herb_chi_name", 100, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "Item Name", "patAllergy_herb_sc_name", 100, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "Item Name", "patAllergy_herb_eng_name", 100, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "Item Name", "patAllergy_herb_full_pinyin", 100, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "patAllergy_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "pat_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "location_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "create_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "create_dt", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "update_by", 0, 0, False, True)
                    clsOther.addColumn(pgrdAllergyItem, "", "update_dt", 0, 0, False, True)
            End Select

        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Sub
#End Region
#Region "Booking List"
    ''' <summary>
    ''' The patient fields are bound with width 0. reg_start_time is bound twice, once with the
    ''' "yyyy/MM/dd" format for the booking date and once with "HH:mm" for the start time.
    ''' reg_end_time uses "HH:mm".
    ''' </summary>
    Public Sub addBookingColumn(ByVal pgrdBooking As DataGridView)
        Try
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrdBooking, "", "pat_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "", "pat_sex", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "", "pat_dob", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "", "pat_tel_1", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "", "pat_tel_2", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "中文姓名", "pat_chi_name", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "英文姓名", "pat_eng_name", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "身分證", "pat_hkid", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "預約日期", "reg_start_time", 95, 0, True, True, 1, "yyyy/MM/dd")
                    clsOther.addColumn(pgrdBooking, "開始時間", "reg_start_time", 95, 0, True, True, 1, "HH:mm")
                    clsOther.addColumn(pgrdBooking, "結束時間", "reg_end_time", 95, 0, True, True, 1, "HH:mm")
                Case "sc"
                    clsOther.addColumn(pgrdBooking, "", "pat_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "", "pat_sex", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "", "pat_dob", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "", "pat_tel_1", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "", "pat_tel_2", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "中文姓名", "pat_chi_name", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "英文姓名", "pat_eng_name", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "身分证", "pat_hkid", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "预约日期", "reg_start_time", 95, 0, True, True, 1, "yyyy/MM/dd")
                    clsOther.addColumn(pgrdBooking, "开始时间", "reg_start_time", 95, 0, True, True, 1, "HH:mm")
                    clsOther.addColumn(pgrdBooking, "结束时间", "reg_end_time", 95, 0, True, True, 1, "HH:mm")
                Case "en"
                    clsOther.addColumn(pgrdBooking, "", "pat_id", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "", "pat_sex", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "", "pat_dob", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "", "pat_tel_1", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "", "pat_tel_2", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "Chi. Name", "pat_chi_name", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "Eng. Name", "pat_eng_name", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "Doc. No.", "pat_hkid", 0, 0, False, True)
                    clsOther.addColumn(pgrdBooking, "Booking Date", "reg_start_time", 95, 0, True, True, 1, "yyyy/MM/dd")
                    clsOther.addColumn(pgrdBooking, "Start", "reg_start_time", 95, 0, True, True, 1, "HH:mm")
                    clsOther.addColumn(pgrdBooking, "End", "reg_end_time", 95, 0, True, True, 1, "HH:mm")
            End Select

        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Sub


#End Region
    Property SavedPatID() As String
        Get
            Return sSavedPatID
        End Get
        Set(ByVal value As String)
            sSavedPatID = value
        End Set
    End Property
    ''' <summary>
    ''' Valid means: the text before the first "/" is at least four characters long, IsDate accepts
    ''' the whole string, and the date is not after today. Dates written day-first therefore fail at
    ''' the first test, because their first segment has only one or two characters. Text with no "/"
    ''' is judged on its whole trimmed length. A Nothing argument throws, is logged, and gives
    ''' False.
    ''' </summary>
    Public Function isValidDate(ByVal psDate As String) As Boolean
        Try
            If psDate.Split("/")(0).Trim.Length < 4 Then
                Return False
            ElseIf IsDate(psDate) Then
                ' Compares year, then month, then day separately, ignoring any time part. A date
                ' in the current year but a later month returns False from the month branch. The
                ' current day itself returns True.
                If CDate(psDate).Year > Now.Year Then
                    Return False
                ElseIf CDate(psDate).Year = Now.Year And CDate(psDate).Month > Now.Month Then
                    Return False
                ElseIf CDate(psDate).Year = Now.Year And CDate(psDate).Month = Now.Month And CDate(psDate).Day > Now.Day Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The existence check runs before the character check, so an ID that both exists and has a
    ''' non-word character returns 2.
    ''' </summary>
    Public Function isValidPatID(ByVal ptxtPatID As TextBox) As Integer
        'Return Value Description
        '       0   Valid Value
        '       1   Blank
        '       2   Existed
        '       3   Contain invalid char
        '       -1  Error
        Try
            ' Blank is tested on the trimmed text, so an all-space entry returns 1.
            If ptxtPatID.Text.Trim.Length = 0 Then
                Return 1
            End If

            ' The database lookup uses the trimmed ID. Any row returned means the ID is taken.
            Dim db As New clsDB(clsSQL.patInfo_getPatID(ptxtPatID.Text.Trim))

            If db.DataView.Count > 0 Then
                Return 2
            ElseIf Regex.Match(ptxtPatID.Text, "\W").Success Then
                Return 3
            Else
                Return 0
            End If
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' True when psName has any non-whitespace character. A Nothing argument throws inside the Try
    ''' and is logged, giving False.
    ''' </summary>
    Public Function isValidName(ByVal psName As String) As Boolean
        Try
            If psName.Trim.Length = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Exactly "N/A" (case-sensitive, untrimmed) is accepted without a query. Any row returned by
    ''' the lookup for this HKID, with psPatID passed along, gives 2.
    ''' </summary>
    Public Function isValidHKID(ByVal psHKID As String, ByVal psPatID As String, ByVal psEncryptKey As String) As Integer
        'Return Value Description
        '       0   Valid Value
        '       1   Blank
        '       2   Existed
        '       -1  Error
        Try
            If psHKID.Trim.Length = 0 Then
                Return 1
            ElseIf psHKID = "N/A" Then
                Return 0
            Else
                Dim db As clsDB
                ' With sDBType "0", the HKID is encrypted here with AES_Encrypt and matched
                ' against stored cipher text. Any other value passes the plain HKID and the key to
                ' the clsSQL builder.
                If sDBType = "0" Then
                    'Old DB
                    db = New clsDB(clsSQL.patInfo_getHKID(clsOther.AES_Encrypt(psHKID, psEncryptKey), psPatID))
                Else
                    db = New clsDB(clsSQL.patInfo_getHKID(psHKID, psPatID, psEncryptKey))
                End If

                If db.DataView.Count > 0 Then
                    Return 2
                Else
                    Return 0
                End If
            End If
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns a three-element array. Element 0 is whole years of age. Element 1 is a status: 0
    ''' means valid, 1 means the birth year is more than 150 years before the current year, 2 means
    ''' a future date, -1 means an exception. Element 2 is never set and stays 0.
    ''' </summary>
    Public Function countAge(ByVal pdtDate As Date) As Integer()
        Dim iAge(2) As Integer
        Try
            ' Only the year is compared, so a birth year exactly 150 years back still counts as
            ' valid.
            If Not pdtDate.Year < (Now.Year - 150) Then
                ' DateDiff by year counts year boundaries only, so one is subtracted when this
                ' year's birthday is still ahead. A year difference of 24 with birth month August
                ' and current month May gives 23.
                If pdtDate.Month > Now.Month Then
                    iAge(0) = DateDiff(DateInterval.Year, pdtDate, Now) - 1
                ElseIf (pdtDate.Month = Now.Month And pdtDate.Day > Now.Day) Then
                    iAge(0) = DateDiff(DateInterval.Year, pdtDate, Now) - 1
                Else
                    iAge(0) = DateDiff(DateInterval.Year, pdtDate, Now)
                End If
                ' A date later in the current year gives 0 - 1 = -1 and is reported as status 2. A
                ' later year gives a negative difference directly.
                If iAge(0) < 0 Then
                    iAge(1) = 2
                    Return iAge
                End If
            Else
                iAge(1) = 1
                Return iAge
            End If
            Return iAge
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            iAge(1) = -1
            Return iAge
        End Try
    End Function
    ''' <summary>
    ''' Encrypts each character separately and appends a space after every token, so "AB" becomes
    ''' the cipher of "A", a space, the cipher of "B", and a trailing space. insertPatData and
    ''' updatePatData store these token strings for the upper-cased names and HKID forms.
    ''' </summary>
    Public Function getEncryptData(ByVal psData As String, ByVal encryptKey As String) As String
        Try
            Dim sReturn As String = ""
            ' Empty or whitespace-only input skips the loop and returns "". A Nothing argument
            ' throws and also returns "" from the catch.
            If psData.Trim <> "" Then
                Dim chars() As Char = psData.ToCharArray
                For Each oChar As Char In chars
                    sReturn = sReturn & clsOther.AES_Encrypt(Convert.ToString(oChar), encryptKey) & " "
                Next
            End If
            Return sReturn
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Inverse of getEncryptData. Trim removes the trailing space that getEncryptData leaves, so
    ''' splitting on single spaces yields exactly one token per original character. The decrypted
    ''' characters are then concatenated in order.
    ''' </summary>
    Public Function getDescryptData(ByVal psData As String, ByVal encryptKey As String) As String
        Try
            Dim sReturn As String = ""
            Dim arrEncrypted As String()
            arrEncrypted = psData.Trim.Split(" "c)

            For i As Integer = 0 To arrEncrypted.Length - 1
                sReturn = sReturn & clsOther.AES_Decrypt(arrEncrypted(i), encryptKey)
            Next
            Return sReturn

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' True when the staff ID read from the fetchLastCMP query is blank, or when it equals
    ''' psStaffID exactly. Only the database value is trimmed before comparing, so psStaffID must
    ''' already be trimmed to match.
    ''' </summary>
    Public Function bLastCMP(ByVal psPatID As String, ByVal psStaffID As String) As Boolean
        'START: booker control
        Dim db As New clsDB
        Dim sResult As String = ""
        Try
            sResult = db.sExReader(clsSQL.fetchLastCMP(psPatID), "staff_id").ToString.Trim
            If sResult = "" Then Return True
            If sResult = psStaffID Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' On failure the full exception is shown in a message box, logged, and False is
            ' returned. db is disposed in Finally on every path, including the early returns.
            MsgBox(ex.ToString)
            clsErrorLog.errLog(ex)
            Return False
        Finally
            db.Dispose()
        End Try
        'END: booker control
    End Function
    ''' <summary>
    ''' Candidates come from sGetPrimaryKey and are redrawn while the patient table already holds
    ''' that pat_id, so the value returned was free when checked. This method does not advance the
    ''' key counter. Within this class, only insertPatRecord calls bIncreasePrimaryKey, and it does
    ''' so after its commit. An exception returns "".
    ''' </summary>
    Public Function generateID() As String
        Dim db As New clsDB
        Dim sResult As String = ""
        Try
            sResult = db.sGetPrimaryKey("pat_id")
            While db.bHasPrimaryKey("patient", "pat_id", sResult)
                sResult = db.sGetPrimaryKey("pat_id")
            End While
            Return sResult
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the pay-group rows from patInfo_getPayGrp, or Nothing after a logged exception.
    ''' </summary>
    Public Function readPayGrp() As DataView
        Try
            Dim db As New clsDB(clsSQL.patInfo_getPayGrp)
            Return db.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the relation names for msLang in table row order, for the parrRel argument of
    ''' addContactColumn. No rows give a zero-length array. A missing rel_name_ column for msLang
    ''' throws, is logged, and returns Nothing.
    ''' </summary>
    Public Function readRelName() As String()
        Try
            If dtRelation Is Nothing Then                                           'read relation from DB only when unavailable
                dtRelation = (New clsDB(clsSQL.patInfo_getRel)).DataTable
            End If

            ' With Count rows, the upper bound is Count - 1, so zero rows declare parr(-1), which
            ' is an empty array rather than an error.
            Dim parr(dtRelation.Rows.Count - 1) As String
            For ii As Integer = 0 To parr.Length - 1
                parr(ii) = dtRelation.Rows(ii).Item("rel_name_" & msLang)
            Next
            Return parr
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' psFilter takes precedence: any non-empty filter uses the filter query and ignores psPatID.
    ''' An ID without a filter loads that patient, and neither loads every patient. pbShowAll and
    ''' the key are forwarded in each case. Nothing is returned after a logged exception.
    ''' </summary>
    Public Function readPatData(Optional ByVal psPatID As String = "", Optional ByVal psEncryptKey As String = "tcma", Optional ByVal psFilter As String = "", Optional ByVal pbShowAll As Boolean = False) As DataView
        Try
            Dim db As clsDB
            If psPatID = "" And psFilter = "" Then
                db = New clsDB(clsSQL.patInfo_getPatData(psEncryptKey, pbShowAll))
            ElseIf psPatID <> "" And psFilter = "" Then
                db = New clsDB(clsSQL.patInfo_getPatID(psPatID, psEncryptKey, pbShowAll))
            Else
                db = New clsDB(clsSQL.patInfo_getPatByFilter(psFilter, psEncryptKey, pbShowAll))
            End If
            'Old DB
            If sDBType = "0" Then
                For j As Integer = 0 To db.DataView.Count - 1
                    db.DataView(j).Item("pat_chi_name") = clsOther.AES_Decrypt(db.DataView(j).Item("pat_chi_name").ToString.Trim, psEncryptKey)
                    db.DataView(j).Item("pat_eng_name") = clsOther.AES_Decrypt(db.DataView(j).Item("pat_eng_name").ToString.Trim, psEncryptKey)
                    db.DataView(j).Item("pat_hkid") = clsOther.AES_Decrypt(db.DataView(j).Item("pat_hkid").ToString, psEncryptKey)
                Next
            End If
            ' Masking keeps the first four characters of the trimmed value and pads with '*' to
            ' its trimmed length, so "91234567" becomes "9123****". Values of four characters or
            ' fewer are copied unmasked.
            For i As Integer = 0 To db.DataView.Count - 1
                'hkid
                If db.DataView(i).Item("pat_hkid").ToString.Trim <> "N/A" Then
                    If db.DataView(i).Item("pat_hkid").ToString.Trim.Length > 4 Then
                        db.DataView(i).Item("pat_hkid_d") = db.DataView(i).Item("pat_hkid").ToString.Trim.Substring(0, 4).PadRight(db.DataView(i).Item("pat_hkid").ToString.Trim.Length, "*")
                    Else
                        db.DataView(i).Item("pat_hkid_d") = db.DataView(i).Item("pat_hkid").ToString.Trim
                    End If
                End If
                'tel_1
                If db.DataView(i).Item("pat_tel_1").ToString.Trim <> "" Then
                    If db.DataView(i).Item("pat_tel_1").ToString.Trim.Length > 4 Then
                        db.DataView(i).Item("pat_tel_1_d") = db.DataView(i).Item("pat_tel_1").ToString.Trim.Substring(0, 4).PadRight(db.DataView(i).Item("pat_tel_1").ToString.Trim.Length, "*")
                    Else
                        db.DataView(i).Item("pat_tel_1_d") = db.DataView(i).Item("pat_tel_1").ToString.Trim
                    End If
                End If
                'tel_2
                If db.DataView(i).Item("pat_tel_2").ToString.Trim <> "" Then
                    If db.DataView(i).Item("pat_tel_2").ToString.Trim.Length > 4 Then
                        db.DataView(i).Item("pat_tel_2_d") = db.DataView(i).Item("pat_tel_2").ToString.Trim.Substring(0, 4).PadRight(db.DataView(i).Item("pat_tel_2").ToString.Trim.Length, "*")
                    Else
                        db.DataView(i).Item("pat_tel_2_d") = db.DataView(i).Item("pat_tel_2").ToString.Trim
                    End If
                End If
            Next
            Return db.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Both filters are optional. processPatContact calls this with the patient ID to get the
    ''' existing contacts, and with (contact patient, patient) to test whether the reverse link
    ''' already exists.
    ''' </summary>
    Public Function readPatContact(Optional ByVal psPatID As String = "", Optional ByVal psContact_pat_id As String = "") As DataView
        Try
            Dim db As New clsDB(clsSQL.getPatContact(psPatID, psContact_pat_id))
            Return db.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The herb filter is forwarded unchanged to getPatAllergy. processPatAllergy passes only the
    ''' patient ID, to see whether any allergy rows exist.
    ''' </summary>
    Public Function readPatAllergy(Optional ByVal psPatID As String = "", Optional ByVal psHerb As String = "") As DataView
        'Return Value Description
        'DataView 
        '       dv - Patient Allergy Data
        'Nothing
        '       null - Error 
        Try
            Dim db As New clsDB(clsSQL.getPatAllergy(psPatID, psHerb))
            Return db.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Assigns the result to the shared dbPat instead of a local, so the next save's transaction
    ''' and writes run on this new instance.
    ''' </summary>
    Public Function readRegReord(ByVal psPatID As String, Optional ByVal pbShowBooking As Boolean = False, Optional ByVal psencryptKey As String = "") As DataView
        Try
            dbPat = New clsDB(clsSQL.patInfo_getRegRecord(psPatID, pbShowBooking, psencryptKey))

            Return dbPat.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function
    Public Function readPatReferal() As DataView
        Try
            Dim db As New clsDB(clsSQL.patInfo_getRef)
            Return db.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the patInfo_delPatient statement on dbPat. On an exception it logs the error and
    ''' reaches End Function without a Return, so VB returns the Boolean default, False.
    ''' </summary>
    Public Function deletePatInfo(ByVal psPatID As String) As Boolean
        Try
            If Not dbPat.bExNonQuery(clsSQL.patInfo_delPatient(psPatID), True, "", "tcma") Then
                Return False
            End If
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Function
    ''' <summary>
    ''' Syncs the patient's contacts in both directions. The Chinese name is preferred, falling back
    ''' to the English name, and phone 1 is preferred, falling back to phone 2. These values
    ''' describe the current patient on the reverse rows written for each contact.
    ''' </summary>
    Public Function processPatContact(ByVal pdvContact As DataView, ByVal sPatID As String, ByVal sPat_Chi_name As String, ByVal sPat_eng_name As String, ByVal sPat_tel1 As String, ByVal sPat_tel2 As String, ByVal ps_staff_name As String) As Boolean
        Dim sPat_name As String = ""
        Dim sTel As String = ""
        If sPat_Chi_name.Trim = "" Then
            sPat_name = sPat_eng_name
        Else
            sPat_name = sPat_Chi_name
        End If
        If sPat_tel1.Trim = "" Then
            sTel = sPat_tel2
        Else
            sTel = sPat_tel1
        End If

        ' Reloaded on every call so the lookup below sees the current relation names. This also
        ' replaces the cache readRelName uses.
        dtRelation = (New clsDB(clsSQL.patInfo_getRel)).DataTable

        Dim dvRecord As DataView
        Dim drRecord() As DataRow = Nothing
        ' The grid holds only the relation name in msLang, so the matching relation row supplies
        ' all three language names, trimmed, before saving. Unmatched rows keep their values. This
        ' loop is outside the Try, so an exception here reaches the caller's handler.
        For ii As Integer = 0 To pdvContact.Count - 1
            drRecord = dtRelation.Select("rel_name_" & msLang & " = '" & pdvContact.Item(ii).Item("rel_name_" & msLang) & "'")
            If drRecord.Length > 0 Then
                pdvContact.Item(ii).Item("rel_name_tc") = drRecord(0).Item("rel_name_tc").ToString.Trim
                pdvContact.Item(ii).Item("rel_name_sc") = drRecord(0).Item("rel_name_sc").ToString.Trim
                pdvContact.Item(ii).Item("rel_name_en") = drRecord(0).Item("rel_name_en").ToString.Trim
            End If
        Next

        Try
            ' The existing contacts are read before any delete, so the cleanup loop below can
            ' compare the old set against the new one.
            dvRecord = readPatContact(sPatID)
            If pdvContact.Count > 0 Then
                ' Both branches end with every incoming row inserted. When rows already exist,
                ' deleteContact first removes all of them, making the save a full replace.
                If dvRecord.Count = 0 Then
                    For iRow As Integer = 0 To pdvContact.Count - 1
                        If Not dbPat.bExNonQuery(clsSQL.insertContact(sPatID, pdvContact.Item(iRow), ps_staff_name), True, "", "tcma") Then Return False
                        ' After each forward insert, the code checks whether the contact patient
                        ' already lists this patient. If not, the second insertContact overload
                        ' writes the reverse row from sPat_name, sPat_eng_name and sTel. Saving
                        ' patient A with contact B, when B has no row for A, writes both A-to-B
                        ' and B-to-A.
                        If readPatContact(pdvContact.Item(iRow).Item("patContact_pat_id").ToString, sPatID).Count = 0 Then
                            If Not dbPat.bExNonQuery(clsSQL.insertContact(sPatID, pdvContact.Item(iRow), sPat_name, sPat_eng_name, sTel, ps_staff_name), True, "", "tcma") Then Return False
                        End If
                    Next
                Else
                    If Not dbPat.bExNonQuery(clsSQL.deleteContact(sPatID), True, "", "tcma") Then Return False
                    For iRow As Integer = 0 To pdvContact.Count - 1
                        If Not dbPat.bExNonQuery(clsSQL.insertContact(sPatID, pdvContact.Item(iRow), ps_staff_name), True, "", "tcma") Then Return False
                        If readPatContact(pdvContact.Item(iRow).Item("patContact_pat_id").ToString, sPatID).Count = 0 Then
                            If Not dbPat.bExNonQuery(clsSQL.insertContact(sPatID, pdvContact.Item(iRow), sPat_name, sPat_eng_name, sTel, ps_staff_name), True, "", "tcma") Then Return False
                        End If
                    Next
                End If
            End If

            'Remove relate patient's contact if required
            For ii As Integer = 0 To dvRecord.Count - 1
                ' An old contact whose patContact_pat_id no longer appears in the incoming table
                ' has its reverse link removed. Table.Select searches the table's current rows,
                ' not the view's filter. An empty pdvContact therefore strips every reverse link,
                ' while the callers remove the patient's own rows with deleteContact.
                If pdvContact.Table.Select("patContact_pat_id = '" & dvRecord.Item(ii).Item("patContact_pat_id") & "'").Length = 0 Then
                    deleteRelatePatContact(dvRecord.Item(ii).Item("patContact_pat_id"), sPatID)
                End If
            Next

            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Removes the row owned by psPatID that points to psPatContactID. processPatContact passes the
    ''' other patient as psPatID, so this removes the link from that patient back to the one being
    ''' saved.
    ''' </summary>
    Public Function deleteRelatePatContact(ByVal psPatID As String, ByVal psPatContactID As String) As Boolean
        Try
            If Not dbPat.bExNonQuery(clsSQL.deleteContact(psPatID, psPatContactID), True, "", "tcma") Then Return False
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A non-empty view fully replaces the stored allergies: rows are inserted directly when none
    ''' exist, otherwise deleteAllergy runs first. An empty view writes nothing and returns True,
    ''' and callers issue deleteAllergy themselves where clearing is wanted. Any failed statement
    ''' returns False immediately.
    ''' </summary>
    Public Function processPatAllergy(ByVal pdvAllergy As DataView, ByVal sPatID As String, ByVal ps_staff_name As String) As Boolean
        Try
            If pdvAllergy.Count > 0 Then
                If readPatAllergy(sPatID).Count = 0 Then
                    For iRow As Integer = 0 To pdvAllergy.Count - 1
                        If Not dbPat.bExNonQuery(clsSQL.insertAllergy(sPatID, pdvAllergy.Item(iRow), ps_staff_name), True, "", "tcma") Then Return False
                    Next
                Else
                    If Not dbPat.bExNonQuery(clsSQL.deleteAllergy(sPatID), True, "", "tcma") Then Return False

                    For iRow As Integer = 0 To pdvAllergy.Count - 1
                        If Not dbPat.bExNonQuery(clsSQL.insertAllergy(sPatID, pdvAllergy.Item(iRow), ps_staff_name), True, "", "tcma") Then Return False
                    Next

                End If
            End If
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces dbPat with the lookup result. The exact-match Select then keeps only the row whose
    ''' pat_id equals psPatID, returning its first match or Nothing when there is none or after an
    ''' error.
    ''' </summary>
    Public Function drPatInfo(ByVal psPatID As String, Optional ByVal psEncryptKey As String = "") As DataRow
        Dim dr() As DataRow = Nothing
        Try
            dbPat = New clsDB(clsSQL.patInfo_getPatID(psPatID, psEncryptKey))
            dr = dbPat.DataTable.Select("pat_id = '" & psPatID & "'")
            If dr.Length = 0 Then
                Return Nothing
            End If
            Return dr(0)
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Saves a new patient in the storage that encrypts here: patient row, contacts, allergies,
    ''' commit, then key increment. A Nothing contact view skips contacts entirely. An empty view
    ''' still runs processPatContact, then deleteContact. Allergies are written only when rows
    ''' exist. The email argument is passed as "".
    ''' </summary>
    Public Function insertPatRecord(ByVal psPat_no As String, ByVal ps_chi_name As String, ByVal ps_eng_name As String, ByVal ps_sex As String, ByVal ps_dob As String, ByVal ps_hkid As String, ByVal ps_paygrp As String, ByVal ps_tel1 As String, ByVal ps_tel2 As String, ByVal ps_address As String, ByVal ps_remark As String, ByVal ps_staff_name As String, ByVal pdvContact As DataView, ByVal pdvAllergy As DataView, Optional ByVal psEncryptKey As String = "tcma") As Boolean

        Try
            dbPat.beginTransaction
            If Not insertPatData(psPat_no, ps_chi_name, ps_chi_name.ToUpper, ps_eng_name, ps_eng_name.ToUpper, "", ps_sex, ps_dob, ps_hkid, ps_paygrp, ps_tel1, ps_tel2, ps_address, ps_remark, ps_staff_name, psEncryptKey) Then
                Return False
            End If
            If pdvContact IsNot Nothing Then
                If Not processPatContact(pdvContact, psPat_no, ps_chi_name, ps_eng_name, ps_tel1, ps_tel2, ps_staff_name) Then
                    Return False
                End If
                If pdvContact.Count = 0 Then
                    dbPat.bExNonQuery(clsSQL.deleteContact(psPat_no), True, "", "tcma")
                End If
            End If
            If pdvAllergy IsNot Nothing Then
                If pdvAllergy.Count > 0 Then
                    If Not processPatAllergy(pdvAllergy, psPat_no, ps_staff_name) Then
                        Return False
                    End If
                End If
            End If

            ' bIncreasePrimaryKey runs on the separate clsDB field after commit and advances the
            ' counter that generateID draws from. A False from it is returned after the patient
            ' rows are already committed.
            If Not dbPat.bCommitTransaction Then
                Return False
            End If
            If Not clsDB.bIncreasePrimaryKey("pat_id") Then
                Return False
            End If
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same sequence as insertPatRecord, but it updates the row and does not advance the key
    ''' counter. For allergies, an empty view issues deleteAllergy, so clearing the grid clears the
    ''' stored rows, while Nothing leaves them untouched.
    ''' </summary>
    Public Function updatePatRecord(ByVal psPat_no As String, ByVal ps_chi_name As String, ByVal ps_eng_name As String, ByVal ps_sex As String, ByVal ps_dob As String, ByVal ps_hkid As String, ByVal ps_paygrp As String, ByVal ps_tel1 As String, ByVal ps_tel2 As String, ByVal ps_address As String, ByVal ps_remark As String, ByVal ps_staff_name As String, ByVal pdvContact As DataView, ByVal pdvAllergy As DataView, Optional ByVal psEncryptKey As String = "tcma") As Boolean

        Try
            dbPat.beginTransaction
            If Not updatePatData(psPat_no, ps_chi_name, ps_chi_name.ToUpper, ps_eng_name, ps_eng_name.ToUpper, "", ps_sex, ps_dob, ps_hkid, ps_paygrp, ps_tel1, ps_tel2, ps_address, ps_remark, ps_staff_name, psEncryptKey) Then
                Return False
            End If
            If pdvContact IsNot Nothing Then
                If Not processPatContact(pdvContact, psPat_no, ps_chi_name, ps_eng_name, ps_tel1, ps_tel2, ps_staff_name) Then
                    Return False
                End If
                If pdvContact.Count = 0 Then
                    dbPat.bExNonQuery(clsSQL.deleteContact(psPat_no), True, "", "tcma")
                End If
            End If
            If pdvAllergy IsNot Nothing Then
                If pdvAllergy.Count > 0 Then
                    If Not processPatAllergy(pdvAllergy, psPat_no, ps_staff_name) Then
                        Return False
                    End If
                Else
                    dbPat.bExNonQuery(clsSQL.deleteAllergy(psPat_no), True, "", "tcma")
                End If
            End If

            If Not dbPat.bCommitTransaction Then
                Return False
            End If
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Each name is stored twice: AES_Encrypt of the whole trimmed text, and getEncryptData tokens
    ''' of the upper-cased text. The HKID is stored three ways: whole cipher, tokens of the
    ''' upper-cased value, and tokens with '-', '(' and ')' removed, so "x12-3(4)" tokenizes
    ''' "X12-3(4)" and "X1234". For "N/A" in any case, both token forms become "".
    ''' </summary>
    Public Function insertPatData(ByVal psPat_no As String, ByVal ps_chi_name As String, ByVal ps_chi_name_upper As String, ByVal ps_eng_name As String, ByVal ps_eng_name_upper As String, ByVal ps_email As String, ByVal ps_sex As String, ByVal ps_dob As String, ByVal ps_hkid As String, ByVal ps_paygrp As String, ByVal ps_tel1 As String, ByVal ps_tel2 As String, ByVal ps_address As String, ByVal ps_remark As String, ByVal ps_staff_name As String, Optional ByVal psEncryptKey As String = "tcma") As Boolean
        Try
            If Not dbPat.bExNonQuery(clsSQL.patinfo_insertPatient(psPat_no, clsOther.AES_Encrypt(ps_chi_name.Trim, psEncryptKey), getEncryptData(ps_chi_name_upper.Trim, psEncryptKey), clsOther.AES_Encrypt(ps_eng_name.Trim, psEncryptKey), getEncryptData(ps_eng_name_upper.Trim, psEncryptKey), ps_email, ps_sex, ps_dob, clsOther.AES_Encrypt(ps_hkid.Trim, psEncryptKey), getEncryptData(IIf(ps_hkid.ToUpper.Trim = "N/A", "", ps_hkid.ToUpper.Trim), psEncryptKey), getEncryptData(IIf(ps_hkid.ToUpper.Trim = "N/A", "", ps_hkid.ToUpper.Trim.Replace("-", "").Replace("(", "").Replace(")", "")), psEncryptKey), ps_paygrp, ps_tel1, ps_tel2, ps_address, ps_remark, ps_staff_name), True, "", "tcma") Then
                Return False
            End If
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses exactly the same encodings as insertPatData, so stored forms stay comparable whether a
    ''' row was inserted or updated.
    ''' </summary>
    Public Function updatePatData(ByVal psPat_no As String, ByVal ps_chi_name As String, ByVal ps_chi_name_upper As String, ByVal ps_eng_name As String, ByVal ps_eng_name_upper As String, ByVal ps_mail As String, ByVal ps_sex As String, ByVal ps_dob As String, ByVal ps_hkid As String, ByVal ps_paygrp As String, ByVal ps_tel1 As String, ByVal ps_tel2 As String, ByVal ps_address As String, ByVal ps_remark As String, ByVal ps_staff_name As String, Optional ByVal psEncryptKey As String = "tcma") As Boolean

        Try
            If Not dbPat.bExNonQuery(clsSQL.patInfo_updatePatient(psPat_no, clsOther.AES_Encrypt(ps_chi_name.Trim, psEncryptKey), getEncryptData(ps_chi_name_upper.Trim, psEncryptKey), clsOther.AES_Encrypt(ps_eng_name.Trim, psEncryptKey), getEncryptData(ps_eng_name_upper.Trim, psEncryptKey), ps_mail, ps_sex, ps_dob, clsOther.AES_Encrypt(ps_hkid.Trim, psEncryptKey), getEncryptData(IIf(ps_hkid.ToUpper.Trim = "N/A", "", ps_hkid.ToUpper.Trim), psEncryptKey), getEncryptData(IIf(ps_hkid.ToUpper.Trim = "N/A", "", ps_hkid.ToUpper.Trim.Replace("-", "").Replace("(", "").Replace(")", "")), psEncryptKey), ps_paygrp, ps_tel1, ps_tel2, ps_address, ps_remark, ps_staff_name), True, "", "tcma") Then
                Return False
            End If
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the area rows from patInfo_getArea, or Nothing after a logged exception, as
    ''' getEstate and getBuilding do for their own lists.
    ''' </summary>
    Public Function getArea() As DataView
        Try
            Dim db As New clsDB(clsSQL.patInfo_getArea)
            Return db.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function
    Public Function getEstate() As DataView
        Try
            Dim db As New clsDB(clsSQL.patInfo_getEstate)
            Return db.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function
    Public Function getBuilding() As DataView
        Try
            Dim db As New clsDB(clsSQL.patInfo_getBuilding)
            Return db.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Saves a new patient through the builders that take plain values plus the key, adding the
    ''' referral fields and the disable flag. Unlike insertPatRecord it does not call
    ''' bIncreasePrimaryKey. processPatAllergy runs for any non-Nothing view, and an empty one is
    ''' followed by deleteAllergy.
    ''' </summary>
    Public Function insertPatRecord_MySQL(ByVal pbEditPatNo As Boolean, ByVal psPat_no As String, ByVal ps_chi_name As String, ByVal ps_eng_name As String, ByVal ps_email As String, ByVal ps_sex As String, ByVal ps_dob As String, ByVal ps_hkid As String, ByVal ps_paygrp As String, ByVal ps_tel1 As String, ByVal ps_tel2 As String, ByVal ps_address As String, ByVal ps_remark As String, ByVal ps_staff_name As String, ByVal pdvContact As DataView, ByVal pdvAllergy As DataView, ByVal psRef As String, ByVal psRefOther As String, ByVal pbDisable As Boolean, Optional ByVal psEncryptKey As String = "tcma") As Boolean
        'this is the new function-use new encrypted key
        Try
            dbPat.beginTransaction

            If Not insertPatData_MySQL(psPat_no, ps_chi_name, ps_chi_name.ToUpper, ps_eng_name, ps_eng_name.ToUpper, ps_email, ps_sex, ps_dob, ps_hkid, ps_paygrp, ps_tel1, ps_tel2, ps_address, psRef, psRefOther, ps_remark, pbDisable, ps_staff_name, psEncryptKey) Then
                Return False
            End If
            If pdvContact IsNot Nothing Then
                If Not processPatContact(pdvContact, psPat_no, ps_chi_name, ps_eng_name, ps_tel1, ps_tel2, ps_staff_name) Then
                    Return False
                End If
                If pdvContact.Count = 0 Then
                    dbPat.bExNonQuery(clsSQL.deleteContact(psPat_no), True, "", "tcma")
                End If
            End If
            If pdvAllergy IsNot Nothing Then
                If Not processPatAllergy(pdvAllergy, psPat_no, ps_staff_name) Then
                    Return False
                End If
                If pdvAllergy.Count = 0 Then
                    dbPat.bExNonQuery(clsSQL.deleteAllergy(psPat_no), True, "", "tcma")
                End If
            End If

            If Not dbPat.bCommitTransaction Then
                Return False
            End If
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same sequence as insertPatRecord_MySQL, but the patient row goes through
    ''' updatePatData_MySQL.
    ''' </summary>
    Public Function updatePatRecord_MySQL(ByVal psPat_no As String, ByVal ps_chi_name As String, ByVal ps_eng_name As String, ByVal ps_mail As String, ByVal ps_sex As String, ByVal ps_dob As String, ByVal ps_hkid As String, ByVal ps_paygrp As String, ByVal ps_tel1 As String, ByVal ps_tel2 As String, ByVal ps_address As String, ByVal ps_remark As String, ByVal ps_staff_name As String, ByVal pdvContact As DataView, ByVal pdvAllergy As DataView, ByVal psRef As String, ByVal psRefOther As String, ByVal pbDisable As Boolean, Optional ByVal psEncryptKey As String = "tcma") As Boolean

        Try

            dbPat.beginTransaction
            If Not updatePatData_MySQL(psPat_no, ps_chi_name, ps_chi_name.ToUpper, ps_eng_name, ps_eng_name.ToUpper, ps_mail, ps_sex, ps_dob, ps_hkid, ps_paygrp, ps_tel1, ps_tel2, ps_address, psRef, psRefOther, ps_remark, pbDisable, ps_staff_name, psEncryptKey) Then
                Return False
            End If
            If pdvContact IsNot Nothing Then
                If Not processPatContact(pdvContact, psPat_no, ps_chi_name, ps_eng_name, ps_tel1, ps_tel2, ps_staff_name) Then
                    Return False
                End If
                If pdvContact.Count = 0 Then
                    dbPat.bExNonQuery(clsSQL.deleteContact(psPat_no), True, "", "tcma")
                End If
            End If
            If pdvAllergy IsNot Nothing Then
                If Not processPatAllergy(pdvAllergy, psPat_no, ps_staff_name) Then
                    Return False
                End If
                If pdvAllergy.Count = 0 Then
                    dbPat.bExNonQuery(clsSQL.deleteAllergy(psPat_no), True, "", "tcma")
                End If
            End If

            If Not dbPat.bCommitTransaction Then
                Return False
            End If

            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Names and HKID go to clsSQL unencrypted, together with psEncryptKey. The two HKID token
    ''' arguments are passed as "" on this path.
    ''' </summary>
    Public Function insertPatData_MySQL(ByVal psPat_no As String, ByVal ps_chi_name As String, ByVal ps_chi_name_upper As String, ByVal ps_eng_name As String, ByVal ps_eng_name_upper As String, ByVal ps_email As String, ByVal ps_sex As String, ByVal ps_dob As String, ByVal ps_hkid As String, ByVal ps_paygrp As String, ByVal ps_tel1 As String, ByVal ps_tel2 As String, ByVal ps_address As String, ByVal psRef As String, ByVal psRefOther As String, ByVal ps_remark As String, ByVal pbDisable As Boolean, ByVal ps_staff_name As String, Optional ByVal psEncryptKey As String = "tcma") As Boolean
        Try
            If Not dbPat.bExNonQuery(clsSQL.patinfo_insertPatient(psPat_no, ps_chi_name, ps_chi_name_upper, ps_eng_name.Trim, ps_eng_name_upper, ps_email, ps_sex, ps_dob, ps_hkid, "", "", ps_paygrp, ps_tel1, ps_tel2, ps_address, ps_remark, ps_staff_name, psEncryptKey, psRef, psRefOther, pbDisable), True, "", "tcma") Then
                Return False
            End If
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Mirrors insertPatData_MySQL with the update builder. The HKID token arguments are again "".
    ''' </summary>
    Public Function updatePatData_MySQL(ByVal psPat_no As String, ByVal ps_chi_name As String, ByVal ps_chi_name_upper As String, ByVal ps_eng_name As String, ByVal ps_eng_name_upper As String, ByVal ps_mail As String, ByVal ps_sex As String, ByVal ps_dob As String, ByVal ps_hkid As String, ByVal ps_paygrp As String, ByVal ps_tel1 As String, ByVal ps_tel2 As String, ByVal ps_address As String, ByVal psRef As String, ByVal psRefOther As String, ByVal ps_remark As String, ByVal pbDisable As Boolean, ByVal ps_staff_name As String, Optional ByVal psEncryptKey As String = "tcma") As Boolean

        Try
            If Not dbPat.bExNonQuery(clsSQL.patInfo_updatePatient(psPat_no, ps_chi_name.Trim, ps_chi_name_upper, ps_eng_name.Trim, ps_eng_name_upper, ps_mail, ps_sex, ps_dob, ps_hkid, "", "", ps_paygrp, ps_tel1, ps_tel2, ps_address, ps_remark, ps_staff_name, psEncryptKey, psRef, psRefOther, pbDisable), True, "", "tcma") Then
                Return False
            End If
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A Nothing view returns True without writing. After a logged exception, End Function is
    ''' reached without a Return, so the result is the Boolean default, False.
    ''' </summary>
    Public Function insertEstate(ByVal pdvEstate As DataView, ByVal psStaff_name As String) As Boolean
        Try
            If pdvEstate IsNot Nothing Then
                If Not dbPat.bExNonQuery(clsSQL.patInfo_insertEstate(pdvEstate, psStaff_name), True, "", "tcma") Then
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Function
    ''' <summary>
    ''' Behaves like insertEstate for the building list, including True for a Nothing view and False
    ''' after an exception.
    ''' </summary>
    Public Function insertBuilding(ByVal pdvBuilding As DataView, ByVal psStaff_name As String) As Boolean
        Try
            If pdvBuilding IsNot Nothing Then
                If Not dbPat.bExNonQuery(clsSQL.patInfo_insertBuilding(pdvBuilding, psStaff_name), True, "", "tcma") Then
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Function
    ''' <summary>
    ''' Disabled collection returns True without touching the database. When enabled, the existing
    ''' consent row for the patient is read: none leads to an insert stamped with NOW(), exactly one
    ''' leads to an update of consent, location and updater, and more than one writes nothing yet
    ''' still returns True. Statements run on a local clsDB, not dbPat.
    ''' </summary>
    Public Function SaveCollectionStatement(ByVal pbEnableCollect As Boolean, ByVal psPatId As String, ByVal piConsent As Integer, ByVal psLocationId As String, ByVal psSaveStaff As String) As Boolean
        Try
            Dim db As New clsDB
            If pbEnableCollect = True Then
                Dim dt As DataTable
                dt = (New clsDB("SELECT * FROM tcma.patient_collection WHERE pat_id = '" & sqlText(psPatId) & "'")).DataTable()
                If dt.Rows.Count = 0 Then
                    ' Every text value is embedded through sqlText. piConsent is an Integer and is
                    ' quoted as text.
                    If Not db.bExNonQuery("INSERT INTO patient_collection (pat_id, pat_consent, location_id, create_by, create_dt, update_by, update_dt) VALUES ('" & sqlText(psPatId) & "', '" & piConsent & "', '" & sqlText(psLocationId) & "','" & sqlText(psSaveStaff) & "', NOW(), '" & sqlText(psSaveStaff) & "', NOW())", True, "", "tcma") Then
                        Return False
                    End If
                ElseIf dt.Rows.Count = 1 Then
                    If Not db.bExNonQuery("UPDATE patient_collection SET pat_consent = '" & piConsent & "', location_id = '" & sqlText(psLocationId) & "', update_by = '" & sqlText(psSaveStaff) & "', update_dt = NOW() WHERE pat_id = '" & sqlText(psPatId) & "'", True, "", "tcma") Then
                        Return False
                    End If
                End If
                Return True
            Else
                Return True
            End If
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Prepares a value for a single-quoted SQL literal. Nothing becomes "". Backslashes are
    ''' doubled, for servers that treat backslash as an escape inside literals, and single quotes
    ''' are doubled, so "O'Neil" becomes "O''Neil" and "a\b" becomes "a\\b".
    ''' </summary>
    Private Function sqlText(ByVal psValue As String) As String
        If psValue Is Nothing Then Return ""
        Return psValue.Replace("\", "\\").Replace("'", "''")
    End Function
End Class
