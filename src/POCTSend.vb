Imports System.IO
Module POCTSend

    ''' <summary>
    ''' Builds one ADT message for a chart from the Live patient table and writes it as a new text
    ''' file in POCTADTFolder. File.CreateText replaces any existing file of the same name.
    ''' </summary>
    Public Sub SendToADT(ByVal Chart As String, ByVal ADTEvent As String, ByVal SeqNo As String)
        Dim strMessage As String
        Dim fil As StreamWriter
        Dim strFilename As String
        Dim objP As New POCTPatient

        ' If no row matches, the properties stay Nothing, and concatenation turns them into empty
        ' fields in the segments.
        Call objP.Load(Chart, "Live")

        ' Segments are joined in MSH, EVN, PID, PV1 order, each ending in CRLF. GetMSHSegment also
        ' advances the stored control ID, so every call uses up one ID.
        strMessage = GetMSHSegment(ADTEvent) & GetEVNSegment() & GetPIDSegment(objP) & GetPV1Segment(objP)

        ' Drops the event's last character and appends SeqNo: "A04" with SeqNo "17" gives
        ' "A017.txt". An empty ADTEvent makes Substring throw.
        strFilename = ADTEvent.Substring(0, ADTEvent.Length - 1) & SeqNo & ".txt"

        'create a file to write to.
        fil = File.CreateText(POCTADTFolder & "\" & strFilename)

        Using fil
            fil.Write(strMessage)
        End Using

    End Sub

    Private Function GetPV1Segment(ByVal P As POCTPatient) As String

        Dim strPV1 As String = ""
        With P
            ' The pipe counts set field positions: Location lands in field 3, Doctor in field 7
            ' and Visit in field 19.
            strPV1 = "PV1|||" & .Location & "||||" & .Doctor & "||||||||||||" & .Visit & vbCrLf
        End With

        Return strPV1

    End Function

    Private Function GetPIDSegment(ByVal P As POCTPatient) As String

        Dim strPID As String = ""
        With P
            ' Chart is field 3, alternate ID field 4, name field 5 as Surname^ForeName^, birth
            ' date field 7 and sex field 8. A birth date that IsDate rejects is sent empty;
            ' otherwise it is sent as yyyyMMdd.
            strPID = "PID|||" & .Chart & "|" & .PatAlternateID & "|" & .Surname & "^" & .ForeName & "^||" & _
            If(IsDate(.DateOfBirth), CDate(.DateOfBirth).ToString("yyyyMMdd"), "") & "|" & .Sex & "||||||||" & vbCrLf
        End With

        Return strPID

    End Function

    Private Function GetEVNSegment() As String
        Dim strEVN As String = "EVN|||"
        Dim strFormattedDate As String = Format(Now, "dd/MM/yyyy HH:mm:ss")

        ' Mid takes fixed offsets of the dd/MM/yyyy HH:mm:ss text and reorders them into
        ' yyyyMMddHHmmss.
        strEVN = strEVN & Mid(strFormattedDate, 7, 4) & Mid(strFormattedDate, 4, 2) & Mid(strFormattedDate, 1, 2) & Mid(strFormattedDate, 12, 2) & Mid(strFormattedDate, 15, 2) & Mid(strFormattedDate, 18, 2) & vbCrLf

        Return strEVN
    End Function

    Private Function GetMSHSegment(Optional ByVal ADTEvent As String = "04") As String

        Dim strMSH As String

        strMSH = "MSH|^~\&|||||||ADT^" & ADTEvent & "|" & GetControlID() & vbCrLf

        Return strMSH

    End Function

    Private Function GetControlID() As String
        Dim returnVal As String = "0", vSQL As String
        ' One batch increments the POCTNextControlID option, or creates it at 1 if absent, and
        ' then selects it, so the reader sees the new value. If nothing is read, "0" is returned.
        vSQL = "IF EXISTS (SELECT Contents FROM Options" & _
        "            WHERE Description = 'POCTNextControlID') " & _
        "  UPDATE Options " & _
        "  SET Contents = Contents + 1 " & _
        "  WHERE Description = 'POCTNextControlID' " & _
        "ELSE " & _
        "  INSERT INTO Options (Description, Contents) " & _
        "  VALUES ('POCTNextControlID', 1) " & _
        "SELECT Contents FROM Options WHERE Description = " & _
        "'POCTNextControlID'"

        Using DbCnxn As New Data.OleDb.OleDbConnection(CnxnString)

            Dim DbCmd As New Data.OleDb.OleDbCommand(vSQL, DbCnxn)
            DbCnxn.Open()
            Dim DbReader As Data.OleDb.OleDbDataReader = DbCmd.ExecuteReader
            Do While DbReader.Read
                returnVal = DbReader.Item("Contents").ToString
            Loop
            DbReader.Close()
        End Using

        Return returnVal

    End Function


End Module
