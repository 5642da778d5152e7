' Stand-in for SQL Server, which can't be had here: listens on 127.0.0.1:1433, answers SqlClient in
' TDS and runs the program's T-SQL on PostgreSQL. Started by stubs/sqlserver.sh.
Module Program
    ''' <summary>The PostgreSQL database that holds the data; SQLSERVER_STUB_PG overrides it.</summary>
    Public ReadOnly PostgreSql As String = If(Environment.GetEnvironmentVariable("SQLSERVER_STUB_PG"), "Host=127.0.0.1;Username=ipms;Password=ipms;Database=ipms")

    ''' <summary>What PostgreSQL lacks of SQL Server's built-ins that the program's T-SQL uses.</summary>
    Private ReadOnly BuiltIns As String() = {
        "CREATE EXTENSION IF NOT EXISTS citext",
        "CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp(3) LANGUAGE sql AS 'SELECT localtimestamp(3)'",
        "CREATE OR REPLACE FUNCTION object_id(text) RETURNS int LANGUAGE sql AS 'SELECT oid::int FROM pg_class WHERE relnamespace = ''public''::regnamespace AND lower(relname) = lower($1)'",
        "CREATE OR REPLACE VIEW sysobjects AS SELECT oid::int AS id, relname::citext AS name, (CASE relkind WHEN 'r' THEN 'U' ELSE 'V' END)::varchar(2) AS xtype FROM pg_class WHERE relnamespace = 'public'::regnamespace AND relkind IN ('r', 'v')",
        "CREATE OR REPLACE VIEW syscolumns AS SELECT attrelid::int AS id, attname::citext AS name FROM pg_attribute WHERE attnum > 0 AND NOT attisdropped",
        "CREATE OR REPLACE FUNCTION tsql_coalesce(text, text) RETURNS text LANGUAGE sql AS 'SELECT COALESCE($1, $2)'",
        "CREATE OR REPLACE FUNCTION tsql_coalesce(timestamp, text) RETURNS timestamp LANGUAGE sql AS 'SELECT COALESCE($1, CASE WHEN $2 = '''' THEN timestamp ''1900-01-01'' ELSE $2::timestamp END)'",
        "CREATE OR REPLACE FUNCTION tsql_add(varchar, int) RETURNS int LANGUAGE sql AS 'SELECT $1::int + $2'",
        "DO 'BEGIN CREATE OPERATOR + (LEFTARG = varchar, RIGHTARG = int, FUNCTION = tsql_add); EXCEPTION WHEN duplicate_function THEN NULL; END'"}

    ''' <summary>Args: the schema file (T-SQL), run through the stand-in when the database has no tables.</summary>
    Sub Main(ByVal Args As String())
        Using Db As New NpgsqlConnection(PostgreSql)
            Db.Open()
            For Each Sql As String In BuiltIns
                Call New NpgsqlCommand(Sql, Db).ExecuteNonQuery()
            Next
            Db.ReloadTypes()
            Dim Tables As Object = New NpgsqlCommand("SELECT count(*) FROM sysobjects WHERE xtype = 'U'", Db).ExecuteScalar()
            If Args.Length > 0 AndAlso CLng(Tables) = 0 Then
                TSql.Run(Db, File.ReadAllText(Args(0)), New Dictionary(Of String, Object), Sub(Reader) Return)
            End If
        End Using
        Dim Listener As New TcpListener(IPAddress.Loopback, 1433)
        Listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433")
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Session As New Thread(Sub() Call New TdsSession(Client).Run()) With {.IsBackground = True}
            Session.Start()
        Loop
    End Sub
End Module
