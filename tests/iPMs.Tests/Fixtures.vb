''' <summary>HL7 messages as the patient administration system sends them, and the lab's settings.</summary>
Module Fixtures
    ''' <summary>
    ''' Builds an ADT^A01 message from CR-separated MSH, EVN, PID, PD1 and PV1 segments. Entity goes
    ''' into MSH-4 and ControlID into MSH-10, which the acknowledgment tests expect back in MSA. The
    ''' optional arguments set the PID surname, the PV1 ward, the attending clinician and the PD1 GP
    ''' code, so a test can change one field and leave the rest fixed.
    ''' </summary>
    Public Function Adt(ByVal Chart As String, ByVal ControlID As String, Optional ByVal Surname As String = "Sample", Optional ByVal Entity As String = "0000000000000",
                        Optional ByVal WardCode As String = "EDLODGE", Optional ByVal ClinicianCode As String = "12378", Optional ByVal GPCode As String = "1888A") As String
        Return "MSH|^~\&|iPM|" & Entity & "|HSE|0000000000000|20130115144933||ADT^A01|" & ControlID & "|T|2.4|||AL|NE|IRE" & vbCr &
            "EVN|A01|20130115144933" & vbCr &
            "PID|1||" & Chart & "^^^0000000000000^MRN^0000000000000|PAREG01|" & Surname & "^Jane^^^MS||19820721000000|F|||House 1^Example Road^Springfield^Co. Example^^GB^H" & vbCr &
            "PD1|||1 Example Road^GPPRC^1472|" & GPCode & "^Doe^John^^^DR^^L06" & vbCr &
            "PV1|1|I|" & WardCode & "^^^^^^^^Ward 7||||||" & ClinicianCode & "^Smith^Alan^^^DR^L030"
    End Function

    ''' <summary>A CALRITO POCT patient: entity 01 on ward W9, which is in use for POCT.</summary>
    Public Function CalritoPoctAdt(ByVal Chart As String, ByVal ControlID As String, Optional ByVal Entity As String = "01") As String
        ' Each of the three code tables gets exactly one X9 row, whose Text is the table name plus
        ' " Nine". The X9 codes therefore resolve to "gps Nine", "Wards Nine" and "Clinicians
        ' Nine", the values CalritoLooksUpCodesAndPassesPoctPatientsOn checks.
        For Each Table As String In {"gps", "Clinicians", "Wards"}
            Exec("DELETE FROM " & Table & " WHERE Code = @Code", P("@Code", "X9"))
            Exec("INSERT INTO " & Table & " (Code, Text) VALUES (@Code, @Text)", P("@Code", "X9"), P("@Text", Table & " Nine"))
        Next
        ' Deleting before the add keeps a single "Wards Nine" WARD option across runs. That option
        ' marks ward X9 as in use for application type POCT.
        Exec("DELETE FROM HL7OptionInUse WHERE ListType = @ListType AND Description = @Description", P("@ListType", "WARD"), P("@Description", "Wards Nine"))
        Call New HL7OptionInUse With {.Code = "X9", .Description = "Wards Nine", .ListType = "WARD", .ApplicationType = "POCT", .InUse = 1}.Save("", HL7OptionInUse.ESaveAction.ESaveActionAdd)
        ' Clearing the chart from the patient table and both POCT tables lets each run count and
        ' read its rows from nothing.
        For Each Table As String In {"PatientIFs", "POCTPatientTemp", "POCTPatientLive"}
            Exec("DELETE FROM " & Table & " WHERE Chart = @Chart", P("@Chart", Chart))
        Next
        ' The ward, clinician and GP codes are all X9. The surname contains spaces so the filed
        ' surname can be checked as VanDerBerg.
        Return Adt(Chart, ControlID, "Van Der Berg", Entity, "X9", "X9", "X9")
    End Function

    ''' <summary>Runs Test with INI.xml naming Lab, then puts INI.xml back.</summary>
    Public Sub WithLab(ByVal Lab As String, ByVal Test As Action)
        ' The original text is kept so that the Finally block restores INI.xml exactly, even when
        ' Test throws. This stops one test's lab from carrying over into the next test.
        Dim IniFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "INI.xml")
        Dim Original As String = File.ReadAllText(IniFile)
        Dim Ini As XElement = XElement.Parse(Original)
        Ini.Element("Lab").Value = Lab
        Ini.Save(IniFile)
        Try
            Test()
        Finally
            File.WriteAllText(IniFile, Original)
        End Try
    End Sub
End Module
