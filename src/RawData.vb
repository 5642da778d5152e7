''' <summary>
''' Holds one raw message with a timestamp and appends the message text as a new row in RawIPMs.
''' Save writes only Data, so DateTimeOfRecord is not stored.
''' </summary>
Public Class RawData

    Private m_DateTimeOfRecord As DateTime
    Private m_Data As String

    Public Property DateTimeOfRecord() As DateTime
        Get
            Return Me.m_DateTimeOfRecord
        End Get
        Set(ByVal Value As DateTime)
            Me.m_DateTimeOfRecord = Value
        End Set
    End Property

    Public Property Data() As String
        Get
            Return Me.m_Data
        End Get
        Set(ByVal value As String)
            Me.m_Data = value
        End Set
    End Property

    Public Sub Save()
        ' Data is trimmed in place to 2000 characters before AddTicks. A 2500-character message
        ' keeps its first 2000, and the object's own Data changes too.
        If m_Data.Length > 2000 Then
            m_Data = m_Data.Substring(0, 2000)
        End If
        Dim vSQL As String = "INSERT INTO RawIPMs (Data) VALUES ('" & AddTicks(m_Data) & "')"
        Using DbCnxn As New Data.OleDb.OleDbConnection(CnxnString)
            Dim DbCmd As New Data.OleDb.OleDbCommand(vSQL, DbCnxn)
            DbCnxn.Open()
            DbCmd.ExecuteNonQuery()
        End Using
    End Sub


End Class
