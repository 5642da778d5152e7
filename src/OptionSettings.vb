''' <summary>
''' Stores and reads named option values in the Options table, keyed by a description and a user
''' name, over an OleDb connection built from CnxnString. SaveOptionSetting sends one batch that
''' updates the matching row or inserts a new one. GetOptionSetting returns the stored contents, or
''' the caller's default when nothing matches. Both methods catch every exception, pass it with the
''' SQL text to ErrorLog.LogError and do not rethrow.
''' </summary>
Module OptionSettings

    Public Sub SaveOptionSetting(ByVal Description As String, ByVal Contents As String, Optional ByVal UserName As String = "")
10:
        ' Declared before Try and set to empty text so the handler can log whatever SQL was built
        ' before the failure.
        Dim vSQL As String = ""

        Dim vNewContents As String
        Dim vNewUserName As String

20:
        Try
30:
            vNewContents = AddTicks(Contents)
40:
            vNewUserName = AddTicks(UserName)

50:
            ' The IF EXISTS ... UPDATE ... ELSE INSERT batch runs as one command, so saving the
            ' same description and user twice leaves one row holding the newer contents.
            vSQL = "IF EXISTS (SELECT * FROM Options WHERE            " & _
           "Description = '" & AddTicks(Description) & "'            " & _
           "AND UserName = '" & vNewUserName & "') " & _
           "  UPDATE Options " & _
           "  SET Contents = '" & vNewContents & "' " & _
           "  WHERE Description = '" & AddTicks(Description) & "' " & _
           "  AND UserName = '" & vNewUserName & "' " & _
           "ELSE " & _
           "  INSERT INTO Options " & _
           "  (Description, Contents, UserName ) VALUES ( " & _
           "  '" & AddTicks(Description) & "', " & _
           "  '" & vNewContents & "', " & _
           "  '" & vNewUserName & "')"

60:
            Using DbCnxn As New Data.OleDb.OleDbConnection(CnxnString)

70:
                Dim DbCmd As New Data.OleDb.OleDbCommand(vSQL, DbCnxn)
80:
                DbCnxn.Open()
90:
                DbCmd.ExecuteNonQuery()
100:
            End Using

110:
        Catch ex As Exception
120:
            Dim vError As String = Err.Description
130:
            ' Erl returns the nearest numeric label passed before the exception, which tells the
            ' log which step failed.
            Dim vLineNo As Integer = Erl()
140:
            ErrorLog.LogError("OptionSettings", "SaveOptionSetting", vLineNo, vError, vSQL, "")
150:
        End Try

    End Sub

    Public Function GetOptionSetting(ByVal Description As String, ByVal DefaultValue As String, Optional ByVal UserName As String = "") As String
        Dim vSQL As String, vReturnVal As String, vError As String

10:
        ' The default is set before anything can fail, so the caller gets it both when no row
        ' matches and when an error is logged.
        vReturnVal = DefaultValue
20:
        vSQL = ""
30:
        Try

40:
            ' COALESCE makes a NULL UserName compare as empty text, so rows stored without a user
            ' name, such as the one GetControlID inserts, are found when no user is given.
            vSQL = "SELECT Contents FROM Options WHERE Description = '" & AddTicks(Description) & _
            "' AND COALESCE(UserName, '') = '" & AddTicks(UserName) & "'"

50:
            Using DbCnxn As New Data.OleDb.OleDbConnection(CnxnString)
60:
                Dim DbCmd As New Data.OleDb.OleDbCommand(vSQL, DbCnxn)
70:
                DbCnxn.Open()
80:
                Dim DbReader As Data.OleDb.OleDbDataReader = DbCmd.ExecuteReader
90:
                If DbReader.HasRows Then
100:
                    ' When several rows match, each pass overwrites the result, so the last row
                    ' read is returned.
                    Do While DbReader.Read
110:
                        vReturnVal = DbReader.Item("Contents").ToString
120:
                    Loop
130:
                    DbReader.Close()
140:
                End If
150:
            End Using
160:
        Catch ex As Exception
170:
            vError = Err.Description
180:
            Dim vLineNo As Integer = Erl()
190:
            ErrorLog.LogError("OptionSettings", "GetOptionSetting", vLineNo, vError, vSQL, "")
200:
        End Try
210:
        Return vReturnVal
    End Function

End Module
