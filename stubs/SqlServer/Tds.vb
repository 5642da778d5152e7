' Part of the SQL Server stand-in: one client's TDS conversation (PRELOGIN, LOGIN7, SQL batches,
' sp_executesql calls and attention), with results and errors sent back as TDS tokens.
Public Class TdsSession
    Private Const PreLogin As Byte = &H12, Login As Byte = &H10, SqlBatch As Byte = 1, Rpc As Byte = 3, Attention As Byte = 6, Reply As Byte = 4
    Private Const DoneToken As Byte = &HFD, DoneProc As Byte = &HFE, DoneInProc As Byte = &HFF
    Private Const DoneMore As Short = 1, DoneError As Short = 2, DoneCount As Short = &H10, DoneAttention As Short = &H20
    ''' <summary>SQL_Latin1_General_CP1_CI_AS.</summary>
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly Client As TcpClient
    Private ReadOnly Stream As NetworkStream
    Private PacketSize As Integer = 4096
    Private Db As NpgsqlConnection
    Private Output As BinaryWriter
    ''' <summary>The DONE of the last statement, written once it is known whether more follow.</summary>
    Private PendingDone As Tuple(Of Short, Long)

    Public Sub New(ByVal Client As TcpClient)
        Me.Client = Client
        Stream = Client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim Type As Byte
                Dim Message As Byte() = ReadMessage(Type)
                If Message Is Nothing Then Exit Do
                Output = New BinaryWriter(New MemoryStream, Encoding.Unicode)
                Select Case Type
                    Case PreLogin : WritePreLogin()
                    Case Login : DoLogin(Message)
                    Case SqlBatch : DoBatch(Encoding.Unicode.GetString(Message, HeadersLength(Message), Message.Length - HeadersLength(Message)), Nothing)
                    Case Rpc : DoRpc(Message)
                    ' Messages are handled one at a time, so a batch has run to its end before an
                    ' attention is read; it cancels nothing and is only acknowledged, whereas SQL
                    ' Server stops the running request.
                    Case Attention : WriteDone(DoneToken, DoneAttention, 0)
                    ' Any other message type, such as the transaction manager requests SQL Server
                    ' answers, ends the session: the exception goes to standard error and the
                    ' connection is closed.
                    Case Else : Throw New InvalidDataException("TDS message type " & Type & " is not supported.")
                End Select
                SendMessage(CType(Output.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("SQL Server stand-in: " & ex.Message)
        Finally
            Db?.Dispose()
            Client.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream
        Dim Header(7) As Byte
        Do
            If Not ReadFully(Header) Then Return Nothing
            Type = Header(0)
            Dim Body((Header(2) * 256 + Header(3)) - 9) As Byte
            If Not ReadFully(Body) Then Return Nothing
            Message.Write(Body, 0, Body.Length)
        Loop Until (Header(1) And 1) = 1
        Return Message.ToArray()
    End Function

    Private Function ReadFully(ByVal Buffer As Byte()) As Boolean
        Dim Done As Integer = 0
        While Done < Buffer.Length
            Dim Count As Integer = Stream.Read(Buffer, Done, Buffer.Length - Done)
            If Count = 0 Then Return False
            Done += Count
        End While
        Return True
    End Function

    ''' <summary>Sends a reply in packets of the agreed size, the last marked end of message.</summary>
    Private Sub SendMessage(ByVal Payload As Byte())
        Dim Offset As Integer = 0
        Dim Id As Integer = 1
        Do
            Dim Size As Integer = Math.Min(PacketSize - 8, Payload.Length - Offset)
            Dim Last As Boolean = Offset + Size = Payload.Length
            Dim Header As Byte() = {Reply, CByte(If(Last, 1, 0)), CByte((Size + 8) >> 8), CByte((Size + 8) And 255), 0, 0, CByte(Id And 255), 0}
            Stream.Write(Header, 0, 8)
            Stream.Write(Payload, Offset, Size)
            Offset += Size
            Id += 1
        Loop Until Offset = Payload.Length
    End Sub

    ''' <summary>Version 16.0, and encryption not supported, so the conversation stays plain.</summary>
    Private Sub WritePreLogin()
        Output.Write(New Byte() {0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 2, 0, 23, 0, 1, &HFF, 16, 0, 3, &HE8, 0, 0, 2, 0})
    End Sub

    ''' <summary>Any login is accepted: the stand-in keeps one database and opens it for each client.</summary>
    Private Sub DoLogin(ByVal Message As Byte())
        PacketSize = BitConverter.ToInt32(Message, 8)
        Dim Database As String = Encoding.Unicode.GetString(Message, BitConverter.ToUInt16(Message, 68), 2 * BitConverter.ToUInt16(Message, 70))
        Db = New NpgsqlConnection(Program.PostgreSql)
        Db.Open()
        ' The database named in the login is echoed back as the current one unchecked, and an
        ' empty name stays empty, where SQL Server refuses an unknown database and otherwise uses
        ' the login's default.
        WriteEnvChange(1, Database, "master")
        Output.Write(CByte(&HE3))
        Output.Write(CShort(3 + Collation.Length))
        Output.Write(New Byte() {7, CByte(Collation.Length)})
        Output.Write(Collation)
        Output.Write(CByte(0))
        WriteEnvChange(2, "us_english", "")
        Dim Name As String = "Microsoft SQL Server"
        Output.Write(CByte(&HAD))
        Output.Write(CShort(1 + 4 + 1 + 2 * Name.Length + 4))
        Output.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarChar(Name)
        Output.Write(New Byte() {16, 0, 3, &HE8})
        WriteEnvChange(4, CStr(PacketSize), CStr(PacketSize))
        WriteDone(DoneToken, 0, 0)
    End Sub

    ''' <summary>sp_executesql: the statement, the parameters' declarations, then the parameters.</summary>
    Private Sub DoRpc(ByVal Message As Byte())
        Dim Reader As New BinaryReader(New MemoryStream(Message), Encoding.Unicode)
        Reader.BaseStream.Position = HeadersLength(Message)
        Dim NameLength As UShort = Reader.ReadUInt16()
        Dim Procedure As String = If(NameLength = &HFFFF, "#" & Reader.ReadUInt16(), New String(Reader.ReadChars(NameLength)))
        If Procedure <> "#10" AndAlso Not Procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Only sp_executesql is supported, not " & Procedure & ".")
        End If
        Reader.ReadUInt16()
        Dim Values As New List(Of Object)
        Dim Parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While Reader.BaseStream.Position < Message.Length
            Dim Name As String = New String(Reader.ReadChars(Reader.ReadByte()))
            Reader.ReadByte()
            Dim Value As Object = ReadValue(Reader)
            Values.Add(Value)
            ' The second value, the parameters' declarations, is never read, so declared types
            ' play no part and the values reach PostgreSQL as text of unknown type.
            If Values.Count > 2 Then Parameters(Name) = Value
        End While
        DoBatch(CStr(Values(0)), Parameters)
    End Sub

    ''' <summary>A parameter's TYPE_INFO and value, nvarchar (up to nvarchar(max)); NULL as DBNull.</summary>
    Private Shared Function ReadValue(ByVal Reader As BinaryReader) As Object
        Dim Type As Byte = Reader.ReadByte()
        Select Case Type
            Case &HE7
                Dim MaxLength As UShort = Reader.ReadUInt16()
                Reader.ReadBytes(5)
                Dim Bytes As Byte()
                If MaxLength = &HFFFF Then
                    If Reader.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return DBNull.Value
                    Dim Chunks As New MemoryStream
                    Do
                        Dim Chunk As Integer = Reader.ReadInt32()
                        If Chunk = 0 Then Exit Do
                        Chunks.Write(Reader.ReadBytes(Chunk), 0, Chunk)
                    Loop
                    Bytes = Chunks.ToArray()
                Else
                    Dim Length As UShort = Reader.ReadUInt16()
                    If Length = &HFFFF Then Return DBNull.Value
                    Bytes = Reader.ReadBytes(Length)
                End If
                Return Encoding.Unicode.GetString(Bytes)
            Case Else
                Throw New InvalidDataException("Parameter type " & Type & " is not supported.")
        End Select
    End Function

    Private Shared Function HeadersLength(ByVal Message As Byte()) As Integer
        Return BitConverter.ToInt32(Message, 0)
    End Function

    ''' <summary>Runs the batch; each statement's rows and count go back, an error as an ERROR token.</summary>
    Private Sub DoBatch(ByVal Sql As String, ByVal Parameters As Dictionary(Of String, Object))
        Dim IsRpc As Boolean = Parameters IsNot Nothing
        Dim Done As Byte = If(IsRpc, DoneInProc, DoneToken)
        PendingDone = Nothing
        Try
            TSql.Run(Db, Sql, If(Parameters, New Dictionary(Of String, Object)), Sub(Reader) WriteResult(Reader, Done))
        Catch ex As Exception
            ' Any failure ends the whole batch, keeping the results already written, whereas SQL
            ' Server goes on after many statement-level errors; number, state and severity are
            ' always the same.
            FlushDone(Done, True)
            WriteError(If(TryCast(ex, PostgresException)?.MessageText, ex.Message))
            WriteDone(If(IsRpc, DoneProc, DoneToken), DoneError, 0)
            Return
        End Try
        If IsRpc Then
            FlushDone(Done, True)
            Output.Write(New Byte() {&H79, 0, 0, 0, 0})
            WriteDone(DoneProc, 0, 0)
        ElseIf PendingDone Is Nothing Then
            WriteDone(DoneToken, 0, 0)
        Else
            FlushDone(Done, False)
        End If
    End Sub

    Private Sub FlushDone(ByVal Done As Byte, ByVal More As Boolean)
        If PendingDone Is Nothing Then Return
        WriteDone(Done, PendingDone.Item1 Or If(More, DoneMore, 0S), PendingDone.Item2)
        PendingDone = Nothing
    End Sub

    ''' <summary>Text as NVARCHAR, integers as INT (bigint as BIGINT), dates as DATETIME.</summary>
    Private Sub WriteResult(ByVal Reader As NpgsqlDataReader, ByVal Done As Byte)
        FlushDone(Done, True)
        Dim Count As Long = Reader.RecordsAffected
        If Reader.FieldCount > 0 Then
            Dim Types As Type() = Enumerable.Range(0, Reader.FieldCount).Select(Function(c) Reader.GetFieldType(c)).ToArray()
            Output.Write(CByte(&H81))
            Output.Write(CShort(Types.Length))
            For c As Integer = 0 To Types.Length - 1
                Output.Write(0)
                Output.Write(CShort(1))
                Select Case Type.GetTypeCode(Types(c))
                    Case TypeCode.Int16, TypeCode.Int32 : Output.Write(New Byte() {&H26, 4})
                    Case TypeCode.Int64 : Output.Write(New Byte() {&H26, 8})
                    Case TypeCode.DateTime : Output.Write(New Byte() {&H6F, 8})
                    ' Every other column type, including decimal, floating-point, boolean and GUID
                    ' columns, is described as nvarchar and sent as its ToString text, where SQL
                    ' Server would send those types.
                    Case Else
                        Output.Write(New Byte() {&HE7, &H40, &H1F})
                        Output.Write(Collation)
                End Select
                WriteBVarChar(Reader.GetName(c))
            Next
            Count = 0
            While Reader.Read()
                Output.Write(CByte(&HD1))
                For c As Integer = 0 To Types.Length - 1
                    WriteValue(Types(c), Reader.GetValue(c))
                Next
                Count += 1
            End While
        End If
        PendingDone = Tuple.Create(If(Count >= 0, DoneCount, 0S), Math.Max(Count, 0))
    End Sub

    Private Sub WriteValue(ByVal Type As Type, ByVal Value As Object)
        Dim IsNull As Boolean = Value Is DBNull.Value
        Select Case System.Type.GetTypeCode(Type)
            Case TypeCode.Int16, TypeCode.Int32
                Output.Write(CByte(If(IsNull, 0, 4)))
                If Not IsNull Then Output.Write(CInt(Value))
            Case TypeCode.Int64
                Output.Write(CByte(If(IsNull, 0, 8)))
                If Not IsNull Then Output.Write(CLng(Value))
            Case TypeCode.DateTime
                Output.Write(CByte(If(IsNull, 0, 8)))
                If Not IsNull Then
                    Dim Time As DateTime = CDate(Value)
                    Output.Write(CInt((Time.Date - New DateTime(1900, 1, 1)).TotalDays))
                    Output.Write(CUInt(Math.Round(Time.TimeOfDay.TotalMilliseconds * 0.3)))
                End If
            Case Else
                If IsNull Then
                    Output.Write(&HFFFFUS)
                Else
                    Dim Bytes As Byte() = Encoding.Unicode.GetBytes(Value.ToString())
                    Output.Write(CUShort(Bytes.Length))
                    Output.Write(Bytes)
                End If
        End Select
    End Sub

    Private Sub WriteDone(ByVal Token As Byte, ByVal Status As Short, ByVal Count As Long)
        Output.Write(Token)
        Output.Write(Status)
        Output.Write(CShort(&HC1))
        Output.Write(Count)
    End Sub

    Private Sub WriteError(ByVal Message As String)
        Dim Server As String = "127.0.0.1"
        Output.Write(CByte(&HAA))
        Output.Write(CShort(4 + 1 + 1 + 2 + 2 * Message.Length + 1 + 2 * Server.Length + 1 + 4))
        Output.Write(50000)
        Output.Write(New Byte() {1, 16})
        Output.Write(CShort(Message.Length))
        Output.Write(Encoding.Unicode.GetBytes(Message))
        WriteBVarChar(Server)
        WriteBVarChar("")
        Output.Write(1)
    End Sub

    Private Sub WriteEnvChange(ByVal Type As Byte, ByVal NewValue As String, ByVal OldValue As String)
        Output.Write(CByte(&HE3))
        Output.Write(CShort(1 + 1 + 2 * NewValue.Length + 1 + 2 * OldValue.Length))
        Output.Write(Type)
        WriteBVarChar(NewValue)
        WriteBVarChar(OldValue)
    End Sub

    Private Sub WriteBVarChar(ByVal Text As String)
        Output.Write(CByte(Text.Length))
        Output.Write(Encoding.Unicode.GetBytes(Text))
    End Sub
End Class
