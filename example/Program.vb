'Saves a patient in the new database under a new ID and prints what readPatData returns for it
Module Program
    Function Main() As Integer
        Dim oPatient As New DLL_Patient.clsPatient("en", 0)
        Dim sPatID As String = oPatient.generateID
        If Not oPatient.insertPatRecord_MySQL(False, sPatID, "陳大文", "Chan Tai Man", "", "M", "1980/01/02", "A123456(7)", "N", "91234567", "", "1 Nathan Road", "", "example", Nothing, Nothing, "", "", False) Then
            Console.WriteLine("The patient was not saved: see ErrorLog.txt")
            Return 1
        End If
        Dim oRow As DataRowView = oPatient.readPatData(sPatID)(0)
        For Each sColumn As String In {"pat_id", "pat_chi_name", "pat_eng_name", "pat_sex", "pat_dob", "pat_hkid", "pat_hkid_d", "pat_tel_1_d", "pat_addr"}
            Console.WriteLine(sColumn & ": " & oRow(sColumn).ToString)
        Next
        Return 0
    End Function
End Module
