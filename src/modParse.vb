' Parses one HL7 message into a PatientIF and saves it. DoParse strips vertical tabs, splits
' segments on carriage returns and fields on '|', and fills the patient from MSH, PID, PD1 and PV1
' through small parsers that split components on '^'. Only ADT^ messages are saved. LabName
' switches site rules: SOLRILIX drops addresses, and CALRITO swaps ward, clinician and GP for
' Code-to-Text lookups over CnxnString. For wards enabled for POCT, CALRITO also forwards the
' patient through UpdatePOCT and keeps a disk copy of the message.
Imports System.Data.OleDb
Module modParse
    ''' <summary>
    ''' Segments are read in order, and a repeated segment overwrites earlier values. Px is saved
    ''' only after the loop, so an exception from a field parser or from a segment shorter than an
    ''' index used lands in the Catch and is logged, and nothing is stored.
    ''' </summary>
    Public Sub DoParse(ByVal Message As String)
        ' In MSH the separator itself is field 1, so index 3 is MSH-4, 8 is MSH-9 and 9 is MSH-10.
        ' In the other segments index n is field n.
        Const ENTITY_ID As Integer = 3
        Const SEQ_NO As Integer = 9
        Const CHART As Integer = 3
        Const ENTITY1 As Integer = 4
        Const PAT_NAME As Integer = 5
        Const SEX As Integer = 8
        Const DoB As Integer = 7
        Const ADDRESS As Integer = 11
        Const MESSAGE_TYPE_IN As Integer = 8

        Try
            Dim MessageType As String = ""
            Dim SeqNo As String = ""
            Dim Px As New PatientIF
            Dim HL7Option As New BusinessLogicLayer.SystemObjects.HL7OptionInUse
            ' Removing vertical tabs keeps a block-start character from sticking to MSH; Trim then
            ' drops the outer whitespace.
            Message = Trim(Replace(Message, vbVerticalTab, ""))
            Dim McArray() As String = Split(Message, vbCr)
            For Each Sentence As String In McArray
                Dim ItemsVar() As String = Split(Sentence, "|")
                ' Trim lets segments still match when lines end in CR LF, since the LF left at the
                ' front of the next segment is whitespace.
                Select Case UCase(ItemsVar(0).Trim)
                    Case "MSH"
                        MessageType = ItemsVar(MESSAGE_TYPE_IN)
                        Px.Entity = ItemsVar(ENTITY_ID)
                        SeqNo = ItemsVar(SEQ_NO)
                    Case "EVN"

                    Case "PID"
                        Px.Chart = GetChart(ItemsVar(CHART))
                        ' The flag is 1 only when PID-4 contains PAREG; the length test just rules
                        ' out values too short to hold it.
                        If ItemsVar(ENTITY1).Length > 4 Then
                            Px.EMedRenalFlag = IIf(InStr(ItemsVar(ENTITY1), "PAREG") > 0, 1, 0)
                        Else
                            Px.EMedRenalFlag = 0
                        End If
                        Px.PatName = GetName(ItemsVar(PAT_NAME))
                        Px.SurName = GetSurName(ItemsVar(PAT_NAME))
                        ' At CALRITO, spaces are removed from the surname only; PatName keeps
                        ' them.
                        If UCase(LabName) = "CALRITO" Then
                            Px.SurName = RemoveSpace(Px.SurName)
                        End If
                        Px.ForeName = GetForeName(ItemsVar(PAT_NAME))
                        Px.Sex = ItemsVar(SEX)
                        Px.DoB = GetDoB(ItemsVar(DoB))
                        Px.Address0 = GetAddress(0, ItemsVar(ADDRESS))
                        Px.Address1 = GetAddress(1, ItemsVar(ADDRESS))
                        Px.Address2 = GetAddress(2, ItemsVar(ADDRESS))
                        Px.Address3 = GetAddress(3, ItemsVar(ADDRESS))
                    Case "PD1"
                        Px.GP = GetGP(ItemsVar(4))
                    Case "PV1"
                        Px.Ward = GetWard(Sentence)
                        Px.Clinician = GetClinician(ItemsVar(9))
                End Select
            Next
            ' Other message types are parsed but neither saved nor forwarded.
            If Left(MessageType, 4) = "ADT^" Then
                ' At SOLRILIX, addresses are blanked before Save, so none is stored.
                If UCase(LabName) = "SOLRILIX" Then
                    Px.Address0 = ""
                    Px.Address1 = ""
                    Px.Address2 = ""
                    Px.Address3 = ""
                End If
                Px.Save()
                If UCase(LabName) = "CALRITO" Then
                    If HL7Option.GetHL7OptionInUse(Px.Ward, "WARD", "POCT", "") Then
                        ' Substring(4) passes what follows ADT^, so ADT^A08 sends A08. The result
                        ' is not checked, so the copy below is written even if UpdatePOCT failed.
                        UpdatePOCT(Px, MessageType.Substring(4), SeqNo)
                        Dim Key As Guid = guid.NewGuid
                        ' Without hyphens the GUID text is 32 hex digits, which gives a distinct
                        ' file name. The stored copy is the message after tab removal and
                        ' trimming.
                        Dim MBStr As String = Key.ToString.Replace("-", "")
                        Dim FileNm As String = MBStr & ".HL7"
                        Call SaveToLocalDatedFolder(FileNm, Message)
                    End If
                End If
            End If
        Catch ex As Exception
            Dim ErrDesc As String = Err.Description
            Dim ErrLine As Integer = Erl()
            ErrorLog.LogError("modParse", "DoParse", ErrLine, ErrDesc, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Joins indexes 5, 2 and 1 as prefix, given and family names, which needs at least six
    ''' components. A result under six characters is cleared, so '^^^^^' gives '' and
    ''' 'C1^Family^Given^^^Dr' gives 'Dr Given Family'.
    ''' </summary>
    Private Function GetClinician(ByVal s As String) As String
        Dim CliArray() As String
        GetClinician = ""
        CliArray = Split(s, "^")
        If UBound(CliArray) > 4 Then
            GetClinician = CliArray(5) & " " & CliArray(2) & " " & CliArray(1)
        End If
        If Len(GetClinician) < 6 Then
            GetClinician = ""
        End If
        ' At CALRITO the code in component 1 is looked up instead, replacing the built name. An
        ' empty or unknown code gives "".
        If UCase(LabName) = "CALRITO" Then
            ' Split returns at least one element, so index 0 exists even for an empty field.
            If CliArray(0) = "" Then Return ""
            GetClinician = GetClinFromNetAcquire(CliArray(0))
        End If

    End Function

    ''' <summary>
    ''' Takes the whole PV1 segment. Patient class "E" returns "Emergency Dept" at every site,
    ''' before any lookup. Otherwise component 9 of PV1-3 is used, or the Wards lookup at CALRITO.
    ''' </summary>
    Private Function GetWard(ByVal s As String) As String
        Dim AdminArray() As String
        Dim LocArray() As String
        GetWard = ""
        AdminArray = Split(s, "|")
        If AdminArray(2) = "E" Then
            GetWard = "Emergency Dept"
            Return GetWard
        End If
        LocArray = Split(AdminArray(3), "^")
        If UBound(LocArray) > 7 Then
            ' With fewer than nine components the ward stays '' unless CALRITO replaces it.
            GetWard = LocArray(8)
        End If
        ' The text ADMIN LOCATION, in any letter case, counts as no ward.
        If UCase(GetWard) = "ADMIN LOCATION" Then GetWard = ""
        If UCase(LabName) = "CALRITO" Then
            If LocArray(0) = "" Then
                GetWard = ""
            Else
                GetWard = GetWardFromNetAcquire(LocArray(0))
            End If
        End If
    End Function

    ''' <summary>
    ''' Same XCN layout as GetClinician, read from PD1-4 and looked up in gps at CALRITO.
    ''' </summary>
    Private Function GetGP(ByVal s As String) As String
        Dim GPArray() As String
        GetGP = ""
        GPArray = Split(s, "^")
        If UBound(GPArray) > 4 Then
            GetGP = GPArray(5) & " " & GPArray(2) & " " & GPArray(1)
        End If
        If Len(GetGP) < 6 Then
            GetGP = ""
        End If

        If UCase(LabName) = "CALRITO" Then
            If GPArray(0) = "" Then Return ""
            GetGP = GetGPFromNetAcquire(GPArray(0))
        End If
    End Function
    Private Function GetGPFromNetAcquire(ByVal GPCode As String) As String
        Dim SQL As String = "SELECT Text FROM gps WHERE Code = ?"
        Using DBcnxn As New OleDbConnection(CnxnString)
            Dim Selcmd As New OleDbCommand(SQL, DBcnxn)
            Selcmd.Parameters.AddWithValue("@Code", GPCode)

            DBcnxn.Open()
            Dim DBRead As OleDbDataReader = Selcmd.ExecuteReader()
            If DBRead.HasRows Then
                DBRead.Read()
                GetGPFromNetAcquire = DBRead("Text").ToString
                DBRead.Close()
                Exit Function
            End If
        End Using
        Return String.Empty
    End Function
    ''' <summary>
    ''' Same query pattern against Clinicians.
    ''' </summary>
    Private Function GetClinFromNetAcquire(ByVal ClinCode As String) As String
        Dim SQL As String = "SELECT Text FROM Clinicians WHERE Code = ?"
        Using DBcnxn As New OleDbConnection(CnxnString)
            Dim Selcmd As New OleDbCommand(SQL, DBcnxn)
            Selcmd.Parameters.AddWithValue("@Code", ClinCode)

            DBcnxn.Open()
            Dim DBRead As OleDbDataReader = Selcmd.ExecuteReader()
            If DBRead.HasRows Then
                DBRead.Read()
                GetClinFromNetAcquire = DBRead("Text").ToString
                DBRead.Close()
                Exit Function
            End If
        End Using
        Return String.Empty
    End Function
    ''' <summary>
    ''' Same query pattern against Wards.
    ''' </summary>
    Private Function GetWardFromNetAcquire(ByVal WardCode As String) As String
        Dim SQL As String = "SELECT Text FROM Wards WHERE Code = ?"
        Using DBcnxn As New OleDbConnection(CnxnString)
            Dim Selcmd As New OleDbCommand(SQL, DBcnxn)
            Selcmd.Parameters.AddWithValue("@Code", WardCode)

            DBcnxn.Open()
            Dim DBRead As OleDbDataReader = Selcmd.ExecuteReader()
            If DBRead.HasRows Then
                DBRead.Read()
                GetWardFromNetAcquire = DBRead("Text").ToString
                DBRead.Close()
                Exit Function
            End If
        End Using
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns the component at zero-based Index, or '' when the field has fewer components.
    ''' </summary>
    Private Function GetAddress(ByVal Index As Integer, ByVal s As String) As String
        Dim AdArray() As String
        GetAddress = ""
        AdArray = Split(s, "^")
        If Index <= UBound(AdArray) Then
            GetAddress = AdArray(Index)
        End If
    End Function

    ''' <summary>
    ''' Reorders characters 1–4 (year), 5–6 (month) and 7–8 (day) into day/month/year text, so any
    ''' time digits after them are dropped. The conversion to Date follows the current culture's
    ''' date order, and a blank field throws, which DoParse logs.
    ''' </summary>
    Private Function GetDoB(ByVal s As String) As Date
        GetDoB = Mid(s, 7, 2) & "/" & Mid(s, 5, 2) & "/" & Mid(s, 1, 4)
    End Function

    ''' <summary>
    ''' The identifier at index 0 is used only when index 4, the identifier type, is MRN; otherwise
    ''' the chart stays ''.
    ''' </summary>
    Private Function GetChart(ByVal s As String) As String
        Dim ChtArray() As String
        ChtArray = Split(s, "^")
        GetChart = ""
        If ChtArray(4) = "MRN" Then
            GetChart = ChtArray(0)
        End If
    End Function


    ''' <summary>
    ''' Joins family, given and middle names with spaces. GetForeName and GetSurName share the rule
    ''' that fewer than three components, such as 'Family^Given', give ''.
    ''' </summary>
    Private Function GetName(ByVal s As String) As String
        Dim NmArray() As String
        NmArray = Split(s, "^")
        GetName = ""
        If UBound(NmArray) > 1 Then
            GetName = NmArray(0) & " " & NmArray(1) & " " & NmArray(2)
        End If
    End Function

    Private Function GetForeName(ByVal s As String) As String
        Dim NmArray() As String
        NmArray = Split(s, "^")
        GetForeName = ""
        If UBound(NmArray) > 1 Then
            GetForeName = NmArray(1)
        End If
    End Function

    Private Function GetSurName(ByVal s As String) As String
        Dim NmArray() As String
        NmArray = Split(s, "^")
        GetSurName = ""
        If UBound(NmArray) > 1 Then
            GetSurName = NmArray(0)
        End If
    End Function
    ''' <summary>
    ''' Acts only for entity 01 or CGH taken from MSH-4; otherwise it returns True untouched. It
    ''' loads any existing POCT record for the chart from Temp, overlays the parsed patient, saves
    ''' to Temp before Live, and only then calls SendToADT. False comes back only after a logged
    ''' exception.
    ''' </summary>
    Private Function UpdatePOCT(ByVal Px As PatientIF, ByVal ADT As String, ByVal SeqNo As String) As Boolean
        UpdatePOCT = True
        Try
            If Px.Entity = "01" Or Px.Entity = "CGH" Then
                Dim PtPOCT As New POCTPatient
                PtPOCT.Load(Px.Chart, "Temp")
                With PtPOCT
                    .Chart = Px.Chart
                    .ForeName = Px.ForeName
                    .Surname = Px.SurName
                    .AccountNo = Px.RegionalNumber
                    .Visit = Px.Episode
                    .Sex = Px.Sex
                    .DateOfBirth = Px.DoB
                    .Location = Px.Ward
                    .Doctor = Px.Clinician
                    .Save("Temp")
                    .Save("Live")
                    Call POCTSend.SendToADT(Px.Chart, ADT, SeqNo)
                End With
            End If
        Catch ex As Exception
            ErrorLog.LogError("frmMain", "UpdatePOCT", Err.Erl, Err.Description, "", "")
            UpdatePOCT = False
        End Try
    End Function


End Module
