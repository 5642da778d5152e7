' Creates missing schema pieces on demand. IsTableInDatabase asks sysobjects whether a user table
' exists, CheckRawIPMsInDb uses it to create RawIPMs once, and EnsureColumnExists adds a column
' only when syscolumns lacks it. Each routine opens its own OLE DB connection from
' Module1.CnxnString inside a Using block, so no connection outlives the call.
Imports System
Imports System.Data.OleDb
Imports iPMs.General
Imports System.Data.SqlClient
Module modDatabaseStructure


    ''' <summary>
    ''' Not wrapped in Try, so a failed CREATE TABLE throws to the caller; because IsTableInDatabase
    ''' returns False on a lookup error, such an error also leads to a CREATE attempt.
    ''' </summary>
    Public Sub CheckRawIPMsInDb()
        Dim strDDL As String
        If IsTableInDatabase("RawIPMs") = False Then
            ' DateTimeOfRecord defaults to getdate(), so inserts that supply only Data still get a
            ' timestamp.
            strDDL = "CREATE TABLE RawIPMs " & _
                     "( DateTimeOfRecord datetime NOT NULL DEFAULT getdate(),  " & _
                     " Data nvarchar(2000) " & _
                     ") "

            Using connection As New OleDbConnection(Module1.CnxnString)
                ' Use base class to create it.
                Dim command As New OleDbCommand(strDDL, connection)
                connection.Open()
                command.ExecuteNonQuery()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Can be called on every start-up, since the IF NOT EXISTS guard makes a repeat call do
    ''' nothing; for example, ("RawIPMs", "Source", "nvarchar(50)") gives ALTER TABLE RawIPMs ADD
    ''' Source nvarchar(50) only the first time. All three arguments are placed in the SQL text as
    ''' written, and errors are logged, not rethrown.
    ''' </summary>
    Public Sub EnsureColumnExists(ByVal TableName As String, ByVal ColumnName As String, ByVal Definition As String)
        ' Add the column to the table unless it already exists.
        Dim strDDL As String
10:     strDDL = "IF NOT EXISTS " & _
                 "    (SELECT * FROM syscolumns WHERE     id = object_id('" & TableName & "')     AND name = '" & ColumnName & "')   BEGIN     ALTER TABLE " & TableName & "     ADD " & ColumnName & " " & Definition & "   END"
20:     Try
30:         Using connection As New OleDbConnection(Module1.CnxnString)
                ' Use base class to create it.
40:             Dim command As New OleDbCommand(strDDL, connection)
50:             connection.Open()
60:             command.ExecuteNonQuery()
70:
            End Using
80:
        Catch Ex As Exception
100:        Dim strError As String = Ex.Message
110:        ErrorLog.LogError("modDatabaseStructure", "EnsureColumnExists", Erl(), strError, strDDL, "")
120:
        End Try
    End Sub

    ''' <summary>
    ''' xtype 'U' limits the match to user tables, so a view or procedure with the same name returns
    ''' False.
    ''' </summary>
    Public Function IsTableInDatabase(ByVal TableName As String) As Boolean
10:     Dim QueryString As String = "SELECT name FROM sysobjects WHERE xtype = 'U' AND name = ?"
20:     Dim IsInDatabase As Boolean = False

30:     Try
40:         Using connection As New OleDbConnection(Module1.CnxnString)
50:             Dim command As New OleDbCommand(QueryString, connection)
                ' OLE DB binds ? placeholders by position, so the parameter name does not matter;
                ' Nothing is sent as an empty string, which matches no table.
                command.Parameters.AddWithValue("?", If(TableName, ""))

60:             connection.Open()
                ' The reader is closed only when a row was found; otherwise it is left to the
                ' connection's disposal at the end of the Using block.
                Dim reader As OleDbDataReader
70:             reader = command.ExecuteReader()
80:             If (reader.HasRows = True) Then
90:                 IsInDatabase = True
100:                reader.Close()
110:
                End If
120:
            End Using
130:        Return IsInDatabase
        Catch Ex As Exception
150:        Dim strError As String = Err.Description
160:        Dim intErl As Integer = Erl()
170:        ErrorLog.LogError("modDatabaseStructure", "IsTableInDatabase", intErl, strError, QueryString, "")
180:
        End Try
190:    Return IsInDatabase
    End Function



End Module
