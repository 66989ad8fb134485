Public Class clsSQL
    'Every query returns a MySqlCommand, values as parameters, for clsDB to run
    Private Function cmd(ByVal psSQL As String, ByVal ParamArray parrParams() As Object) As MySqlCommand
        'parrParams: name, value, name, value ...
        Dim oCmd As New MySqlCommand(psSQL)
        ' Steps over pairs. With no arguments the loop runs from 0 to -2 and adds nothing, and an
        ' odd last element has no value and is skipped.
        For i As Integer = 0 To parrParams.Length - 2 Step 2
            oCmd.Parameters.AddWithValue(parrParams(i), parrParams(i + 1))
        Next
        Return oCmd
    End Function
    'A column stored as HEX(AES_ENCRYPT(value, @key)) comes back decrypted; any other value (the old database's) unchanged
    Private Function dec(ByVal psColumn As String) As String
        ' UNHEX returns NULL for text that is not hexadecimal, and AES_DECRYPT returns NULL for a
        ' wrong or NULL key. In either case IFNULL falls back to the raw column. This is how
        ' old-database text passes through unchanged.
        Return "IFNULL(CAST(AES_DECRYPT(UNHEX(" & psColumn & "), @key) AS CHAR), " & psColumn & ")"
    End Function
    Public Function GetSetting(ByVal psName As String) As MySqlCommand
        Return cmd("SELECT * FROM setting WHERE setting_name = @name", "@name", psName)
    End Function
#Region "Patient"
    'The encrypted columns: names and document number, and their upper-case forms for searching
    Private ReadOnly marrEncrypted() As String = {"pat_chi_name", "pat_chi_name_upper", "pat_eng_name", "pat_eng_name_upper", "pat_hkid", "pat_hkid_upper", "pat_hkid_plain"}
    Private Function patSelect() As String
        ' The empty columns pat_hkid_d, pat_tel_1_d, pat_tel_2_d and location_name are included so
        ' the result table already has those columns. @show_all true skips the disabled-row check.
        Return "SELECT p.pat_id, " & dec("p.pat_chi_name") & " AS pat_chi_name, " & dec("p.pat_eng_name") & " AS pat_eng_name, p.pat_sex, " & dec("p.pat_hkid") & " AS pat_hkid, '' AS pat_hkid_d, p.pat_tel_1, '' AS pat_tel_1_d, p.pat_tel_2, '' AS pat_tel_2_d, '' AS location_name, p.pat_email, p.pat_dob, p.pat_addr, p.pat_remark, p.pat_g6pd, p.pat_pg, p.pat_pg_time, p.pat_consult_count, p.pat_status, p.pat_pay_grp, p.pat_pay_grp AS payGrp_id, p.pat_ref, p.pat_ref_other, p.pat_disable, p.create_by, p.create_dt, p.update_by, p.update_dt" &
            " FROM patient p WHERE (@show_all OR p.pat_disable = 0)"
    End Function
    Public Function patInfo_getPatData(ByVal psEncryptKey As String, ByVal pbShowAll As Boolean) As MySqlCommand
        ' Every patient read passes @key, because dec puts it into the select list.
        Return cmd(patSelect() & " ORDER BY p.pat_id", "@key", psEncryptKey, "@show_all", pbShowAll)
    End Function
    Public Function patInfo_getPatID(ByVal psPatID As String, Optional ByVal psEncryptKey As String = "", Optional ByVal pbShowAll As Boolean = True) As MySqlCommand
        ' With the default empty key, AES_DECRYPT gives NULL, so dec returns the stored columns as
        ' they are. The pat_id match is added after the disable check, so with pbShowAll False a
        ' disabled patient is not found.
        Return cmd(patSelect() & " AND p.pat_id = @pat_id", "@key", psEncryptKey, "@show_all", pbShowAll, "@pat_id", psPatID)
    End Function
    'Old database: the names and document number are found by their per-character encrypted upper-case columns
    Public Function patInfo_getPatByFilter(ByVal psFilter As String, ByVal psEncryptKey As String, ByVal pbShowAll As Boolean) As MySqlCommand
        ' The phone and ID columns are matched as stored, because they are never encrypted.
        Dim sWhere As String = "p.pat_id LIKE @filter OR p.pat_tel_1 LIKE @filter OR p.pat_tel_2 LIKE @filter"
        For Each sColumn As String In marrEncrypted
            ' Each encrypted column is decrypted before LIKE, so for the new database a plain
            ' filter such as "Tai Man" matches the decrypted name. For old rows, dec gives back
            ' the stored text, which is matched against an already-encrypted filter.
            sWhere &= " OR " & dec("p." & sColumn) & " LIKE @filter"
        Next
        ' The filter is wrapped in % on both sides, so "Tai Man" becomes "%Tai Man%" and matches
        ' anywhere in the value. All occurrences of @filter share one parameter.
        Return cmd(patSelect() & " AND (" & sWhere & ") ORDER BY p.pat_id", "@key", psEncryptKey, "@show_all", pbShowAll, "@filter", "%" & psFilter & "%")
    End Function
    'Without psEncryptKey (old database) psHKID is compared as stored, encrypted
    Public Function patInfo_getHKID(ByVal psHKID As String, ByVal psPatID As String, Optional ByVal psEncryptKey As String = Nothing) As MySqlCommand
        ' The current patient's own row is left out, so a hit means another patient holds the same
        ' document number.
        Return cmd("SELECT pat_id FROM patient WHERE " & If(psEncryptKey Is Nothing, "pat_hkid", dec("pat_hkid")) & " = @hkid AND pat_id <> @pat_id", "@hkid", psHKID, "@pat_id", psPatID, "@key", psEncryptKey)
    End Function
    'With psEncryptKey (new database) the names and document number are encrypted here, and the reference and disable flag are saved
    Private Function patientSet(ByVal psEncryptKey As String) As String
        Dim sSet As String = ""
        For Each sColumn As String In marrEncrypted
            ' With no key, callers pass values already in their stored form. With a key, MySQL
            ' encrypts each value and stores it in hex, the form dec reads back.
            sSet &= sColumn & " = " & If(psEncryptKey Is Nothing, "@" & sColumn, "HEX(AES_ENCRYPT(@" & sColumn & ", @key))") & ", "
        Next
        ' The loop leaves a trailing ", ", so this fixed part must follow it directly. NULLIF
        ' stores NULL for an empty date of birth, and update_by and update_dt are set on inserts
        ' too.
        sSet &= "pat_email = @pat_email, pat_sex = @pat_sex, pat_dob = NULLIF(@pat_dob, ''), pat_pay_grp = @pat_pay_grp, pat_tel_1 = @pat_tel_1, pat_tel_2 = @pat_tel_2, pat_addr = @pat_addr, pat_remark = @pat_remark, update_by = @staff, update_dt = NOW()"
        ' Without a key these three columns are not written, and their parameters are still added
        ' by the callers but go unused.
        If psEncryptKey IsNot Nothing Then sSet &= ", pat_ref = @pat_ref, pat_ref_other = @pat_ref_other, pat_disable = @pat_disable"
        Return sSet
    End Function
    Public Function patinfo_insertPatient(ByVal psPatID As String, ByVal psChiName As String, ByVal psChiNameUpper As String, ByVal psEngName As String, ByVal psEngNameUpper As String, ByVal psEmail As String, ByVal psSex As String, ByVal psDOB As String, ByVal psHKID As String, ByVal psHKIDUpper As String, ByVal psHKIDPlain As String, ByVal psPayGrp As String, ByVal psTel1 As String, ByVal psTel2 As String, ByVal psAddress As String, ByVal psRemark As String, ByVal psStaff As String, Optional ByVal psEncryptKey As String = Nothing, Optional ByVal psRef As String = "", Optional ByVal psRefOther As String = "", Optional ByVal pbDisable As Boolean = False) As MySqlCommand
        ' Creation stamps are set only here; patientSet also sets the update stamps, so a new row
        ' has both.
        Return cmd("INSERT INTO patient SET pat_id = @pat_id, create_by = @staff, create_dt = NOW(), " & patientSet(psEncryptKey),
                   "@pat_id", psPatID, "@pat_chi_name", psChiName, "@pat_chi_name_upper", psChiNameUpper, "@pat_eng_name", psEngName, "@pat_eng_name_upper", psEngNameUpper, "@pat_email", psEmail, "@pat_sex", psSex, "@pat_dob", psDOB,
                   "@pat_hkid", psHKID, "@pat_hkid_upper", psHKIDUpper, "@pat_hkid_plain", psHKIDPlain, "@pat_pay_grp", psPayGrp, "@pat_tel_1", psTel1, "@pat_tel_2", psTel2, "@pat_addr", psAddress, "@pat_remark", psRemark, "@staff", psStaff,
                   "@key", psEncryptKey, "@pat_ref", psRef, "@pat_ref_other", psRefOther, "@pat_disable", pbDisable)
    End Function
    Public Function patInfo_updatePatient(ByVal psPatID As String, ByVal psChiName As String, ByVal psChiNameUpper As String, ByVal psEngName As String, ByVal psEngNameUpper As String, ByVal psEmail As String, ByVal psSex As String, ByVal psDOB As String, ByVal psHKID As String, ByVal psHKIDUpper As String, ByVal psHKIDPlain As String, ByVal psPayGrp As String, ByVal psTel1 As String, ByVal psTel2 As String, ByVal psAddress As String, ByVal psRemark As String, ByVal psStaff As String, Optional ByVal psEncryptKey As String = Nothing, Optional ByVal psRef As String = "", Optional ByVal psRefOther As String = "", Optional ByVal pbDisable As Boolean = False) As MySqlCommand
        ' Builds the insert to reuse its full parameter list, including @pat_id for the WHERE
        ' clause and @staff for update_by.
        Dim oCmd As MySqlCommand = patinfo_insertPatient(psPatID, psChiName, psChiNameUpper, psEngName, psEngNameUpper, psEmail, psSex, psDOB, psHKID, psHKIDUpper, psHKIDPlain, psPayGrp, psTel1, psTel2, psAddress, psRemark, psStaff, psEncryptKey, psRef, psRefOther, pbDisable)
        ' The UPDATE text leaves out pat_id, create_by and create_dt, so an update keeps the
        ' original creator and creation time.
        oCmd.CommandText = "UPDATE patient SET " & patientSet(psEncryptKey) & " WHERE pat_id = @pat_id"
        Return oCmd
    End Function
    Public Function patInfo_delPatient(ByVal psPatID As String) As MySqlCommand
        Return cmd("DELETE FROM patient WHERE pat_id = @pat_id", "@pat_id", psPatID)
    End Function
    'The staff member of the patient's latest registration (not a booking)
    Public Function fetchLastCMP(ByVal psPatID As String) As MySqlCommand
        ' Rows with reg_booking = 0 are sorted newest first, and LIMIT 1 keeps the latest; no row
        ' comes back for a patient without registrations.
        Return cmd("SELECT staff_id FROM registration WHERE pat_id = @pat_id AND reg_booking = 0 ORDER BY reg_start_time DESC LIMIT 1", "@pat_id", psPatID)
    End Function
    Public Function patInfo_getRegRecord(ByVal psPatID As String, ByVal pbShowBooking As Boolean, ByVal psEncryptKey As String) As MySqlCommand
        ' @booking picks either registrations (False) or bookings (True), newest start time first,
        ' each joined with the patient's decrypted names and document number.
        Return cmd("SELECT r.*, p.pat_sex, p.pat_dob, p.pat_tel_1, p.pat_tel_2, " & dec("p.pat_chi_name") & " AS pat_chi_name, " & dec("p.pat_eng_name") & " AS pat_eng_name, " & dec("p.pat_hkid") & " AS pat_hkid" &
                   " FROM registration r JOIN patient p ON p.pat_id = r.pat_id WHERE r.pat_id = @pat_id AND r.reg_booking = @booking ORDER BY r.reg_start_time DESC", "@pat_id", psPatID, "@booking", pbShowBooking, "@key", psEncryptKey)
    End Function
#End Region
#Region "Look-up lists"
    Public Function patInfo_getPayGrp() As MySqlCommand
        Return cmd("SELECT * FROM pay_group ORDER BY payGrp_id")
    End Function
    Public Function patInfo_getRel() As MySqlCommand
        Return cmd("SELECT * FROM relation ORDER BY rel_id")
    End Function
    Public Function patInfo_getRef() As MySqlCommand
        Return cmd("SELECT * FROM referral ORDER BY ref_id")
    End Function
    Public Function patInfo_getArea() As MySqlCommand
        Return cmd("SELECT * FROM area ORDER BY area_id")
    End Function
    Public Function patInfo_getEstate() As MySqlCommand
        Return cmd("SELECT * FROM estate ORDER BY estate_id")
    End Function
    Public Function patInfo_getBuilding() As MySqlCommand
        Return cmd("SELECT * FROM building ORDER BY building_id")
    End Function
    Public Function patInfo_insertEstate(ByVal pdvEstate As DataView, ByVal psStaff As String) As MySqlCommand
        Return insertRows("estate", pdvEstate, {"area_id", "estate_name"}, psStaff)
    End Function
    Public Function patInfo_insertBuilding(ByVal pdvBuilding As DataView, ByVal psStaff As String) As MySqlCommand
        Return insertRows("building", pdvBuilding, {"estate_id", "building_name"}, psStaff)
    End Function
    'One INSERT of every row of the view, the staff member as creator; nothing for an empty view
    Private Function insertRows(ByVal psTable As String, ByVal pdvRows As DataView, ByVal parrColumns() As String, ByVal psStaff As String) As MySqlCommand
        ' Starts with empty text because the placeholders are known only after walking the rows;
        ' @staff is shared by every row.
        Dim oCmd As MySqlCommand = cmd("", "@staff", psStaff)
        Dim sRows As New List(Of String)
        For iRow As Integer = 0 To pdvRows.Count - 1
            Dim sRow As String = ""
            For Each sColumn As String In parrColumns
                ' Parameter names get the row index as a suffix, so rows never clash: two estate
                ' rows use @area_id0, @estate_name0, @area_id1 and @estate_name1.
                oCmd.Parameters.AddWithValue("@" & sColumn & iRow, pdvRows(iRow)(sColumn))
                sRow &= "@" & sColumn & iRow & ", "
            Next
            sRows.Add("(" & sRow & "@staff, NOW())")
        Next
        ' "DO 0" is a MySQL statement that does nothing, so an empty view still runs and reports
        ' success. Otherwise the text is one multi-row INSERT, such as "INSERT INTO estate
        ' (area_id, estate_name, create_by, create_dt) VALUES (@area_id0, @estate_name0, @staff,
        ' NOW()), ...".
        oCmd.CommandText = If(sRows.Count = 0, "DO 0", "INSERT INTO " & psTable & " (" & String.Join(", ", parrColumns) & ", create_by, create_dt) VALUES " & String.Join(", ", sRows))
        Return oCmd
    End Function
#End Region
#Region "Contact and allergy"
    Public Function getPatContact(ByVal psPatID As String, ByVal psContactPatID As String) As MySqlCommand
        ' An empty @contact returns all of the patient's contacts. LEFT JOIN keeps contacts whose
        ' rel_id matches no relation, with empty relation names.
        Return cmd("SELECT c.patContact_id, c.pat_id, c.patContact_pat_id, c.patContact_pat_name_tc, c.patContact_pat_name_sc, c.patContact_pat_name_en, c.patContact_pat_tel, c.rel_id, r.rel_name_tc, r.rel_name_sc, r.rel_name_en, c.location_id, c.create_by, c.create_dt, c.update_by, c.update_dt" &
                   " FROM patient_contact c LEFT JOIN relation r ON r.rel_id = c.rel_id WHERE c.pat_id = @pat_id AND (@contact = '' OR c.patContact_pat_id = @contact) ORDER BY c.patContact_id", "@pat_id", psPatID, "@contact", psContactPatID)
    End Function
    Private Function contactCmd(ByVal psPatID As String, ByVal psContactPatID As String, ByVal psNameTC As String, ByVal psNameSC As String, ByVal psNameEN As String, ByVal psTel As String, ByVal psRelName As String, ByVal psStaff As String) As MySqlCommand
        'The relation is found by its name
        Return cmd("INSERT INTO patient_contact (pat_id, patContact_pat_id, patContact_pat_name_tc, patContact_pat_name_sc, patContact_pat_name_en, patContact_pat_tel, rel_id, create_by, create_dt, update_by, update_dt)" &
                   " VALUES (@pat_id, @contact, @name_tc, @name_sc, @name_en, @tel, (SELECT rel_id FROM relation WHERE rel_name_tc = @rel LIMIT 1), @staff, NOW(), @staff, NOW())",
                   "@pat_id", psPatID, "@contact", psContactPatID, "@name_tc", psNameTC, "@name_sc", psNameSC, "@name_en", psNameEN, "@tel", psTel, "@rel", psRelName, "@staff", psStaff)
    End Function
    'The contact row, for the patient
    Public Function insertContact(ByVal psPatID As String, ByVal pdrContact As DataRowView, ByVal psStaff As String) As MySqlCommand
        ' The relation is passed by its traditional-Chinese name, which contactCmd turns into
        ' rel_id; when no relation has that name, rel_id is stored as NULL.
        Return contactCmd(psPatID, pdrContact("patContact_pat_id").ToString, pdrContact("patContact_pat_name_tc").ToString, pdrContact("patContact_pat_name_sc").ToString, pdrContact("patContact_pat_name_en").ToString, pdrContact("patContact_pat_tel").ToString, pdrContact("rel_name_tc").ToString, psStaff)
    End Function
    'The mirror: the patient, as a contact of the contact row's patient
    Public Function insertContact(ByVal psPatID As String, ByVal pdrContact As DataRowView, ByVal psName As String, ByVal psEngName As String, ByVal psTel As String, ByVal psStaff As String) As MySqlCommand
        ' Both the traditional and simplified name columns get psName, and the mirror takes the
        ' relation name from the same contact row.
        Return contactCmd(pdrContact("patContact_pat_id").ToString, psPatID, psName, psName, psEngName, psTel, pdrContact("rel_name_tc").ToString, psStaff)
    End Function
    Public Function deleteContact(ByVal psPatID As String, Optional ByVal psContactPatID As String = "") As MySqlCommand
        ' With the default empty psContactPatID, the patient's contacts are all deleted.
        Return cmd("DELETE FROM patient_contact WHERE pat_id = @pat_id AND (@contact = '' OR patContact_pat_id = @contact)", "@pat_id", psPatID, "@contact", psContactPatID)
    End Function
    Public Function getPatAllergy(ByVal psPatID As String, ByVal psHerb As String) As MySqlCommand
        ' An empty @herb returns every allergy of the patient.
        Return cmd("SELECT * FROM patient_allergy WHERE pat_id = @pat_id AND (@herb = '' OR patAllergy_herb = @herb) ORDER BY patAllergy_id", "@pat_id", psPatID, "@herb", psHerb)
    End Function
    Public Function insertAllergy(ByVal psPatID As String, ByVal pdrAllergy As DataRowView, ByVal psStaff As String) As MySqlCommand
        ' The DataRowView values go in as they are, so a DBNull cell is stored as NULL.
        Return cmd("INSERT INTO patient_allergy (pat_id, patAllergy_herb, patAllergy_herb_chi_name, patAllergy_herb_sc_name, patAllergy_herb_eng_name, patAllergy_herb_full_pinyin, create_by, create_dt, update_by, update_dt)" &
                   " VALUES (@pat_id, @herb, @chi_name, @sc_name, @eng_name, @pinyin, @staff, NOW(), @staff, NOW())", "@pat_id", psPatID, "@herb", pdrAllergy("patAllergy_herb"), "@chi_name", pdrAllergy("patAllergy_herb_chi_name"),
                   "@sc_name", pdrAllergy("patAllergy_herb_sc_name"), "@eng_name", pdrAllergy("patAllergy_herb_eng_name"), "@pinyin", pdrAllergy("patAllergy_herb_full_pinyin"), "@staff", psStaff)
    End Function
    Public Function deleteAllergy(ByVal psPatID As String) As MySqlCommand
        ' Removes every allergy of the patient.
        Return cmd("DELETE FROM patient_allergy WHERE pat_id = @pat_id", "@pat_id", psPatID)
    End Function
#End Region
End Class
