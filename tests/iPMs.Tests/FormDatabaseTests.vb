''' <summary>The form's database jobs, run as the program runs them, with a TCP client as the sender.</summary>
Module FormDatabaseTests

    ''' <summary>
    ''' Counts user tables (xtype 'U') with this name. The count is aliased n because Count reads
    ''' that column.
    ''' </summary>
    Private Function Tables(ByVal Name As String) As Long
        Return Count("SELECT count(*) n FROM sysobjects WHERE xtype = 'U' AND name = @Name", P("@Name", Name))
    End Function

    ''' <summary>
    ''' Returns 0 to 3. It returns 3 only when all three columns that the form adds exist on
    ''' PatientIFs.
    ''' </summary>
    Private Function AddedColumns() As Long
        Return Count("SELECT count(*) n FROM syscolumns WHERE id = object_id('PatientIFs') AND name IN ('eMedRenalFlag', 'Address2', 'Address3')")
    End Function

    ''' <summary>
    ''' Removes RawIPMs and the three columns so the start has to create them. It then starts on
    ''' port 70000, which is above the TCP maximum, and expects the form to show 65535 instead.
    ''' </summary>
    Public Sub StartCreatesWhatIsMissingAndListensWhereOptionsSay()
        INI.GetINI()
        Exec("IF EXISTS (SELECT * FROM sysobjects WHERE name = 'RawIPMs') DROP TABLE RawIPMs")
        For Each Column As String In {"eMedRenalFlag", "Address2", "Address3"}
            Exec("IF EXISTS (SELECT * FROM syscolumns WHERE id = object_id('PatientIFs') AND name = @Name) ALTER TABLE PatientIFs DROP COLUMN " & Column, P("@Name", Column))
        Next
        Dim Form As Form1 = StartForm(70000)
        Equal(1L, Tables("RawIPMs"), "RawIPMs tables")
        Equal(3L, AddedColumns(), "columns added to PatientIFs")
        Equal("127.0.0.1", Find(Of TextBox)(Form, "txtIP").Text, "address shown")
        Equal("65535", Find(Of TextBox)(Form, "txtPort").Text, "port shown, clamped")
        ' This passes only because the folder the test binaries run from has "Test" in its path.
        Check(Form.lblTraining.Visible, "the Test System label in a folder whose path holds Test")
        ' Connecting to 65535 shows that the server really listens on the clamped port, because
        ' the hosts list gains one entry.
        Using Host As New Sender(65535)
            WaitFor(Function() Find(Of ComboBox)(Form, "hostsComboBox").Items.Count = 1, "a host on the clamped port")
        End Using
        ' A row inserted between two starts must survive the second start. This shows the table is
        ' not recreated and the columns are not added again.
        Exec("INSERT INTO RawIPMs (Data) VALUES (@Data)", P("@Data", "kept"))
        StartForm()
        Equal(1L, Count("SELECT count(*) n FROM RawIPMs WHERE Data = @Data", P("@Data", "kept")), "rows kept in RawIPMs at the next start")
        Equal(3L, AddedColumns(), "columns at the next start")
    End Sub

    Public Sub AdtMessageIsKeptFiledAndAcknowledged()
        Dim Form As Form1 = StartForm()
        Exec("DELETE FROM PatientIFs WHERE Chart = @Chart", P("@Chart", "T100"))
        Using Host As New Sender()
            Host.Send(Adt("T100", "CTRL100"))
            Dim Ack As String = Host.ReadAck()
            ' Chr(11) is the MLLP start byte, and ReadAck returns the frame with it. MSA|CA
            ' followed by CTRL100 shows that the acknowledgment echoes the sender's control ID.
            Check(Ack IsNot Nothing AndAlso Ack.StartsWith(Chr(11) & "MSH|") AndAlso Ack.Contains(vbCr & "MSA|CA|CTRL100||"), "an acknowledgment of CTRL100, not " & Ack)
            Dim Patient = Row("SELECT * FROM PatientIFs WHERE Chart = @Chart", P("@Chart", "T100"))
            ' PatName is the surname, a space, then the forename, built from the PID name
            ' components.
            Equal("Sample Jane|Sample|Jane|F", Patient("PatName") & "|" & Patient("PatSurName") & "|" & Patient("PatForeName") & "|" & Patient("Sex"), "names and sex")
            Equal(New Date(1982, 7, 21), Patient("DoB"), "date of birth")
            Equal("House 1|Example Road|Springfield|Co. Example", Patient("Address0") & "|" & Patient("Address1") & "|" & Patient("Address2") & "|" & Patient("Address3"), "address")
            Equal("DR John Doe|Ward 7|DR Alan Smith", Patient("GP") & "|" & Patient("Ward") & "|" & Patient("Clinician"), "GP, ward and clinician")
            ' A chart filed for the first time gets eMedRenalFlag 1 and NewEntry 1.
            Equal("0000000000000|1|1", Patient("Entity") & "|" & Patient("eMedRenalFlag") & "|" & Patient("NewEntry"), "entity, eMed renal flag and new entry")
            ' Both the incoming message and the acknowledgment are stored in RawIPMs as exact
            ' strings.
            Equal(1L, Count("SELECT count(*) n FROM RawIPMs WHERE Data = @Data", P("@Data", Adt("T100", "CTRL100"))), "raw message kept")
            Equal(1L, Count("SELECT count(*) n FROM RawIPMs WHERE Data = @Data", P("@Data", Ack)), "acknowledgment kept")
            ' Item 0 of lstInfo is expected to be the acknowledgment, so the newest entry sits at
            ' the top.
            Check(Find(Of ListBox)(Form, "lstInfo").Items(0).ToString().Contains("MSA|CA|CTRL100"), "the acknowledgment shown first")

            ' Sending the same chart with a new control ID and surname updates the existing row.
            ' The chart still has one row, and NewEntry drops to 0.
            Host.Send(Adt("T100", "CTRL101", "Other"))
            Check(Host.ReadAck() IsNot Nothing, "an acknowledgment of CTRL101")
            Equal(1L, Count("SELECT count(*) n FROM PatientIFs WHERE Chart = @Chart", P("@Chart", "T100")), "rows for the chart")
            Patient = Row("SELECT * FROM PatientIFs WHERE Chart = @Chart", P("@Chart", "T100"))
            Equal("Other|0", Patient("PatSurName") & "|" & Patient("NewEntry"), "surname and new entry after the update")

            ' Each OBX repeat adds 51 characters including its CR. Fifty repeats add 2550, so the
            ' message passes 2000 characters however long the ADT part is.
            Dim Alerts As String = Adt("T100", "CTRL102") & String.Concat(Enumerable.Repeat(vbCr & "OBX|1|TX|ALERT||MRSA^^CLIN||||||A|20121011000000||", 50))
            Host.Send(Alerts)
            Check(Host.ReadAck() IsNot Nothing, "an acknowledgment of a message over 2000 characters")
            ' Only the first 2000 characters are kept, so the stored row must equal that prefix.
            Equal(1L, Count("SELECT count(*) n FROM RawIPMs WHERE Data = @Data", P("@Data", Alerts.Substring(0, 2000))), "its first 2000 characters kept")
        End Using
    End Sub

    ''' <summary>
    ''' An ORU is acknowledged and kept but files no patient. A bare MSH fragment is kept, gets no
    ''' acknowledgment, and writes an error line to the log.
    ''' </summary>
    Public Sub OtherMessagesAreKeptButFileNoPatientAndShortOnesGetNoAcknowledgment()
        StartForm()
        Exec("DELETE FROM PatientIFs WHERE Chart = @Chart", P("@Chart", "T200"))
        ' Only the message type differs from a valid ADT, so any missing patient row comes from
        ' the type.
        Dim Oru As String = Adt("T200", "CTRL200").Replace("ADT^A01", "ORU^R01")
        ' The Guid makes this run's fragment unique, so the RawIPMs count matches just this
        ' message.
        Dim Truncated As String = "MSH|^~\&|iPM|" & Guid.NewGuid().ToString("N")
        Dim LogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt")
        Using Host As New Sender()
            Host.Send(Oru)
            Check(Host.ReadAck().Contains("MSA|CA|CTRL200||"), "an acknowledgment of CTRL200")
            Equal(0L, Count("SELECT count(*) n FROM PatientIFs WHERE Chart = @Chart", P("@Chart", "T200")), "patients filed")
            Equal(1L, Count("SELECT count(*) n FROM RawIPMs WHERE Data = @Data", P("@Data", Oru)), "raw message kept")
            ' Counts the log lines that exist before the send (0 when there is no log yet), so
            ' that only new lines are searched afterwards.
            Dim Logged As Integer = If(File.Exists(LogFile), File.ReadAllLines(LogFile).Length, 0)
            Host.Send(Truncated)
            ' Waits only 2 seconds, because no acknowledgment is expected.
            Check(Host.ReadAck(2) Is Nothing, "no acknowledgment")
            Equal(1L, Count("SELECT count(*) n FROM RawIPMs WHERE Data = @Data", P("@Data", Truncated)), "short message kept")
            ' The logged error line holds the form name and the method name separated by a tab.
            Check(File.ReadAllLines(LogFile).Skip(Logged).Any(Function(l) l.Contains("Form1" & vbTab & "Parse")), "the error in ErrorLog.txt")
        End Using
    End Sub

    ''' <summary>
    ''' With the lab set to SOLRILIX, the surname is still filed but all four address fields come
    ''' out empty. The expected value is "Sample", then four separators, then the trailing "|".
    ''' </summary>
    Public Sub SolrilixFilesThePatientWithoutAnAddress()
        WithLab("SOLRILIX", Sub()
                                StartForm()
                                Exec("DELETE FROM PatientIFs WHERE Chart = @Chart", P("@Chart", "T300"))
                                Using Host As New Sender()
                                    Host.Send(Adt("T300", "CTRL300"))
                                    Check(Host.ReadAck() IsNot Nothing, "an acknowledgment")
                                End Using
                                Dim Patient = Row("SELECT * FROM PatientIFs WHERE Chart = @Chart", P("@Chart", "T300"))
                                Equal("Sample|||||", Patient("PatSurName") & "|" & Patient("Address0") & "|" & Patient("Address1") & "|" & Patient("Address2") & "|" & Patient("Address3") & "|", "surname and address")
                            End Sub)
    End Sub

    ''' <summary>
    ''' Both folder options are saved before the form starts. The POCT ADT label is only checked
    ''' once activation has loaded it.
    ''' </summary>
    Public Sub CalritoLooksUpCodesAndPassesPoctPatientsOn()
        WithLab("CALRITO", Sub()
                               Dim AdtFolder As String = NewFolder()
                               SaveOption("POCTADTFolder", AdtFolder)
                               SaveOption("iPMSLocalCopyFolder", NewFolder())
                               Dim Form As Form1 = StartForm()
                               WaitFor(Function() Find(Of Label)(Form, "lblPOCTADTFolder").Text = AdtFolder, "the POCT ADT folder loaded as the form is activated")
                               Dim Message As String = CalritoPoctAdt("T400", "CTRL400")
                               ' The ADT file's control ID is expected to be the stored
                               ' POCTNextControlID plus one. For example, a stored 41 gives a file
                               ' MSH ending |42, and no stored value gives |1.
                               Dim ControlID As Long = CLng(Val(GetOption("POCTNextControlID", "0"))) + 1
                               Using Host As New Sender()
                                   Host.Send(Message)
                                   Check(Host.ReadAck() IsNot Nothing, "an acknowledgment")
                                   Dim Patient = Row("SELECT * FROM PatientIFs WHERE Chart = @Chart", P("@Chart", "T400"))
                                   ' The X9 codes are replaced by the looked-up Text values.
                                   ' PatSurName loses its spaces, while PatName keeps them.
                                   Equal("Van Der Berg Jane|VanDerBerg|gps Nine|Wards Nine|Clinicians Nine", Patient("PatName") & "|" & Patient("PatSurName") & "|" & Patient("GP") & "|" & Patient("Ward") & "|" & Patient("Clinician"), "patient")
                                   ' Both POCT tables must hold the same patient, with the date of
                                   ' birth compared as dd/MM/yyyy.
                                   For Each Table As String In {"POCTPatientTemp", "POCTPatientLive"}
                                       Dim Poct = Row("SELECT * FROM " & Table & " WHERE Chart = @Chart", P("@Chart", "T400"))
                                       Check(Poct IsNot Nothing, "a row in " & Table)
                                       Equal("VanDerBerg|Jane|F|Wards Nine|Clinicians Nine|21/07/1982", Poct("SurName") & "|" & Poct("ForeName") & "|" & Poct("Sex") & "|" & Poct("Location") & "|" & Poct("Doctor") & "|" & Format(Poct("DoB"), "dd/MM/yyyy"), Table)
                                   Next
                                   ' The ADT file is named from the incoming control ID CTRL400
                                   ' and is expected to hold MSH, EVN, PID and PV1 lines in that
                                   ' order.
                                   Dim Lines As String() = File.ReadAllLines(Path.Combine(AdtFolder, "A0CTRL400.txt"))
                                   Equal("MSH|^~\&|||||||ADT^A01|" & ControlID, Lines(0), "MSH of the ADT file")
                                   ' Only the year of the EVN timestamp is checked, so the test
                                   ' does not depend on the time of day.
                                   Check(Lines(1).StartsWith("EVN|||" & Now.Year), "EVN with today")
                                   Equal("PID|||T400||VanDerBerg^Jane^||19820721|F||||||||", Lines(2), "PID of the ADT file")
                                   Equal("PV1|||Wards Nine||||Clinicians Nine||||||||||||", Lines(3), "PV1 of the ADT file")

                                   ' The same ward but entity 05 still files the patient, yet adds
                                   ' no POCT row. The POCT hand-off therefore depends on the
                                   ' entity as well as the ward.
                                   Host.Send(CalritoPoctAdt("T401", "CTRL401", "05"))
                                   Check(Host.ReadAck() IsNot Nothing, "an acknowledgment")
                                   Equal(1L, Count("SELECT count(*) n FROM PatientIFs WHERE Chart = @Chart", P("@Chart", "T401")), "patient of entity 05 filed")
                                   Equal(0L, Count("SELECT count(*) n FROM POCTPatientTemp WHERE Chart = @Chart", P("@Chart", "T401")), "POCT rows of entity 05")
                               End Using
                           End Sub)
    End Sub

    ''' <summary>
    ''' Changing the port saves it, shows it, and closes the old server. The client's host entry
    ''' then disappears and the status light turns red.
    ''' </summary>
    Public Sub PortAndAddressMenusSaveTheirValuesAndMoveTheServer()
        Dim Form As Form1 = StartForm()
        Dim Hosts As ComboBox = Find(Of ComboBox)(Form, "hostsComboBox")
        Using Host As New Sender()
            WaitFor(Function() Hosts.Items.Count = 1, "the host to be listed")
            ' The dialog answer is armed before the click, because PerformClick blocks inside the
            ' modal dialog until the timer answers it.
            AnswerDialog(Form, CStr(TestPort + 1))
            Menu(Form, "PortToolStripMenuItem").PerformClick()
            Equal(CStr(TestPort + 1), Find(Of TextBox)(Form, "txtPort").Text, "port shown")
            Equal(CStr(TestPort + 1), GetOption("iPMsPort", ""), "port saved")
            Equal(0, Hosts.Items.Count, "hosts once the old server closed")
            Equal(Color.Red, Form.lblsvrStatus.BackColor, "status light")
        End Using
        ' The server now accepts on TestPort + 1. Changing the address to localhost then closes
        ' that server too.
        Using Host As New Sender(TestPort + 1)
            WaitFor(Function() Hosts.Items.Count = 1, "a host on the new port")
            AnswerDialog(Form, "localhost")
            Menu(Form, "IPToolStripMenuItem").PerformClick()
            Equal(0, Hosts.Items.Count, "hosts once the server at the old address closed")
        End Using
        ' 70000 is out of range, so the port shown stays at TestPort + 1.
        AnswerDialog(Form, "70000")
        Menu(Form, "PortToolStripMenuItem").PerformClick()
        Equal(CStr(TestPort + 1), Find(Of TextBox)(Form, "txtPort").Text, "port kept after an entry out of range")

        ' A blank entry keeps the address from the previous step, which was already saved as
        ' localhost.
        AnswerDialog(Form, " ")
        Menu(Form, "IPToolStripMenuItem").PerformClick()
        Equal("localhost", Find(Of TextBox)(Form, "txtIP").Text, "address shown, kept after a blank entry")
        Equal("localhost", GetOption("iPMsIP", ""), "address saved")
        Using Host As New Sender(TestPort + 1)
            WaitFor(Function() Hosts.Items.Count = 1, "a host at the host name")
        End Using
    End Sub

    Public Sub PoctAdtFolderButtonSavesTheFolderAndActivationShowsItAgain()
        Dim Form As Form1 = StartForm()
        Dim Folder As String = NewFolder()
        ' Presetting SelectedPath means that OK in the dialog returns this folder.
        PresetFolder(Form, Folder)
        AnswerDialog(Form)
        Find(Of Button)(Form, "cmdSetPOCTADT").PerformClick()
        Equal(Folder, Find(Of Label)(Form, "lblPOCTADTFolder").Text, "folder shown")
        Equal(Folder, GetOption("POCTADTFolder", ""), "folder saved")
        PresetFolder(Form, NewFolder())
        ' Cancel is pressed with another folder preset, so the label and the option must keep the
        ' first folder.
        AnswerDialog(Form, Button:="Cancel")
        Find(Of Button)(Form, "cmdSetPOCTADT").PerformClick()
        Equal(Folder & "|" & Folder, Find(Of Label)(Form, "lblPOCTADTFolder").Text & "|" & GetOption("POCTADTFolder", ""), "folder shown and saved after a cancelled dialog")
        ' The form must have focus again before the deactivate and activate step can be observed.
        WaitFor(Function() Windows.Forms.Form.ActiveForm Is Form, "the form to have focus back from the dialog")
        ' A second form takes focus while the option changes in the database. Reactivating Form1
        ' must then reload the label from the new value.
        Dim Other As New Form, Deactivated As Boolean = False
        AddHandler Form.Deactivate, Sub() Deactivated = True
        Other.Show()
        WaitFor(Function() Deactivated, "another window to take focus")
        SaveOption("POCTADTFolder", "elsewhere")
        Form.Activate()
        WaitFor(Function() Find(Of Label)(Form, "lblPOCTADTFolder").Text = "elsewhere", "the folder shown as the form gains focus again")
    End Sub

    ''' <summary>
    ''' Reruns this test program as a child process with "exit". Main returns 3 only if the Exit
    ''' click gives control back, so exit code 0 shows that the click ended the process. The check
    ''' gives up after 60 seconds.
    ''' </summary>
    Public Sub ExitEndsTheProgram()
        Dim Child As Process = Process.Start(New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName, """" & Assembly.GetExecutingAssembly().Location & """ exit") With {.UseShellExecute = False})
        Check(Child.WaitForExit(60000), "the program to end")
        Equal(0, Child.ExitCode, "exit code (3 when Exit returned)")
    End Sub

End Module
