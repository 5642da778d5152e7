''' <summary>
''' Runs an HL7 listener window. The MessageServer in svr raises events that drive everything. Each
''' received message is logged to the on-screen list, stored as raw data, handed to DoParse, and
''' answered with an ACK built from the message's control ID. Connection events keep the host combo
''' box and the hosts list in step and colour the status label. Menu items and folder buttons change
''' the listening address, port and folder settings, and they persist them through OptionSettings.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Because svr is declared WithEvents, assigning a new MessageServer to it (on load, or after
    ''' an IP or port change) moves the Handles-bound event handlers to the new instance, so they
    ''' keep working.
    ''' </summary>
    Public WithEvents svr As New NetAcquireSocket.MessageServer()

    ''' <summary>
    ''' Mirrors the hosts in hostsComboBox: entries are added on accept and removed on close.
    ''' </summary>
    Private ReadOnly hosts As List(Of NetAcquireSocket.HostInfo) = New List(Of NetAcquireSocket.HostInfo)
    ''' <summary>
    ''' Shows the message as incoming ("&lt;") before parsing, so it is listed even if Parse then
    ''' fails.
    ''' </summary>
    Private Sub server_MessageReceived(sender As Object, e As NetAcquireSocket.MessageReceivedEventArgs) Handles svr.MessageReceived
        Me.UpdateInfo(e.Message, "<")
        Parse(e.Message)
    End Sub

    ''' <summary>
    ''' Splits on "|", and Temp(9) is the message control ID, because the MSH field separator counts
    ''' as field 1. For the debug sample message, Temp(9) is "24923800". If a message has fewer than
    ''' ten fields, indexing throws, so the error is logged and no ACK is sent.
    ''' </summary>
    Sub Parse(ByVal s As String)

        ' Framed with Chr(11) at the start and Chr(28) followed by CR at the end, as in MLLP.
        ' MSA|CA echoes the received control ID so the sender can match the acknowledgement.
        Dim AckMessage As String

10:     Try
20:         Dim rd As New RawData
30:         rd.Data = s
40:         rd.Save()
50:         Dim Temp() = Split(s, "|")
60:         Dim MessageID As String = Temp(9)
70:         Dim myGUID As Guid = Guid.NewGuid()
            ' Uses a fresh GUID with its dashes removed (32 hex characters) as this ACK's own
            ' control ID.
            Dim GUIDString As String = Replace(myGUID.ToString(), "-", "")

            ' parse out data
80:         DoParse(s)
90:         AckMessage = Chr(11) & "MSH|^~\&|NetAcquire|" & LabName & "|iPM||" & Format(Now(), "yyyyMMddHHmmss") & "||ACK|" & GUIDString & "|T|2.3|||NE|NE|||" & vbCr & "MSA|CA|" & MessageID & "||" & Chr(28) & vbCr
100:        Me.svr.Send(AckMessage)
110:        UpdateInfo(AckMessage, ">")
120:        rd = New RawData
130:        rd.Data = AckMessage
140:        rd.Save()
150:
        Catch ex As Exception
160:        Dim ErrorDescription = Err.Description
170:        Dim ErrorLine = Erl()
180:        ErrorLog.LogError("Form1", "Parse", ErrorLine, ErrorDescription, "", "")
190:
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the combo box selection sensible after the selected host leaves. With three hosts and
    ''' index 2 selected, the count drops to 2, which equals selectedIndex, so index 1 is selected.
    ''' With index 0 selected, the count becomes 2 and index 0 now holds the next host. With no
    ''' hosts left, nothing is selected. The status label turns red on any close, even if other
    ''' hosts remain connected.
    ''' </summary>
    Private Sub server_ConnectionClosed(sender As Object, e As NetAcquireSocket.ConnectionEventArgs) Handles svr.ConnectionClosed
10:     Try
20:         Dim host = e.Host
30:         Dim selectedIndex = hostsComboBox.SelectedIndex
40:         Dim selectedHost = host.Equals(hostsComboBox.SelectedItem)
50:         hostsComboBox.Items.Remove(host)
60:         Me.UpdateInfo(String.Format("Connection from {0} closed", host), "!")
70:         hosts.Remove(host)
80:         If selectedHost Then
90:             Dim cnt = hostsComboBox.Items.Count
                ' When no hosts remain there is nothing to select, so this branch does nothing.
                If cnt = 0 Then
100:
                ElseIf cnt = selectedIndex Then
110:                hostsComboBox.SelectedIndex = selectedIndex - 1
120:
                Else
130:                hostsComboBox.SelectedIndex = selectedIndex
140:
                End If
            End If
150:        lblsvrStatus.BackColor = Color.Red
160:
        Catch ex As Exception
170:        Dim ErrorDescription = Err.Description
180:        Dim ErrorLine = Erl()
190:        ErrorLog.LogError("Form1", "server_ConnectionClosed", ErrorLine, ErrorDescription, "", "")
200:
        End Try
    End Sub

    ''' <summary>
    ''' The first connected host becomes the selected item; later arrivals leave the current
    ''' selection alone.
    ''' </summary>
    Private Sub server_ConnectionAccepted(sender As Object, e As NetAcquireSocket.ConnectionEventArgs) Handles svr.ConnectionAccepted
10:     Try
20:         Dim host = e.Host
30:         hostsComboBox.Items.Add(host)
40:         If hostsComboBox.SelectedItem Is Nothing Then
50:             hostsComboBox.SelectedIndex = 0
60:
            End If
70:         hosts.Add(host)
80:         Me.UpdateInfo("Connection accepted from " + host.ToString(), "!")
90:         lblsvrStatus.BackColor = Color.Lime
100:
        Catch ex As Exception
110:        Dim ErrorDescription = Err.Description
120:        Dim ErrorLine = Erl()
130:        ErrorLog.LogError("Form1", "server_ConnectionAccepted", ErrorLine, ErrorDescription, "", "")
140:
        End Try
    End Sub

    ''' <summary>
    ''' Inserts at index 0, so the newest entry is on top, then trims from the bottom to keep at
    ''' most 50 entries. "&lt;" and "&gt;" are both shown as "Message" but only while a host is
    ''' listed; otherwise every entry is shown as "Info".
    ''' </summary>
    Public Sub UpdateInfo(ByVal Message As String, Direction As String)
10:     Try
20:         Dim DateString As String = Format(Now(), "dd/MM/yy HH:mm:ss")
30:         If hostsComboBox.Items.Count > 0 Then
50:             If Direction = "<" Then
60:                 Me.lstInfo.Items.Insert(0, String.Format("{0} Message: {1}", DateString, Message))
70:
                ElseIf Direction = ">" Then
80:                 Me.lstInfo.Items.Insert(0, String.Format("{0} Message: {1}", DateString, Message))
90:
                Else
100:                Me.lstInfo.Items.Insert(0, String.Format("{0} Info: {1}", DateString, Message))
110:
                End If
120:
            Else
130:            Me.lstInfo.Items.Insert(0, String.Format("{0} Info: {1}", DateString, Message))
140:
            End If
150:        While (lstInfo.Items.Count > 50)
160:            Me.lstInfo.Items.RemoveAt((lstInfo.Items.Count - 1))
170:
            End While
180:
        Catch ex As Exception
190:        Dim ErrorDescription = Err.Description
200:        Dim ErrorLine = Erl()
210:        ErrorLog.LogError("Form1", "UpdateInfo", ErrorLine, ErrorDescription, "", "")
220:
        End Try
    End Sub

    ''' <summary>
    ''' Rereads the folders each time the form gains focus.
    ''' </summary>
    Private Sub Form1_Activated(sender As Object, e As EventArgs) Handles Me.Activated
10:     Try
20:
30:         POCTADTFolder = OptionSettings.GetOptionSetting("POCTADTFolder", "", "")
40:         lblPOCTADTFolder.Text = POCTADTFolder
50:         lblPOCTADTFolder.Refresh()
51:         iPMSLocalCopyFolder = OptionSettings.GetOptionSetting("iPMSLocalCopyFolder", "", "")
52:         lblLocalCopy.Text = iPMSLocalCopyFolder
60:
        Catch ex As Exception
70:         ErrorLog.LogError("frmMain", "frmMain_Activated", Err.Erl, Err.Description, "", "")
80:
        End Try
    End Sub

    ''' <summary>
    ''' When a debugger is attached, clicking the form feeds a canned ADT^A02 message through Parse,
    ''' which saves it, runs DoParse and sends an ACK through svr.
    ''' </summary>
    Private Sub Form1_Click(sender As Object, e As EventArgs) Handles Me.Click
        Dim s As String = ""
        If Debugger.IsAttached Then
            ' The leading space before MSH does not affect the split, so Temp(9) still resolves to
            ' the control ID.
            s = " MSH|^~\&|iPM|0000000000000|HSE|0000000000000|20130115144933||ADT^A02|24923800|T|2.4|||AL|NE|IRE||||1_3f.004" & vbCr & "EVN|A02|20130115144933||||201301151449" & vbCr & "PID|1||2^^^0000000000000^MRN^0000000000000||Sample^Jane^^^MS||19820721000000|F|Sample^Mary^^^^^M||House 1^Example Road^Springfield^Co. Example^^GB^H~Ad^Ad^Da^Da^^IE^B|||||S|CAT|E00000046|||||AU|NSP||L15||||N||" & vbCr & "PD1|||1 Example Road, Springfield, Co. Example^GPPRC^1472|1888A^Doe^John^^^DR^^L06^^^2900|||||||||1 Example Road^Springfield^Co. Example^^^IE^B|05550100000" & vbCr & "PV1|1|E|EDLODGE^^^^^^^^ED Lodger|||ENTRM^^^0000000000000^^^^^ENT Treatment Room||||5000|||||||12378^Smith^Alan^^^DR^L030^L06^^^9||E00000046|||||||||||||||||||||||||20121011145500||||||||" & vbCr & "PV2|||||||||||||||||||||||||||||||||||||||||||||||" & vbCr & "OBX|1|TX|ALERT||MRSA^^CLIN||||||A|20121011000000||"
            Parse(s)

        End If
    End Sub

    ''' <summary>
    ''' CheckNewEXE runs before the Try, so its exceptions are not caught here. The port is clamped
    ''' to 1–65535: Val of a non-numeric setting gives 0, which becomes "1". Any install path
    ''' containing "Test" shows the training label. The server is then rebuilt with the stored
    ''' address and port.
    ''' </summary>
    Private Sub frmMain_Load(eventSender As System.Object, eventArgs As System.EventArgs) Handles MyBase.Load
5:      CheckNewEXE(My.Application.Info.AssemblyName)
10:     Try
20:         INI.GetINI()
30:         Me.Text = "NetAcquire - iPMs Interface - Version " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
40:         CheckRawIPMsInDb()
50:         EnsureColumnExists("PatientIFs", "eMedRenalFlag", "int NOT NULL DEFAULT 0")
60:         EnsureColumnExists("PatientIFs", "Address2", "nvarchar(50) NULL")
70:         EnsureColumnExists("PatientIFs", "Address3", "nvarchar(50) NULL")
80:         Me.txtIP.Text = OptionSettings.GetOptionSetting("iPMsIP", "10.2.16.8", "")
90:         Me.txtPort.Text = Format(Val(OptionSettings.GetOptionSetting("iPMsPort", "50000", "")), "")
100:        If Val(txtPort.Text) < 1 Then txtPort.Text = "1"
110:        If Val(txtPort.Text) > 65535 Then txtPort.Text = "65535"
120:        If InStr(My.Application.Info.DirectoryPath, "Test") > 0 Then
130:            lblTraining.Visible = True
140:
            Else
150:            lblTraining.Visible = False
160:
            End If
170:        svr = New NetAcquireSocket.MessageServer(txtIP.Text, txtPort.Text)
180:
        Catch ex As Exception
190:        Dim ErrorDescription As String = Err.Description
200:        Dim ErrorLine As Integer = Erl()
210:        MessageBox.Show("frmMain_Load " & ErrorLine & " " & ErrorDescription)
220:
        End Try
    End Sub

    ''' <summary>
    ''' End stops the process at once after the form is disposed, without normal shutdown events.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Hide()
        Me.Dispose()
        End
    End Sub

    ''' <summary>
    ''' Val turns non-numeric input into 0, so out-of-range entries keep the current port. Even then
    ''' the server is closed, recreated and the port saved.
    ''' </summary>
    Private Sub PortToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PortToolStripMenuItem.Click
10:     Try
20:         Dim Port As Integer = Val(InputBox("Port number?", txtPort.Text))
30:         If (Port > 0 And Port < 65536) Then
40:             txtPort.Text = Port
50:
            End If
55:         svr.Close()
60:         svr = New NetAcquireSocket.MessageServer(txtIP.Text, txtPort.Text)
70:         OptionSettings.SaveOptionSetting("iPMsPort", txtPort.Text, "")
80:
        Catch ex As Exception
90:         MessageBox.Show(ex.Message)
100:
        End Try
    End Sub

    ''' <summary>
    ''' Blank or whitespace input keeps the current IP. The save after End Try runs even when
    ''' closing or recreating the server threw.
    ''' </summary>
    Private Sub IPToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IPToolStripMenuItem.Click
10:     Try
20:         Dim iPadd As String = ""
30:         iPadd = InputBox("IP Address?", txtIP.Text)
40:         If Len(Trim(iPadd)) > 0 Then
50:             txtIP.Text = iPadd
60:
            End If
65:         svr.Close()
70:         svr = New NetAcquireSocket.MessageServer(txtIP.Text, txtPort.Text)
80:
        Catch ex As Exception
90:         MessageBox.Show(ex.Message)
100:
        End Try
110:    OptionSettings.SaveOptionSetting("iPMsIP", txtIP.Text, "")
    End Sub

    ''' <summary>
    ''' Cancelling the dialog exits before anything changes. Otherwise the shared POCTADTFolder is
    ''' updated and persisted; Form1_Activated re-reads it from settings.
    ''' </summary>
    Private Sub cmdSetPOCTADT_Click(sender As Object, e As EventArgs) Handles cmdSetPOCTADT.Click
        Try
            With FolderBrowserDialog
                .Description = "Select POCT ADT folder location"
                If .ShowDialog() <> DialogResult.OK Then Exit Sub
                POCTADTFolder = .SelectedPath
            End With
            lblPOCTADTFolder.Text = POCTADTFolder
            OptionSettings.SaveOptionSetting("POCTADTFolder", POCTADTFolder, "")
        Catch ex As Exception
            ErrorLog.LogError("frmMain", "cmdSetPOCTADT_Click", Err.Erl, Err.Description, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the POCT folder: cancel leaves iPMSLocalCopyFolder unchanged, and OK updates
    ''' the label and the stored setting.
    ''' </summary>
    Private Sub cmdSetLocalCopy_Click(sender As Object, e As EventArgs) Handles cmdSetLocalCopy.Click
        Try
            With FolderBrowserDialog
                .Description = "Select local copy folder location"
                If .ShowDialog() <> DialogResult.OK Then Exit Sub
                iPMSLocalCopyFolder = .SelectedPath
            End With
            lblLocalCopy.Text = iPMSLocalCopyFolder
            OptionSettings.SaveOptionSetting("iPMSLocalCopyFolder", iPMSLocalCopyFolder, "")
        Catch ex As Exception
            ErrorLog.LogError("frmMain", "cmdSetLocalCopy_Click", Err.Erl, Err.Description, "", "")
        End Try
    End Sub


End Class
