''' <summary>
''' Carries one patient's demographic and admission details and writes them to the PatientIFs table,
''' keyed by Chart. Save builds one IF EXISTS update-or-insert batch that places each text value,
''' passed through AddTicks, inside quoted literals, then runs it on a new OleDb connection. An
''' update sets NewEntry to 0 and an insert sets it to 1, and both stamp DateTimeAmended with the
''' server clock. Failures are logged with the SQL text through ErrorLog.LogError and are not
''' rethrown.
''' </summary>
Public Class PatientIF

    Private m_Chart As String
    Private m_PatName As String

    Private m_Sex As String
    ''' <summary>
    ''' An unset value is DateTime's default, and Save writes it as such because DoB is always
    ''' formatted into the SQL.
    ''' </summary>
    Private m_DoB As DateTime
    Private m_Ward As String
    Private m_Clinician As String
    Private m_Address0 As String
    Private m_Address1 As String
    Private m_Address2 As String
    Private m_Address3 As String
    Private m_Entity As String
    ''' <summary>
    ''' Episode, RegionalNumber, AandE, MRN and AdmitDate are carried by the object, but Save does
    ''' not write them.
    ''' </summary>
    Private m_Episode As String
    Private m_RegionalNumber As String
    ''' <summary>
    ''' Save ignores this field and sets the column from getdate() instead.
    ''' </summary>
    Private m_DateTimeAmended As DateTime
    ''' <summary>
    ''' Save ignores this property. It writes NewEntry as 0 when the chart exists and as 1 when
    ''' inserting.
    ''' </summary>
    Private m_NewEntry As Boolean
    Private m_AandE As String
    Private m_MRN As String
    Private m_AdmitDate As DateTime
    Private m_GP As String
    ''' <summary>
    ''' Written into the SQL as a bare number, so any value from 0 to 255 appears unquoted.
    ''' </summary>
    Private m_EMedRenalFlag As Byte
    ''' <summary>
    ''' Save stores these in the PatSurName and PatForeName columns, separate from PatName.
    ''' </summary>
    Private m_SurName, m_ForeName As String


    Public Property Chart() As String
        Get
            Return Me.m_Chart
        End Get
        Set(ByVal Value As String)
            Me.m_Chart = Value
        End Set
    End Property

    Public Property PatName() As String
        Get
            Return Me.m_PatName
        End Get
        Set(ByVal Value As String)
            Me.m_PatName = Value
        End Set
    End Property

    Public Property ForeName() As String
        Get
            Return Me.m_ForeName
        End Get
        Set(ByVal Value As String)
            Me.m_ForeName = Value
        End Set
    End Property

    Public Property SurName() As String
        Get
            Return Me.m_SurName
        End Get
        Set(ByVal Value As String)
            Me.m_SurName = Value
        End Set
    End Property

    Public Property Sex() As String
        Get
            Return Me.m_Sex
        End Get
        Set(ByVal Value As String)
            Me.m_Sex = Value
        End Set
    End Property

    Public Property DoB() As DateTime
        Get
            Return Me.m_DoB
        End Get
        Set(ByVal Value As DateTime)
            Me.m_DoB = Value
        End Set
    End Property

    Public Property Ward() As String
        Get
            Return Me.m_Ward
        End Get
        Set(ByVal Value As String)
            Me.m_Ward = Value
        End Set
    End Property

    Public Property Clinician() As String
        Get
            Return Me.m_Clinician
        End Get
        Set(ByVal Value As String)
            Me.m_Clinician = Value
        End Set
    End Property

    Public Property Address0() As String
        Get
            Return Me.m_Address0
        End Get
        Set(ByVal Value As String)
            Me.m_Address0 = Value
        End Set
    End Property

    Public Property Address1() As String
        Get
            Return Me.m_Address1
        End Get
        Set(ByVal Value As String)
            Me.m_Address1 = Value
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return Me.m_Address2
        End Get
        Set(ByVal Value As String)
            Me.m_Address2 = Value
        End Set
    End Property

    Public Property Address3() As String
        Get
            Return Me.m_Address3
        End Get
        Set(ByVal Value As String)
            Me.m_Address3 = Value
        End Set
    End Property

    Public Property Entity() As String
        Get
            Return Me.m_Entity
        End Get
        Set(ByVal Value As String)
            Me.m_Entity = Value
        End Set
    End Property

    Public Property Episode() As String
        Get
            Return Me.m_Episode
        End Get
        Set(ByVal Value As String)
            Me.m_Episode = Value
        End Set
    End Property

    Public Property RegionalNumber() As String
        Get
            Return Me.m_RegionalNumber
        End Get
        Set(ByVal Value As String)
            Me.m_RegionalNumber = Value
        End Set
    End Property

    Public Property DateTimeAmended() As DateTime
        Get
            Return Me.m_DateTimeAmended
        End Get
        Set(ByVal Value As DateTime)
            Me.m_DateTimeAmended = Value
        End Set
    End Property

    Public Property NewEntry() As Boolean
        Get
            Return Me.m_NewEntry
        End Get
        Set(ByVal Value As Boolean)
            Me.m_NewEntry = Value
        End Set
    End Property

    Public Property AandE() As String
        Get
            Return Me.m_AandE
        End Get
        Set(ByVal Value As String)
            Me.m_AandE = Value
        End Set
    End Property

    Public Property MRN() As String
        Get
            Return Me.m_MRN
        End Get
        Set(ByVal Value As String)
            Me.m_MRN = Value
        End Set
    End Property

    Public Property AdmitDate() As DateTime
        Get
            Return Me.m_AdmitDate
        End Get
        Set(ByVal Value As DateTime)
            Me.m_AdmitDate = Value
        End Set
    End Property

    Public Property GP() As String
        Get
            Return Me.m_GP
        End Get
        Set(ByVal Value As String)
            Me.m_GP = Value
        End Set
    End Property

    Public Property EMedRenalFlag() As Byte
        Get
            Return Me.m_EMedRenalFlag
        End Get
        Set(ByVal Value As Byte)
            Me.m_EMedRenalFlag = Value
        End Set
    End Property

    Public Sub Save()

10:
        ' Set to empty text before Try so the handler can log whatever SQL was built before the
        ' failure.
        Dim vSQL As String = ""
20:
        Try
30:
            ' In the UPDATE, an empty Ward, Clinician or GP becomes a column-to-itself assignment
            ' that keeps the stored value: "" gives "Ward = Ward", while "4B" gives "Ward = '4B'".
            ' VB treats Nothing as equal to "", so an unset value also keeps the stored one. The
            ' INSERT has no such branch and always writes the field. DoB uses dd/MMM/yyyy, so the
            ' month appears as an abbreviated name in the current culture.
            vSQL = "IF EXISTS (SELECT * FROM PatientIFs WHERE " & _
"Chart = '" & AddTicks(m_Chart) & "') " & _
"  UPDATE PatientIFs " & _
"  SET PatName = '" & AddTicks(m_PatName) & "', " & _
"  Sex = '" & AddTicks(m_Sex) & "', " & _
 "  DoB = '" & Format(m_DoB, "dd/MMM/yyyy") & "', " & _
"  Ward = " & IIf(m_Ward = "", "Ward", "'" & AddTicks(m_Ward) & "'").ToString & ", " & _
"  Clinician = " & IIf(m_Clinician = "", "Clinician", "'" & AddTicks(m_Clinician) & "'").ToString & ", " & _
"  GP = " & IIf(m_GP = "", "GP", "'" & AddTicks(m_GP) & "'").ToString & ", " & _
"  Address0 = '" & AddTicks(m_Address0) & "', " & _
"  Address1 = '" & AddTicks(m_Address1) & "', " & _
"  Address2 = '" & AddTicks(m_Address2) & "', " & _
"  Address3 = '" & AddTicks(m_Address3) & "', " & _
"  DateTimeAmended = getdate(), " & _
"  NewEntry = 0, " & _
"  Entity = '" & AddTicks(m_Entity) & "', " & _
"  EMedRenalFlag = " & EMedRenalFlag & ", " & _
"  PatSurName = '" & AddTicks(m_SurName) & "', " & _
"  PatForeName = '" & AddTicks(m_ForeName) & "' " & _
"  WHERE Chart = '" & AddTicks(m_Chart) & "' " & _
"ELSE " & _
"  INSERT INTO PatientIFs " & _
"  (Chart, PatName, Sex, DoB, Ward, Clinician, GP, Address0, Address1, Address2, Address3, DateTimeAmended, NewEntry, Entity, EMedRenalFlag,PatSurName,PatForeName) " & _
"  VALUES (" & _
"  '" & AddTicks(m_Chart) & "', " & _
"  '" & AddTicks(m_PatName) & "', " & _
"  '" & AddTicks(m_Sex) & "', " & _
"  '" & Format(m_DoB, "dd/MMM/yyyy") & "', " & _
"  '" & AddTicks(m_Ward) & "', " & _
"  '" & AddTicks(m_Clinician) & "', " & _
"  '" & AddTicks(m_GP) & "', " & _
"  '" & AddTicks(m_Address0) & "', " & _
"  '" & AddTicks(m_Address1) & "', " & _
"  '" & AddTicks(m_Address2) & "', " & _
"  '" & AddTicks(m_Address3) & "', " & _
"  getdate(), " & _
"  1, " & _
"  '" & AddTicks(m_Entity) & "', " & _
"  " & EMedRenalFlag & ",'" & AddTicks(m_SurName) & "','" & AddTicks(m_ForeName) & "')"
40:
            ' A new connection is opened on each call, and Using disposes it even when
            ' ExecuteNonQuery throws.
            Using DbCnxn As New Data.OleDb.OleDbConnection(CnxnString)
50:
                Dim DbCmd As New Data.OleDb.OleDbCommand(vSQL, DbCnxn)
60:
                DbCnxn.Open()
70:
                DbCmd.ExecuteNonQuery()
80:
            End Using
90:
        Catch ex As Exception
100:
            Dim vError As String = Err.Description
110:
            ' Erl returns the nearest numeric label passed before the exception, so the log shows
            ' which step of Save failed.
            Dim vLineNo As Integer = Erl()
120:
            ErrorLog.LogError("PatientIF", "Save", vLineNo, vError, vSQL, "")
130:
        End Try
    End Sub

End Class
