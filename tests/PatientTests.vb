'The jobs of clsPatient against the tcma database. Test rows have IDs starting with ZT or the staff zt_staff, and are removed before and after each test.
Public Class PatientTests
    Implements IDisposable
    ''' <summary>
    ''' The key used for encrypting and reading test patients; rows saved with one key read back as
    ''' plain text only with the same key.
    ''' </summary>
    Const KEY As String = "test key"
    Const STAFF As String = "zt_staff"
    Private ReadOnly oPat As New clsPatient("en", 0)
    ''' <summary>
    ''' Built with the extra "0" argument; the tests use it for the old-database save and read paths
    ''' and compare it against oPat.
    ''' </summary>
    Private ReadOnly oOld As New clsPatient("en", 0, "0")
    ''' <summary>
    ''' Has no transaction, so every statement on it runs on its own connection and commits at once.
    ''' </summary>
    Private ReadOnly oDB As New clsDB

    Public Sub New()
        ' xUnit builds a fresh instance for each test and disposes it afterwards, so this call
        ' removes rows left over from an earlier failed run before the test starts.
        Dispose()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 'zt%' covers the staff names used below (zt_staff, zt_staff2, zt_b), while estates and
        ' buildings are matched only by exact create_by, since those tests save them as zt_staff.
        For Each sSQL As String In {"DELETE FROM patient WHERE pat_id LIKE 'ZT%' OR create_by LIKE 'zt%'", "DELETE FROM patient_contact WHERE pat_id LIKE 'ZT%'", "DELETE FROM patient_allergy WHERE pat_id LIKE 'ZT%'",
                                    "DELETE FROM registration WHERE pat_id LIKE 'ZT%'", "DELETE FROM patient_collection WHERE pat_id LIKE 'ZT%'", "DELETE FROM estate WHERE create_by = 'zt_staff'", "DELETE FROM building WHERE create_by = 'zt_staff'"}
            Assert.True(oDB.bExNonQuery(sSQL))
        Next
    End Sub
    Private Function bSaveNew(ByVal psID As String, ByVal psEngName As String, Optional ByVal psHKID As String = "A123456(7)", Optional ByVal pdvContact As DataView = Nothing, Optional ByVal pdvAllergy As DataView = Nothing, Optional ByVal pbDisable As Boolean = False) As Boolean
        ' The trailing KEY selects the new-database save; reference "1", other reference "friend"
        ' and second phone "1234" are what later tests read back.
        Return oPat.insertPatRecord_MySQL(False, psID, "陳大文", psEngName, "", "M", "1980/01/02", psHKID, "N", "91234567", "1234", "1 Nathan Road", "", STAFF, pdvContact, pdvAllergy, "1", "friend", pbDisable, KEY)
    End Function
    Private Function bSaveOld(ByVal psID As String, ByVal psEngName As String, Optional ByVal psHKID As String = "A123456(7)", Optional ByVal pdvContact As DataView = Nothing, Optional ByVal pdvAllergy As DataView = Nothing) As Boolean
        ' The old-database save takes no reference, other reference, disable flag or second phone.
        Return oOld.insertPatRecord(psID, "陳大文", psEngName, "M", "1980/01/02", psHKID, "N", "91234567", "", "1 Nathan Road", "", STAFF, pdvContact, pdvAllergy, KEY)
    End Function
    'parrRows: contact patient ID, relation in English, ...
    Private Function dvContact(ByVal ParamArray parrRows() As String) As DataView
        ' readPatContact("") is used only for its columns; each added row fills just the contact
        ' ID and the English relation name, and the save is expected to find the rest.
        Dim dv As DataView = oPat.readPatContact("")
        For i As Integer = 0 To parrRows.Length - 2 Step 2
            Dim dr As DataRow = dv.Table.NewRow
            dr("patContact_pat_id") = parrRows(i)
            dr("rel_name_en") = parrRows(i + 1)
            dv.Table.Rows.Add(dr)
        Next
        Return dv
    End Function
    Private Function dvAllergy(ByVal ParamArray parrHerbs() As String) As DataView
        ' Likewise only the herb code is set on each allergy row.
        Dim dv As DataView = oPat.readPatAllergy("")
        For Each sHerb As String In parrHerbs
            Dim dr As DataRow = dv.Table.NewRow
            dr("patAllergy_herb") = sHerb
            dv.Table.Rows.Add(dr)
        Next
        Return dv
    End Function
    Private Function values(ByVal pdv As DataView, ByVal psColumn As String) As String()
        Return pdv.Cast(Of DataRowView).Select(Function(dr) dr(psColumn).ToString).ToArray
    End Function
    Private Function ids(ByVal pdv As DataView) As String()
        ' Keeps only test IDs, so other patients in the shared database do not change the expected
        ' arrays.
        Return values(pdv, "pat_id").Where(Function(s) s.StartsWith("ZT")).ToArray
    End Function
    Private Sub addRegistrations()
        ' Two registrations (S1 in January, S2 in February 2026) and one booking (S3 in 2027), so
        ' the latest registration's staff member is S2 and the booking is never counted as one.
        Assert.True(oDB.bExNonQuery("INSERT INTO registration (pat_id, staff_id, reg_start_time, reg_end_time, reg_booking) VALUES ('ZT1', 'S1', '2026-01-01 10:00', '2026-01-01 10:15', 0), " &
                                    "('ZT1', 'S2', '2026-02-01 10:00', '2026-02-01 10:30', 0), ('ZT1', 'S3', '2027-01-01 09:00', '2027-01-01 09:30', 1)"))
    End Sub

    <Fact> Public Sub getSetting_givesTheRowsOfTheSetting()
        Dim dt As DataTable = oPat.getSetting("data_collection")
        ' Depends on the database holding exactly one data_collection setting, with value "1".
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("1", dt.Rows(0)("setting_value"))
    End Sub

    <Fact> Public Sub gridColumns_inEachLanguage()
        For Each sLang As String In {"tc", "sc", "en"}
            Dim oLang As New clsPatient(sLang, 0)
            Dim grd As New DataGridView
            oLang.addPatientListColumn(grd)
            ' The simplified-Chinese list is expected to have one more column than the other two
            ' languages.
            Assert.Equal(If(sLang = "sc", 26, 25), grd.Columns.Count)
            Assert.Equal("pat_hkid_d", grd.Columns(5).DataPropertyName)
            Assert.Equal({"身份證號碼", "身分证号码", "Doc. No."}(Array.IndexOf({"tc", "sc", "en"}, sLang)), grd.Columns(5).HeaderText)
            Assert.False(grd.Columns(4).Visible)
            grd = New DataGridView
            Dim arrRel() As String = oLang.readRelName
            oLang.addContactColumn(grd, arrRel)
            Dim colRel As DataGridViewComboBoxColumn = grd.Columns.OfType(Of DataGridViewComboBoxColumn).Single
            Assert.Equal("rel_name_" & sLang, colRel.DataPropertyName)
            Assert.Equal(arrRel, colRel.Items.Cast(Of String).ToArray)
            grd = New DataGridView
            oLang.addContactPatientListColumn(grd)
            Assert.Equal(25, grd.Columns.Count)
            grd = New DataGridView
            oLang.addAllergyColumn(grd)
            Assert.Equal("patAllergy_herb", grd.Columns(0).DataPropertyName)
            grd = New DataGridView
            oLang.addBookingColumn(grd)
            Assert.Equal("HH:mm", grd.Columns(9).DefaultCellStyle.Format)
        Next
    End Sub

    <Fact> Public Sub isValid_dateNameAndPatID()
        Assert.True(oPat.isValidDate("2000/01/31"))
        Assert.False(oPat.isValidDate("31/01/2000"))
        Assert.False(oPat.isValidDate((Now.Year + 1) & "/01/01"))
        Assert.False(oPat.isValidDate("2000/13/45"))
        Assert.True(oPat.isValidName("陳"))
        Assert.False(oPat.isValidName("  "))
        Assert.True(bSaveNew("ZT1", "Chan"))
        ' Expected codes: blank gives 1, "ZT1" (saved just above) gives 2, "ZT-2" gives 3, and
        ' "ZT_2" gives 0.
        Assert.Equal({1, 2, 3, 0}, (From s In {" ", "ZT1", "ZT-2", "ZT_2"} Select oPat.isValidPatID(New TextBox With {.Text = s})).ToArray)
    End Sub

    <Fact> Public Sub isValidHKID_onOldAndNewDatabase()
        Assert.True(bSaveNew("ZT1", "Chan", "C222222(2)"))
        Assert.True(bSaveOld("ZT3", "Wong", "D333333(3)"))
        For Each oCase In {Tuple.Create(oPat, "C222222(2)", "ZT1"), Tuple.Create(oOld, "D333333(3)", "ZT3")}
            ' 2 when another patient (ZT9 is not the owner) already has the number, 0 when the
            ' only match is the patient itself, 1 for blank, and 0 for "N/A".
            Assert.Equal(2, oCase.Item1.isValidHKID(oCase.Item2, "ZT9", KEY))
            Assert.Equal(0, oCase.Item1.isValidHKID(oCase.Item2, oCase.Item3, KEY))
            Assert.Equal(1, oCase.Item1.isValidHKID(" ", "ZT9", KEY))
            Assert.Equal(0, oCase.Item1.isValidHKID("N/A", "ZT9", KEY))
        Next
    End Sub

    <Fact> Public Sub countAge_fromDateOfBirth()
        ' Element 0 is whole years, so a birthday exactly 30 years ago gives 30, and one day later
        ' gives 29. Element 1 is 2 for a future date and 1 for a date 200 years back.
        Assert.Equal(30, oPat.countAge(Today.AddYears(-30))(0))
        Assert.Equal(29, oPat.countAge(Today.AddYears(-30).AddDays(1))(0))
        Assert.Equal(2, oPat.countAge(Today.AddYears(1))(1))
        Assert.Equal(1, oPat.countAge(Today.AddYears(-200))(1))
    End Sub

    <Fact> Public Sub encryptData_perCharacterAndBack()
        Dim sData As String = oPat.getEncryptData("陳A", KEY)
        ' Two characters give two space-separated parts, and the same text and key give the same
        ' result each time.
        Assert.Equal(2, sData.Trim.Split(" "c).Length)
        Assert.Equal(sData, oPat.getEncryptData("陳A", KEY))
        Assert.Equal("陳A", oPat.getDescryptData(sData, KEY))
        Assert.NotEqual("陳A", oPat.getDescryptData(sData, "other key"))
    End Sub

    <Fact> Public Sub bLastCMP_isTheLastConsultingStaff()
        addRegistrations()
        ' A patient with no registrations passes for any staff member; for ZT1 only S2, the latest
        ' non-booking, passes.
        Assert.True(oPat.bLastCMP("ZT9", "S1"))
        Assert.True(oPat.bLastCMP("ZT1", "S2"))
        Assert.False(oPat.bLastCMP("ZT1", "S1"))
        Assert.False(oPat.bLastCMP("ZT1", "S3"))
    End Sub

    <Fact> Public Sub generateID_givesAFreeID()
        Dim sID As String = oPat.generateID
        Assert.NotEqual("", sID)
        ' A fresh ID must match no patient, disabled ones included.
        Assert.Equal(0, oPat.readPatData(sID, KEY, "", True).Count)
        Assert.True(bSaveNew(sID, "Chan"))
        Assert.NotEqual(sID, oPat.generateID)
    End Sub

    <Fact> Public Sub lookUpLists()
        Assert.Contains("父親", New clsPatient("tc", 0).readRelName)
        Assert.Contains("Father", oPat.readRelName)
        For Each dv As DataView In {oPat.readPayGrp, oPat.readPatReferal, oPat.getArea, oPat.getEstate, oPat.getBuilding}
            Assert.True(dv.Count > 0)
        Next
    End Sub

    <Fact> Public Sub readPatData_newDatabase_allOneFilterAndMasks()
        Assert.True(bSaveNew("ZT1", "Chan Tai Man", "N/A"))
        Assert.True(bSaveNew("ZT2", "Lee Siu Ming", pbDisable:=True))
        ' ZT2 was saved disabled, so it appears only when the fourth argument shows all patients.
        Assert.Equal({"ZT1"}, ids(oPat.readPatData("", KEY)))
        Assert.Equal({"ZT1", "ZT2"}, ids(oPat.readPatData("", KEY, "", True)))
        Assert.Equal({"ZT1"}, ids(oPat.readPatData("", KEY, "Tai Man")))
        ' "9123456" matches both patients through the shared first phone number.
        Assert.Equal({"ZT1", "ZT2"}, ids(oPat.readPatData("", KEY, "9123456", True)))
        Dim dr As DataRowView = oPat.readPatData("ZT2", KEY, "", True)(0)
        ' The masks keep the first four characters: "A123456(7)" becomes "A123******" and
        ' "91234567" becomes "9123****", while "1234" stays as it is.
        Assert.Equal({"陳大文", "Lee Siu Ming", "A123456(7)", "A123******", "9123****", "1234"}, {dr("pat_chi_name"), dr("pat_eng_name"), dr("pat_hkid"), dr("pat_hkid_d"), dr("pat_tel_1_d"), dr("pat_tel_2_d")})
        ' The document number "N/A" gives an empty mask.
        Assert.Equal("", oPat.readPatData("ZT1", KEY)(0)("pat_hkid_d"))
        Assert.Equal("Chan Tai Man", oPat.drPatInfo("ZT1", KEY)("pat_eng_name"))
        ' drPatInfo is expected to give Nothing for an unknown ID.
        Assert.Null(oPat.drPatInfo("ZT9", KEY))
    End Sub

    <Fact> Public Sub readPatData_oldDatabase_decryptsAndFindsByEncryptedName()
        Assert.True(bSaveOld("ZT3", "Wong Siu Keung"))
        Assert.True(bSaveOld("ZT4", "Lee Siu Ming"))
        ' The filter is encrypted with getEncryptData first, as old rows store it. "SIU K" matches
        ' only Wong Siu Keung, because Lee Siu Ming has no "K" after "SIU ".
        Dim dv As DataView = oOld.readPatData("", KEY, oOld.getEncryptData("SIU K", KEY))
        Assert.Equal({"ZT3"}, ids(dv))
        Assert.Equal({"陳大文", "Wong Siu Keung", "A123******"}, {dv(0)("pat_chi_name"), dv(0)("pat_eng_name"), dv(0)("pat_hkid_d")})
    End Sub

    <Fact> Public Sub readPatContactAndAllergy_byPatientAndFilter()
        Assert.True(bSaveNew("ZT1", "Chan", pdvContact:=dvContact("ZT2", "Father", "ZT3", "Spouse"), pdvAllergy:=dvAllergy("Herb A", "Herb B")))
        Dim dv As DataView = oPat.readPatContact("ZT1", "ZT3")
        Assert.Equal(1, dv.Count)
        ' The relation was given only in English and is expected to read back with its
        ' traditional-Chinese name as well.
        Assert.Equal({"配偶", "Spouse"}, {dv(0)("rel_name_tc"), dv(0)("rel_name_en")})
        Assert.Equal(2, oPat.readPatContact("ZT1").Count)
        Assert.Equal(2, oPat.readPatAllergy("ZT1").Count)
        Assert.Equal(1, oPat.readPatAllergy("ZT1", "Herb B").Count)
        ' Both saved contacts got mirrors; deleting ZT3's link to ZT1 must leave ZT2's mirror in
        ' place.
        Assert.True(oPat.deleteRelatePatContact("ZT3", "ZT1"))
        Assert.Equal({0, 1}, {oPat.readPatContact("ZT3").Count, oPat.readPatContact("ZT2").Count})
    End Sub

    <Fact> Public Sub readRegReord_registrationsOrBookings()
        Assert.True(bSaveNew("ZT1", "Chan"))
        addRegistrations()
        Dim dv As DataView = oPat.readRegReord("ZT1", False, KEY)
        Assert.Equal({"S2", "S1"}, values(dv, "staff_id"))
        Assert.Equal({"陳大文", "A123456(7)"}, {dv(0)("pat_chi_name"), dv(0)("pat_hkid")})
        dv = oPat.readRegReord("ZT1", True, KEY)
        Assert.Equal("S3", dv(0)("staff_id"))
        ' Bookings come back on their own, with the end time as a Date.
        Assert.Equal(New Date(2027, 1, 1, 9, 30, 0), dv(0)("reg_end_time"))
    End Sub

    <Fact> Public Sub saveOld_contactsMirroredAllergiesAndCounter()
        Assert.True(bSaveOld("ZT2", "Lee"))
        ' A new clsDB per read, so mlLastKey from one read cannot raise the next and the
        ' difference shows exactly one increase.
        Dim lCounter As Long = CLng(New clsDB().sGetPrimaryKey("pat_id"))
        Assert.True(bSaveOld("ZT1", "Chan", pdvContact:=dvContact("ZT2", "Father", "ZT3", "Spouse"), pdvAllergy:=dvAllergy("Herb A")))
        Assert.Equal(lCounter + 1, CLng(New clsDB().sGetPrimaryKey("pat_id")))
        ' A patient saved through the old path does not read back as the plain name through the
        ' key.
        Assert.NotEqual("陳大文", oPat.readPatData("ZT1", KEY)(0)("pat_chi_name"))
        Assert.Equal("父親", oPat.readPatContact("ZT1")(0)("rel_name_tc"))
        Dim drMirror As DataRowView = oPat.readPatContact("ZT2")(0)
        ' The mirror row on ZT2 carries ZT1's name and phone.
        Assert.Equal({"ZT1", "陳大文", "91234567"}, {drMirror("patContact_pat_id"), drMirror("patContact_pat_name_tc"), drMirror("patContact_pat_tel")})
        'One contact removed; then all allergies removed
        Assert.True(oOld.processPatContact(dvContact("ZT2", "Father"), "ZT1", "陳大文", "Chan", "91234567", "", STAFF))
        Assert.True(oOld.updatePatRecord("ZT1", "陳大文", "Chan", "M", "1980/01/02", "A123456(7)", "N", "91234567", "", "", "", STAFF, Nothing, dvAllergy(), KEY))
        Assert.Equal({1, 0, 0}, {oPat.readPatContact("ZT2").Count, oPat.readPatContact("ZT3").Count, oPat.readPatAllergy("ZT1").Count})

        ' An empty contact view removes every contact and mirror, and the allergy list is replaced
        ' rather than added to.
        Assert.True(oOld.updatePatRecord("ZT1", "陳大文", "Chan Tai Man", "M", "1980/01/02", "A123456(7)", "N", "91234567", "", "", "", STAFF, dvContact(), dvAllergy("Herb B"), KEY))
        Assert.Equal("Chan Tai Man", oOld.readPatData("ZT1", KEY)(0)("pat_eng_name"))
        Assert.Equal(0, oPat.readPatContact("ZT1").Count)
        Assert.Equal(0, oPat.readPatContact("ZT2").Count)
        Assert.Equal({"Herb B"}, values(oPat.readPatAllergy("ZT1"), "patAllergy_herb"))
    End Sub

    <Fact> Public Sub saveNew_referenceDisableAndUpdateStamps()
        Assert.True(bSaveNew("ZT2", "Lee"))
        Assert.True(bSaveNew("ZT1", "Chan", pdvContact:=dvContact("ZT2", "Mother"), pdvAllergy:=dvAllergy("Herb A")))
        Dim dr As DataRowView = oPat.readPatData("ZT1", KEY)(0)
        ' The new path stores the reference, other reference and disable flag that the old path
        ' leaves out.
        Assert.Equal({"陳大文", "1", "friend", False}, {dr("pat_chi_name"), dr("pat_ref"), dr("pat_ref_other"), dr("pat_disable")})
        Assert.Equal(1, oPat.readPatContact("ZT2", "ZT1").Count)
        Dim oRaw As New clsDB("SELECT pat_chi_name FROM patient WHERE pat_id = 'ZT1'")
        ' The raw column holds ciphertext, not the name.
        Assert.NotEqual("陳大文", oRaw.DataTable.Rows(0)(0))

        Assert.True(oPat.updatePatRecord_MySQL("ZT1", "陳小文", "Chan", "", "M", "1980/01/02", "A123456(7)", "N", "91234567", "", "", "", "zt_staff2", dvContact(), dvAllergy(), "2", "", True, KEY))
        Dim drNew As DataRowView = oPat.readPatData("ZT1", KEY, "", True)(0)
        ' The update must keep create_by and create_dt from the insert while setting update_by to
        ' the new staff member.
        Assert.Equal({"陳小文", "2", True, STAFF, dr("create_dt"), "zt_staff2"}, {drNew("pat_chi_name"), drNew("pat_ref"), drNew("pat_disable"), drNew("create_by"), drNew("create_dt"), drNew("update_by")})
        Assert.Equal(0, oPat.readPatContact("ZT1").Count + oPat.readPatContact("ZT2").Count + oPat.readPatAllergy("ZT1").Count)
    End Sub

    <Fact> Public Sub deletePatInfo_removesThePatient()
        Assert.True(bSaveNew("ZT1", "Chan"))
        Assert.True(oPat.deletePatInfo("ZT1"))
        Assert.Equal(0, oPat.readPatData("ZT1", KEY, "", True).Count)
    End Sub

    <Fact> Public Sub insertEstateAndBuilding_fromRows()
        Dim dtEstate As DataTable = oPat.getEstate.Table.Clone
        ' The first value is Nothing, leaving the first column without a value; 1 and the name
        ' fill the next two columns.
        dtEstate.Rows.Add(Nothing, 1, "ZT Estate")
        ' An empty view must still succeed, through the "DO 0" statement.
        Assert.True(oPat.insertEstate(dtEstate.Clone.DefaultView, STAFF))
        Assert.True(oPat.insertEstate(dtEstate.DefaultView, STAFF))
        Dim dtBuilding As DataTable = oPat.getBuilding.Table.Clone
        dtBuilding.Rows.Add(Nothing, 1, "ZT Block")
        Assert.True(oPat.insertBuilding(dtBuilding.DefaultView, STAFF))
        Assert.Equal(STAFF, oPat.getEstate.Table.Select("estate_name = 'ZT Estate'").Single()("create_by"))
        Assert.Equal(STAFF, oPat.getBuilding.Table.Select("building_name = 'ZT Block'").Single()("create_by"))
    End Sub

    <Fact> Public Sub SaveCollectionStatement_insertsThenUpdates()
        Assert.True(oPat.SaveCollectionStatement(True, "ZT1", 1, "L1", STAFF))
        ' A second call for the same patient is expected to update the row: consent, location and
        ' update_by change, while create_by stays.
        Assert.True(oPat.SaveCollectionStatement(True, "ZT1", 0, "L2", "zt_b"))
        ' With False as the first argument nothing is expected to be written for ZT2, so only
        ' ZT1's row remains.
        Assert.True(oPat.SaveCollectionStatement(False, "ZT2", 1, "L1", STAFF))
        Dim dt As DataTable = New clsDB("SELECT * FROM patient_collection WHERE pat_id LIKE 'ZT%'").DataTable
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal({"ZT1", "0", "L2", STAFF, "zt_b"}, {"pat_id", "pat_consent", "location_id", "create_by", "update_by"}.Select(Function(s) dt.Rows(0)(s).ToString).ToArray)
    End Sub
End Class
