''' <summary>The local copy folder, joined like the POCT ADT folder.</summary>
Module LocalCopyTests

    ''' <summary>
    ''' Saves the local copy folder through the dialog and checks that Cancel keeps it. It then
    ''' restarts the form and expects a CALRITO POCT message to be copied under the folder.
    ''' </summary>
    Public Sub LocalCopyFolderIsSavedAndCalritoPoctMessagesAreCopiedUnderIt()
        WithLab("CALRITO", Sub()
                               Dim Form As Form1 = StartForm()
                               Dim Folder As String = NewFolder()
                               PresetFolder(Form, Folder)
                               AnswerDialog(Form)
                               Find(Of Button)(Form, "cmdSetLocalCopy").PerformClick()
                               Equal(Folder, GetOption("iPMSLocalCopyFolder", ""), "folder saved")
                               PresetFolder(Form, NewFolder())
                               AnswerDialog(Form, Button:="Cancel")
                               Find(Of Button)(Form, "cmdSetLocalCopy").PerformClick()
                               Equal(Folder & "|" & Folder, Find(Of Label)(Form, "lblLocalCopy").Text & "|" & GetOption("iPMSLocalCopyFolder", ""), "folder shown and saved after a cancelled dialog")
                               ' Gives the POCT ADT file a fresh folder to be written to.
                               SaveOption("POCTADTFolder", NewFolder())
                               ' Closing the first form's server frees TestPort for the restarted
                               ' form.
                               Form.svr.Close()
                               Dim Restarted As Form1 = StartForm()
                               WaitFor(Function() Find(Of Label)(Restarted, "lblLocalCopy").Text = Folder, "the folder loaded as the form is activated")
                               Dim Message As String = CalritoPoctAdt("T700", "CTRL700")
                               Using Host As New Sender()
                                   Host.Send(Message)
                                   Check(Host.ReadAck() IsNot Nothing, "an acknowledgment")
                               End Using
                               ' The copy goes under year, month name, then the weekday name, an
                               ' underscore and the two-digit day, for example Tuesday_05. The
                               ' names follow the current culture.
                               Dim DayFolder As String = Path.Combine(Folder, CStr(Now.Year), MonthName(Now.Month), Now.ToString("dddd_dd"))
                               Dim Copies As String() = Directory.GetFiles(DayFolder, "*.HL7")
                               Equal(1, Copies.Length, "copies")
                               ' The copy must match the message text exactly, without the MLLP
                               ' framing bytes.
                               Equal(Message, File.ReadAllText(Copies(0)), "copy")
                           End Sub)
    End Sub

End Module
