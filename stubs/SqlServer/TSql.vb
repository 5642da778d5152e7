' Part of the SQL Server stand-in: reads a T-SQL batch, splits it into statements, and runs each on
' PostgreSQL, translating what differs. IF conditions are evaluated here, so IF ... ELSE and
' BEGIN ... END work without a procedural language.
Module TSql

    ''' <summary>
    ''' Only these words start a new statement; T-SQL statements such as DECLARE, EXEC or WHILE are
    ''' not among them, so their words join the statement before them or go to PostgreSQL
    ''' untranslated, where SQL Server would run them.
    ''' </summary>
    Private ReadOnly Starters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "IF", "ELSE", "BEGIN", "END"}

    Private Class Statement
        Public Tokens As List(Of String)
        Public Condition As List(Of String)
        Public Body As List(Of Statement)
        Public ElseBody As List(Of Statement)
    End Class

    ''' <summary>
    ''' Runs the batch; Results gets the reader of each statement run, with its rows or its count.
    ''' Parameters are named as in the batch (@Code) and go to PostgreSQL as parameters.
    ''' </summary>
    Public Sub Run(ByVal Db As NpgsqlConnection, ByVal Sql As String, ByVal Parameters As Dictionary(Of String, Object), ByVal Results As Action(Of NpgsqlDataReader))
        Dim Tokens As List(Of String) = Tokenize(Sql)
        Dim Position As Integer = 0
        Execute(Db, ParseList(Tokens, Position, False), Parameters, Results)
    End Sub

    Private Sub Execute(ByVal Db As NpgsqlConnection, ByVal Statements As List(Of Statement), ByVal Parameters As Dictionary(Of String, Object), ByVal Results As Action(Of NpgsqlDataReader))
        For Each S As Statement In Statements
            If S.Condition Is Nothing Then
                Using Command As NpgsqlCommand = Translate(Db, S.Tokens, Parameters), Reader As NpgsqlDataReader = Command.ExecuteReader()
                    Results(Reader)
                End Using
            Else
                Dim Test As New List(Of String) From {"SELECT", "CASE", "WHEN"}
                Test.AddRange(S.Condition)
                Test.AddRange({"THEN", "1", "ELSE", "0", "END"})
                Dim Branch As List(Of Statement) = If(CInt(Translate(Db, Test, Parameters).ExecuteScalar()) = 1, S.Body, S.ElseBody)
                If Branch IsNot Nothing Then Execute(Db, Branch, Parameters, Results)
            End If
        Next
    End Sub

    ''' <summary>
    ''' PostgreSQL's text for one statement: [names] and dbo. go, nvarchar and datetime become
    ''' varchar and timestamp, COALESCE takes SQL Server's conversions, TOP n becomes LIMIT n, and
    ''' each @name becomes a parameter of unknown type, so PostgreSQL converts it as SQL Server would.
    ''' </summary>
    Private Function Translate(ByVal Db As NpgsqlConnection, ByVal Tokens As List(Of String), ByVal Parameters As Dictionary(Of String, Object)) As NpgsqlCommand
        Dim Command As New NpgsqlCommand With {.Connection = Db}
        Dim Used As New List(Of String)
        Dim Text As New StringBuilder
        Dim Limit As String = ""
        Dim i As Integer = 0
        While i < Tokens.Count
            Dim Token As String = Tokens(i)
            Select Case Token.ToUpperInvariant()
                Case "DBO"
                    If i + 1 < Tokens.Count AndAlso Tokens(i + 1) = "." Then i += 1 : Token = ""
                Case "NVARCHAR" : Token = "varchar"
                Case "DATETIME" : Token = "timestamp(3)"
                Case "COALESCE" : Token = "tsql_coalesce"
                Case "TOP"
                    ' Unlike SQL Server, TOP is rewritten only right after SELECT, takes just the
                    ' next token as its count and becomes a LIMIT at the end of the whole
                    ' statement, so TOP (5) or a TOP inside a subquery does not give SQL Server's
                    ' result.
                    If i > 0 AndAlso Tokens(i - 1).ToUpperInvariant() = "SELECT" Then Limit = " LIMIT " & Tokens(i + 1) : i += 1 : Token = ""
            End Select
            If Token.StartsWith("@") Then
                If Not Used.Contains(Token, StringComparer.OrdinalIgnoreCase) Then
                    Used.Add(Token)
                    Dim Value As Object = Nothing
                    If Not Parameters.TryGetValue(Token, Value) Then Throw New ArgumentException("Must declare the scalar variable """ & Token & """.")
                    Command.Parameters.Add(New NpgsqlParameter With {.Value = Value, .NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown})
                End If
                Token = "$" & (Used.FindIndex(Function(u) String.Equals(u, Token, StringComparison.OrdinalIgnoreCase)) + 1)
            End If
            If Token <> "" Then
                If Text.Length > 0 AndAlso Token <> "." AndAlso Text(Text.Length - 1) <> "."c Then Text.Append(" ")
                Text.Append(Token)
            End If
            i += 1
        End While
        Command.CommandText = Text.ToString() & Limit
        Return Command
    End Function

    Private Function ParseList(ByVal Tokens As List(Of String), ByRef i As Integer, ByVal UntilEnd As Boolean) As List(Of Statement)
        Dim List As New List(Of Statement)
        While i < Tokens.Count
            If Tokens(i) = ";" Then
                i += 1
            ElseIf UntilEnd AndAlso Tokens(i).ToUpperInvariant() = "END" Then
                i += 1
                Return List
            Else
                List.Add(ParseStatement(Tokens, i))
            End If
        End While
        If UntilEnd Then Throw New ArgumentException("BEGIN without END")
        Return List
    End Function

    Private Function ParseStatement(ByVal Tokens As List(Of String), ByRef i As Integer) As Statement
        Dim First As String = Tokens(i).ToUpperInvariant()
        i += 1
        If First = "IF" Then
            Dim S As New Statement With {.Condition = ReadClause(Tokens, i, First)}
            S.Body = ParseBranch(Tokens, i)
            If i < Tokens.Count AndAlso Tokens(i).ToUpperInvariant() = "ELSE" Then
                i += 1
                S.ElseBody = ParseBranch(Tokens, i)
            End If
            Return S
        ElseIf First = "ELSE" OrElse First = "END" OrElse First = "BEGIN" Then
            Throw New ArgumentException("Incorrect syntax near '" & Tokens(i - 1) & "'.")
        End If
        Dim Statement As New Statement With {.Tokens = New List(Of String) From {Tokens(i - 1)}}
        Statement.Tokens.AddRange(ReadClause(Tokens, i, First))
        Return Statement
    End Function

    Private Function ParseBranch(ByVal Tokens As List(Of String), ByRef i As Integer) As List(Of Statement)
        If i >= Tokens.Count Then Throw New ArgumentException("Incorrect syntax near the end of the batch.")
        If Tokens(i).ToUpperInvariant() = "BEGIN" Then
            i += 1
            Return ParseList(Tokens, i, True)
        End If
        Return New List(Of Statement) From {ParseStatement(Tokens, i)}
    End Function

    ''' <summary>
    ''' The tokens up to the next statement outside parentheses and CASE ... END; in ALTER TABLE,
    ''' DROP and ALTER belong to the statement.
    ''' </summary>
    Private Function ReadClause(ByVal Tokens As List(Of String), ByRef i As Integer, ByVal First As String) As List(Of String)
        Dim Clause As New List(Of String)
        Dim Depth As Integer = 0
        Dim Cases As Integer = 0
        While i < Tokens.Count
            Dim Token As String = Tokens(i).ToUpperInvariant()
            Dim InAlter As Boolean = First = "ALTER" AndAlso (Token = "DROP" OrElse Token = "ALTER")
            If Depth = 0 AndAlso Cases = 0 AndAlso ((Starters.Contains(Token) AndAlso Not InAlter) OrElse Token = ";") Then Exit While
            If Token = "(" Then Depth += 1
            If Token = ")" Then Depth -= 1
            If Token = "CASE" Then Cases += 1
            If Token = "END" Then Cases -= 1
            Clause.Add(Tokens(i))
            i += 1
        End While
        Return Clause
    End Function

    ''' <summary>
    ''' Words, @names, numbers, 'strings' (N'strings' lose their N), [names] without their brackets,
    ''' and single punctuation or two-character comparisons. Comments (--) are dropped.
    ''' </summary>
    Private Function Tokenize(ByVal Sql As String) As List(Of String)
        Dim Tokens As New List(Of String)
        Dim i As Integer = 0
        While i < Sql.Length
            Dim c As Char = Sql(i)
            Dim Start As Integer = i
            If Char.IsWhiteSpace(c) Then
                i += 1
                Continue While
            ElseIf c = "-"c AndAlso i + 1 < Sql.Length AndAlso Sql(i + 1) = "-"c Then
                i = Sql.IndexOf(vbLf, i)
                If i < 0 Then i = Sql.Length
                Continue While
            ElseIf c = "["c Then
                i = Sql.IndexOf("]"c, i) + 1
                Tokens.Add(Sql.Substring(Start + 1, i - Start - 2))
                Continue While
            ElseIf c = "'"c OrElse (Char.ToUpperInvariant(c) = "N"c AndAlso i + 1 < Sql.Length AndAlso Sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1 : Start = i
                i += 1
                While i < Sql.Length AndAlso Not (Sql(i) = "'"c AndAlso (i + 1 = Sql.Length OrElse Sql(i + 1) <> "'"c))
                    i += If(Sql(i) = "'"c, 2, 1)
                End While
                i += 1
            ElseIf Char.IsLetterOrDigit(c) OrElse "_@#$".Contains(c) Then
                Do
                    i += 1
                Loop While i < Sql.Length AndAlso (Char.IsLetterOrDigit(Sql(i)) OrElse "_@#$".Contains(Sql(i)))
            ElseIf i + 1 < Sql.Length AndAlso {"<>", "<=", ">=", "!="}.Contains(Sql.Substring(i, 2)) Then
                i += 2
            Else
                i += 1
            End If
            Tokens.Add(Sql.Substring(Start, Math.Min(i, Sql.Length) - Start))
        End While
        Return Tokens
    End Function

End Module
