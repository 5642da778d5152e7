''' <summary>The rules the form's jobs rest on.</summary>
Module RuleTests

    Public Sub SaveOptionSettingUpdatesItsRowAndGetFallsBackToTheDefault()
        INI.GetINI()
        ' Removing any leftover row first lets the count below start from zero, whatever earlier
        ' runs left behind.
        Exec("DELETE FROM Options WHERE Description = @Description", P("@Description", "TestOption"))
        SaveOption("TestOption", "one")
        SaveOption("TestOption", "two")
        ' Two saves under one description must leave a single row, so the second save updated the
        ' first row rather than adding another.
        Equal(1L, Count("SELECT count(*) n FROM Options WHERE Description = @Description", P("@Description", "TestOption")), "rows")
        Equal("two", GetOption("TestOption", "default"), "saved value")
        ' An option with no row yields the default passed in, not an empty value.
        Equal("default", GetOption("NoSuchTestOption", "default"), "value of a missing option")
    End Sub

    Public Sub PatientSaveKeepsStoredWardClinicianAndGPWhenTheNewOnesAreBlank()
        INI.GetINI()
        ' Clearing chart T500 first means the first Save below starts from no stored row.
        Exec("DELETE FROM PatientIFs WHERE Chart = @Chart", P("@Chart", "T500"))
        Dim Patient As New PatientIF With {.Chart = "T500", .PatName = "First", .SurName = "S", .ForeName = "F", .Sex = "M", .DoB = #1/2/1990#,
            .Ward = "Ward", .Clinician = "Clinician", .GP = "GP", .Address0 = "", .Address1 = "", .Address2 = "", .Address3 = "", .Entity = "01"}
        Patient.Save()
        ' Blanking these three before the second save checks that empty values do not overwrite
        ' what is already stored.
        Patient.Ward = ""
        Patient.Clinician = ""
        Patient.GP = ""
        Patient.PatName = "Second"
        Patient.Save()
        Dim Stored = Row("SELECT * FROM PatientIFs WHERE Chart = @Chart", P("@Chart", "T500"))
        Equal("Second", Stored("PatName"), "name")
        ' The name changed but ward, clinician and GP kept their first values, so only non-blank
        ' ones replace stored data.
        Equal("Ward|Clinician|GP", Stored("Ward") & "|" & Stored("Clinician") & "|" & Stored("GP"), "ward, clinician and GP")
        Equal(#1/2/1990#, Stored("DoB"), "date of birth")
    End Sub

    Public Sub PoctSaveStoresNullForAnInvalidDateOfBirthAndUpdatesByChart()
        INI.GetINI()
        Exec("DELETE FROM POCTPatientTemp WHERE Chart = @Chart", P("@Chart", "T600"))
        Exec("DELETE FROM POCTPatientLive WHERE Chart = @Chart", P("@Chart", "T600"))
        ' A date of birth that cannot be read as a date must reach the table as NULL rather than
        ' fail the save.
        Dim Patient As New POCTPatient With {.Chart = "T600", .Surname = "S", .DateOfBirth = "not a date"}
        Patient.Save("Temp")
        Check(IsDBNull(Row("SELECT DoB FROM POCTPatientTemp WHERE Chart = @Chart", P("@Chart", "T600"))("DoB")), "a NULL date of birth")
        Patient.Save("Live")
        Dim Folder As String = NewFolder()
        ' Reflection points the program's POCTADTFolder field at a fresh folder, so SendToADT
        ' writes its file where the test can read it.
        Program.GetType("iPMs.Module1").GetField("POCTADTFolder").SetValue(Nothing, Folder)
        Program.GetType("iPMs.POCTSend").GetMethod("SendToADT").Invoke(Nothing, {"T600", "A01", "600"})
        ' The third line of the written file is the PID segment, and its date of birth field stays
        ' empty.
        Equal("PID|||T600||S^^|||||||||||", File.ReadAllLines(Path.Combine(Folder, "A0600.txt"))(2), "PID sent with no date of birth")
        ' This day-first string is read as 21 July 1982, as the check below requires.
        Patient.DateOfBirth = "21/07/1982"
        Patient.Save("Temp")
        ' Saving again under chart T600 updates the existing row instead of adding a second one.
        Equal(1L, Count("SELECT count(*) n FROM POCTPatientTemp WHERE Chart = @Chart", P("@Chart", "T600")), "rows")
        Equal(New Date(1982, 7, 21), Row("SELECT DoB FROM POCTPatientTemp WHERE Chart = @Chart", P("@Chart", "T600"))("DoB"), "date of birth")
    End Sub

End Module
