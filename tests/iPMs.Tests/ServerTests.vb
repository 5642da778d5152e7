''' <summary>The form's server: hosts connecting and leaving, and the information list.</summary>
Module ServerTests

    Public Sub HostIsListedWithGreenLightAndRemovedWithRedWhenItLeaves()
        Dim Form As Form1 = StartForm()
        Dim Hosts As ComboBox = Find(Of ComboBox)(Form, "hostsComboBox")
        ' The Sender's connection lasts only for this Using block, and leaving it is what should
        ' make the host drop off the list.
        Using Host As New Sender()
            WaitFor(Function() Hosts.Items.Count = 1, "the host to be listed")
            Equal(Color.Lime, Form.lblsvrStatus.BackColor, "status light")
            ' The host shows up as the client's local endpoint, the address and port the server
            ' sees it connect from.
            Equal(Host.Client.Client.LocalEndPoint.ToString(), Hosts.Items(0).ToString(), "listed host")
        End Using
        WaitFor(Function() Hosts.Items.Count = 0, "the host to be removed")
        Equal(Color.Red, Form.lblsvrStatus.BackColor, "status light")
    End Sub

    Public Sub InformationListKeepsTheNewest50LinesNewestFirst()
        Dim Form As Form1 = StartForm()
        ' Fifty-five lines is five more than the list keeps.
        For i As Integer = 1 To 55
            Form.UpdateInfo("line " & i, "!")
        Next
        Dim Info As ListBox = Find(Of ListBox)(Form, "lstInfo")
        Equal(50, Info.Items.Count, "lines kept")
        Check(Info.Items(0).ToString().EndsWith("Info: line 55"), "the newest line first")
        Check(Info.Items(49).ToString().EndsWith("Info: line 6"), "the oldest kept line last")
    End Sub

End Module
