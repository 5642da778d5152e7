' Stand-in for System.Data.OleDb, whose Mono build throws "not implemented": the members the program
' calls, handed on to SqlClient (and so to the SQL Server stand-in). The program compiles this file
' in when it is not built on Windows; there the real provider stays.
Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        VarWChar = 202
    End Enum

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Connection As SqlClient.SqlConnection

        ''' <summary>The connection string less its Provider part goes to SqlClient.</summary>
        Public Sub New(ByVal ConnectionString As String)
            ' Only the Provider keyword is removed; any other keyword that only OLE DB knows goes
            ' on to SqlConnection, which rejects keywords it does not know, where OleDb would hand
            ' them to the provider.
            Dim Builder As New Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Builder.Remove("Provider")
            Connection = New SqlClient.SqlConnection(Builder.ConnectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property Value As Object
        Friend ReadOnly IsVarWChar As Boolean

        Friend Sub New(ByVal IsVarWChar As Boolean, ByVal Value As Object)
            Me.IsVarWChar = IsVarWChar
            Me.Value = Value
        End Sub
    End Class

    ''' <summary>The parameters bind to the "?" placeholders by position; their names are not used.</summary>
    Public Class OleDbParameterCollection
        Inherits Generic.List(Of OleDbParameter)

        ''' <summary>
        ''' Name and Type are ignored: every parameter added this way is later bound as nvarchar,
        ''' whatever OleDbType is passed, whereas OleDb uses the type given.
        ''' </summary>
        Public Overloads Function Add(ByVal Name As String, ByVal Type As OleDbType) As OleDbParameter
            Add(New OleDbParameter(True, Nothing))
            Return Me(Count - 1)
        End Function

        Public Function AddWithValue(ByVal Name As String, ByVal Value As Object) As OleDbParameter
            Add(New OleDbParameter(False, Value))
            Return Me(Count - 1)
        End Function
    End Class

    Public Class OleDbCommand
        Private ReadOnly CommandText As String
        Private ReadOnly Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal CommandText As String, ByVal Connection As OleDbConnection)
            Me.CommandText = CommandText
            Me.Connection = Connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return ToSqlCommand().ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(ToSqlCommand().ExecuteReader())
        End Function

        ''' <summary>Each "?" outside quoted text becomes @p1, @p2, ... bound to the parameter in that place.</summary>
        Private Function ToSqlCommand() As SqlClient.SqlCommand
            Dim Command As New SqlClient.SqlCommand("", Connection.Connection)
            Dim Text As New Global.System.Text.StringBuilder
            Dim InQuotes As Boolean = False
            For Each c As Char In CommandText
                If c = "'"c Then InQuotes = Not InQuotes
                If c = "?"c AndAlso Not InQuotes Then
                    Dim Name As String = "@p" & (Command.Parameters.Count + 1)
                    Dim Parameter As OleDbParameter = Parameters(Command.Parameters.Count)
                    Text.Append(Name)
                    With Command.Parameters.AddWithValue(Name, If(Parameter.Value, DBNull.Value))
                        If Parameter.IsVarWChar Then .SqlDbType = SqlDbType.NVarChar
                    End With
                Else
                    Text.Append(c)
                End If
            Next
            Command.CommandText = Text.ToString()
            Return Command
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly Reader As SqlClient.SqlDataReader

        Friend Sub New(ByVal Reader As SqlClient.SqlDataReader)
            Me.Reader = Reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Name As String) As Object
            Get
                Return Reader(Name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Sub Close()
            Reader.Close()
        End Sub
    End Class

End Namespace
