''' <summary>
''' Holds one patient's demographics as text and moves them between the object and SQL Server tables
''' over OleDb. Load copies the first row matching a chart into the fields. Save writes the fields
''' back with an IF EXISTS update-or-insert keyed on Chart, so Chart must be set before saving. The
''' overloads taking LiveOrTemp append that text to "POCTPatient" to choose the table, and the
''' overloads without it use POCTPatients. SendToADT loads from the Live table before building its
''' message.
''' </summary>
Public Class POCTPatient
    Private _Surname As String
    Private _ForeName As String
    Private _Chart As String
    Private _AlternateID As String
    Private _AccountNo As String
    Private _Visit As String
    Private _Sex As String
    Private _DateOfBirth As String
    Private _Location As String
    Private _Comment As String
    Private _Doctor As String
    Private _DateTimeOfRecord As String

    Public Property Surname() As String
        Get
            Return Me._Surname
        End Get
        Set(ByVal Value As String)
            Me._Surname = Value
        End Set
    End Property

    Public Property ForeName() As String
        Get
            Return Me._ForeName
        End Get
        Set(ByVal Value As String)
            Me._ForeName = Value
        End Set
    End Property


    ''' <summary>
    ''' Only the two-argument Load sets this, from its argument. Load(Chart) leaves it unchanged, so
    ''' a caller using that overload must set Chart itself before Save.
    ''' </summary>
    Public Property Chart() As String
        Get
            Return Me._Chart
        End Get
        Set(ByVal Value As String)
            Me._Chart = Value
        End Set
    End Property


    Public Property Visit() As String
        Get
            Return Me._Visit
        End Get
        Set(ByVal Value As String)
            Me._Visit = Value
        End Set
    End Property

    Public Property Sex() As String
        Get
            Return Me._Sex
        End Get
        Set(ByVal Value As String)
            Me._Sex = Value
        End Set
    End Property


    Public Property DateOfBirth() As String
        Get
            Return Me._DateOfBirth
        End Get
        Set(ByVal Value As String)
            Me._DateOfBirth = Value
        End Set
    End Property

    ''' <summary>
    ''' Save() and both Load overloads handle this value, but Save(LiveOrTemp) neither binds nor
    ''' writes it.
    ''' </summary>
    Public Property PatAlternateID() As String
        Get
            Return Me._AlternateID
        End Get
        Set(ByVal Value As String)
            Me._AlternateID = Value
        End Set
    End Property

    Public Property AccountNo() As String
        Get
            Return Me._AccountNo
        End Get
        Set(ByVal Value As String)
            Me._AccountNo = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return Me._Location
        End Get
        Set(ByVal Value As String)
            Me._Location = Value
        End Set
    End Property


    Public Property Comment() As String
        Get
            Return Me._Comment
        End Get
        Set(ByVal Value As String)
            Me._Comment = Value
        End Set
    End Property


    ''' <summary>
    ''' Neither Save writes this field; both set the DateTimeOfRecord column from the server's
    ''' getdate(). Neither Load reads it back, so it holds only what a caller assigned.
    ''' </summary>
    Public Property DateTimeOfRecord() As String
        Get
            Return Me._DateTimeOfRecord
        End Get
        Set(ByVal Value As String)
            Me._DateTimeOfRecord = Value
        End Set
    End Property

    Public Property Doctor() As String
        Get
            Return Me._Doctor
        End Get

        Set(ByVal Value As String)
            Me._Doctor = Value
        End Set

    End Property


    ''' <summary>
    ''' Binds every value as a positional OleDb parameter instead of placing it in the SQL. Only
    ''' LiveOrTemp is concatenated, into the table name, so "Live" targets POCTPatientLive.
    ''' </summary>
    Public Sub Save(ByVal LiveOrTemp As String)

        Dim vSQLDOB As String
        Dim vDoBValue As Object
        Dim vSQL As String
        Dim vForeName As String
        Dim vSurname As String
        Dim vLocation As String
        Dim vDoctor As String

10:
        Try
20:
            vSQLDOB = _DateOfBirth

30:
            ' When FormatForDb reports success, the date text is bound. Otherwise DBNull is bound,
            ' so DoB is stored as NULL.
            If FormatForDb(vSQLDOB) Then
40:
                vDoBValue = vSQLDOB
50:
            Else
60:
                vDoBValue = DBNull.Value
70:
            End If

80:
            ' Two-argument If() turns a Nothing field into an empty string, so unset names,
            ' location and doctor are stored as empty text, not NULL. Chart, account, visit and
            ' sex get the same treatment inline below.
            vForeName = If(_ForeName, "")
90:
            vSurname = If(_Surname, "")
100:
            vLocation = If(_Location, "")
110:
            vDoctor = If(_Doctor, "")

120:
            ' OleDb placeholders are positional, so the order of the ? marks fixes the order in
            ' which parameters must be added: chart, then the eight field values, then chart again
            ' for WHERE.
            vSQL = "IF EXISTS (SELECT * FROM POCTPatient" & LiveOrTemp & " WHERE            " & _
           "Chart = ?) " & _
           "    UPDATE POCTPatient" & LiveOrTemp & " " & _
           "    SET ForeName = ?, " & _
           "    SurName = ?, " & _
           "    AccountNo = ?, " & _
           "    Visit = ?, " & _
           "    Sex = ?, " & _
           "    DoB = ?, " & _
           "    Location = ?, " & _
           "    Doctor" & vbTab & "= ?, " & _
           "    DateTimeOfRecord = getdate() " & _
           "    WHERE Chart = ? " & _
           "ELSE "

130:
            ' The INSERT adds chart plus the same eight values, giving 19 placeholders in the
            ' batch. Only one branch runs, but all 19 must still be bound.
            vSQL = vSQL & "    INSERT INTO POCTPatient" & LiveOrTemp & " " & _
             "    ( Chart, ForeName, SurName, AccountNo, Visit, Sex, DoB, Location, Doctor, DateTimeOfRecord ) VALUES " & _
             "    (?, " & _
             "    ?, " & _
             "    ?, " & _
             "    ?, " & _
             "    ?, " & _
             "    ?, " & _
             "    ?, " & _
             "    ?, " & _
             "    ?, " & _
             "    getdate() )"

140:
            ' This inner handler covers connecting and executing, and it logs the SQL text with
            ' the error.
            Try
150:
                Using DbCnxn As New Data.OleDb.OleDbConnection(CnxnString)

160:
                    Dim DbCmd As New Data.OleDb.OleDbCommand(vSQL, DbCnxn)
                    Dim vChart As String = If(_Chart, "")
                    ' vFields serves both the UPDATE and the INSERT because both list ForeName,
                    ' SurName, AccountNo, Visit, Sex, DoB, Location and Doctor in this order.
                    ' Reordering it, or either column list, shifts every value after the change.
                    Dim vFields() As Object = {vForeName, vSurname, If(_AccountNo, ""), If(_Visit, ""), If(_Sex, ""), vDoBValue, vLocation, vDoctor}
                    ' Fills the IF EXISTS test's Chart = ? placeholder.
                    DbCmd.Parameters.Add("?", Data.OleDb.OleDbType.VarWChar).Value = vChart
                    For Each vField As Object In vFields
                        DbCmd.Parameters.Add("?", Data.OleDb.OleDbType.VarWChar).Value = vField
                    Next
                    ' Fills the UPDATE's WHERE Chart = ? placeholder.
                    DbCmd.Parameters.Add("?", Data.OleDb.OleDbType.VarWChar).Value = vChart
                    ' Fills the INSERT's first value, Chart, ahead of the second pass over
                    ' vFields.
                    DbCmd.Parameters.Add("?", Data.OleDb.OleDbType.VarWChar).Value = vChart
                    For Each vField As Object In vFields
                        DbCmd.Parameters.Add("?", Data.OleDb.OleDbType.VarWChar).Value = vField
                    Next
170:
                    DbCnxn.Open()
180:
                    DbCmd.ExecuteNonQuery()
190:
                End Using

200:
            Catch ex As Exception
210:
                ' Err.Erl gives the nearest numeric label passed, which locates the failing step.
                ErrorLog.LogError("POCTPatient", "Save", Err.Erl, Err.Description, vSQL, "")
220:
            End Try

230:
        Catch ex As Exception
240:
            ' Failures while preparing values, such as inside FormatForDb, reach this outer
            ' handler, which logs without SQL. Neither handler rethrows.
            ErrorLog.LogError("POCTPatient", "Save", Err.Erl, Err.Description, "", "")
250:
        End Try

    End Sub

    ''' <summary>
    ''' Writes to POCTPatients by placing each field, passed through AddTicks, inside quoted
    ''' literals. There is no handler here, so connection or SQL failures reach the caller, unlike
    ''' Save(LiveOrTemp).
    ''' </summary>
    Public Sub Save()
        Dim vSurname As String = AddTicks(_Surname)
        Dim vForename As String = AddTicks(_ForeName)

        ' Unlike Save(LiveOrTemp), this also writes AlternateID, and it sends DOB as the stored
        ' text without FormatForDb.
        Dim vSQL As String = "IF EXISTS (SELECT * FROM POCTPatients WHERE            " & _
       "Chart = '" & AddTicks(_Chart) & "') " & _
       "  UPDATE POCTPatients " & _
       "  SET Surname = '" & vSurname & "', " & _
       "  ForeName = '" & vForename & "', " & _
       "  AlternateID = '" & AddTicks(_AlternateID) & "', " & _
       "  AccountNo = '" & AddTicks(_AccountNo) & "', " & _
       "  Visit = '" & AddTicks(_Visit) & "', " & _
       "  Sex = '" & AddTicks(_Sex) & "', " & _
       "  DOB = '" & AddTicks(_DateOfBirth) & "', " & _
       "  Location = '" & AddTicks(_Location) & "', " & _
       "  Doctor = '" & AddTicks(_Doctor) & "', " & _
       "  DateTimeOfRecord = getdate() " & _
       "  WHERE Chart = '" & AddTicks(_Chart) & "' " & _
       "ELSE " & _
       "  INSERT INTO POCTPatients " & _
       "  (Surname, ForeName, Chart, AlternateID, AccountNo, Visit, Sex, DOB, Location, Doctor, DateTimeOfRecord) " & _
       "  VALUES (" & _
       "  '" & vSurname & "', " & _
       "  '" & vForename & "', " & _
       "  '" & AddTicks(_Chart) & "', " & _
       "  '" & AddTicks(_AlternateID) & "', " & _
       "  '" & AddTicks(_AccountNo) & "', " & _
       "  '" & AddTicks(_Visit) & "', " & _
       "  '" & AddTicks(_Sex) & "', " & _
       "  '" & AddTicks(_DateOfBirth) & "', " & _
       "  '" & AddTicks(_Location) & "', " & _
       "  '" & AddTicks(_Doctor) & "', " & _
       "  getdate() )"

        Using DbCnxn As New Data.OleDb.OleDbConnection(CnxnString)

            Dim DbCmd As New Data.OleDb.OleDbCommand(vSQL, DbCnxn)
            DbCnxn.Open()
            DbCmd.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Reads from POCTPatients. TOP 1 limits the loop to at most one pass, and with no matching row
    ''' it does nothing, so every field keeps its earlier value.
    ''' </summary>
    Public Sub Load(ByVal Chart As String)

        Dim vSQL As String

        ' COALESCE turns NULL text columns into empty strings. DoB is not wrapped, but a NULL DoB
        ' still becomes empty text because DBNull.ToString returns an empty string.
        vSQL = "SELECT TOP 1 COALESCE(Forename, '') Forename, COALESCE(Surname, '') " & _
                "Surname, COALESCE(AlternateID, '') AlternateID, " & _
                "COALESCE(AccountNo, '') AccountNo, COALESCE(Visit, '') Visit, " & _
                "COALESCE(Sex, '') Sex, DoB, COALESCE(Location, '') " & _
                "Location, COALESCE(Doctor, '') Doctor " & _
                "FROM POCTPatients WHERE Chart = '" & AddTicks(Chart) & "'"

        Using DbCnxn As New Data.OleDb.OleDbConnection(CnxnString)

            Dim DbCmd As New Data.OleDb.OleDbCommand(vSQL, DbCnxn)
            DbCnxn.Open()
            Dim DbReader As Data.OleDb.OleDbDataReader = DbCmd.ExecuteReader
            Do While DbReader.Read
                _Surname = DbReader.Item("Surname").ToString
                _ForeName = DbReader.Item("Forename").ToString
                _AlternateID = DbReader.Item("AlternateID").ToString
                _AccountNo = DbReader.Item("AccountNo").ToString
                _Visit = DbReader.Item("Visit").ToString
                _Sex = DbReader.Item("Sex").ToString
                ' The DoB text is the provider value's ToString, so its format depends on the
                ' column type and culture. GetPIDSegment parses it again with IsDate and CDate
                ' before output.
                _DateOfBirth = DbReader.Item("DoB").ToString
                _Location = DbReader.Item("Location").ToString
                _Doctor = DbReader.Item("Doctor").ToString
            Loop
            DbReader.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Works like Load(Chart) but reads from POCTPatient plus LiveOrTemp; for example, "Live" gives
    ''' POCTPatientLive, as SendToADT uses.
    ''' </summary>
    Public Sub Load(ByVal Chart As String, ByVal LiveOrTemp As String)

        Dim vSQL As String

        vSQL = "SELECT TOP 1 COALESCE(Forename, '') Forename, COALESCE(Surname, '') " & _
                "Surname, COALESCE(AlternateID, '') AlternateID, " & _
                "COALESCE(AccountNo, '') AccountNo, COALESCE(Visit, '') Visit, " & _
                "COALESCE(Sex, '') Sex, DoB, COALESCE(Location, '') " & _
                "Location, COALESCE(Doctor, '') Doctor " & _
                "FROM POCTPatient" & LiveOrTemp & " WHERE Chart = '" & AddTicks(Chart) & "'"

        Using DbCnxn As New Data.OleDb.OleDbConnection(CnxnString)

            Dim DbCmd As New Data.OleDb.OleDbCommand(vSQL, DbCnxn)
            DbCnxn.Open()
            Dim DbReader As Data.OleDb.OleDbDataReader = DbCmd.ExecuteReader
            Do While DbReader.Read
                _Surname = DbReader.Item("Surname").ToString
                _ForeName = DbReader.Item("Forename").ToString
                _AlternateID = DbReader.Item("AlternateID").ToString
                _AccountNo = DbReader.Item("AccountNo").ToString
                _Visit = DbReader.Item("Visit").ToString
                _Sex = DbReader.Item("Sex").ToString
                _DateOfBirth = DbReader.Item("DoB").ToString
                _Location = DbReader.Item("Location").ToString
                _Doctor = DbReader.Item("Doctor").ToString
                ' Chart is copied only when a row is read, so a miss leaves the previous Chart in
                ' place.
                _Chart = Chart
            Loop
            DbReader.Close()
        End Using

    End Sub

End Class
