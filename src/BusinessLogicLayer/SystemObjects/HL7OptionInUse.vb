' Maps rows of the HL7OptionInUse table to objects and writes them back. Reads go through
' INI.ExecuteDataReader, which returns an open reader. PopulateHL7OptionInUseList or a
' GetHL7OptionInUse overload then walks that reader, copies each row into an instance with
' PopulateHL7OptionInUse, and closes it, which also closes its connection. Save builds an INSERT
' or UPDATE and runs it through INI.ExecuteNonQuery. Text values are bound as parameters through
' TextParameter, while InUse is placed in the SQL text as a number; all of this needs INI.GetINI
' to have set the connection string first.
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Server

Namespace BusinessLogicLayer.SystemObjects
''' <summary>
''' One instance holds one row, keyed in practice by the combination of Code, Description, ListType
''' and ApplicationType, which is what the lookups and the UPDATE match on.
''' </summary>
Public Class HL7OptionInUse
    ''' <summary>
    ''' Code that is to appear in HL7 output.
    ''' </summary>
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property
    Private _Code As String


    ''' <summary>
    ''' The displayed user-friendly option.
    ''' </summary>
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property
    Private _Description As String


    ''' <summary>
    ''' Type of list the entry belongs to, e.g. Species, Race, Action...
    ''' </summary>
    Public Property ListType() As String
        Get
            Return _ListType
        End Get
        Set(ByVal value As String)
            _ListType = value
        End Set
    End Property
    Private _ListType As String


    ''' <summary>
    ''' HL7Creator or HL7Parser
    ''' </summary>
    Public Property ApplicationType() As String
        Get
            Return _ApplicationType
        End Get
        Set(ByVal value As String)
            _ApplicationType = value
        End Set
    End Property
    Private _ApplicationType As String


    ''' <summary>
    ''' Whether the option is to be displayed and used in the switches.
    ''' </summary>
    Public Property InUse() As Byte
        Get
            Return _InUse
        End Get
        Set(ByVal value As Byte)
            _InUse = value
        End Set
    End Property
    ''' <summary>
    ''' A Byte, so any value from 0 to 255 can be stored; when read back, CByte of a column value
    ''' above 255 raises an overflow.
    ''' </summary>
    Private _InUse As Byte


    ''' <summary>
    ''' Chooses which statement Save builds; ESaveActionAdd is 0 and ESaveActionUpdate is 1.
    ''' </summary>
    Public Enum ESaveAction
        ESaveActionAdd = 0
        ESaveActionUpdate = 1
    End Enum
    ''' <summary>
    ''' An untyped ArrayList, so items come back as Object and callers must cast them to
    ''' HL7OptionInUse.
    ''' </summary>
    Public Class HL7OptionInUseCollection
        Inherits ArrayList
    End Class

    Private Shared Function TextParameter(ByVal Name As String, ByVal Value As String) As SqlParameter
        Return New SqlParameter(Name, If(Value, ""))
    End Function

    ''' <summary>
    ''' Copies the reader's current row into the given instance; a DBNull column leaves that
    ''' property as it was, and a missing column name makes the reader's indexer throw. The result
    ''' is always True.
    ''' </summary>
    Public Shared Function PopulateHL7OptionInUse(ByVal HL7OptionInUseInstance As HL7OptionInUse, ByVal HL7OptionInUseReader As SqlDataReader, ByVal CurrentUser As String) As Boolean

        With HL7OptionInUseInstance
            If HL7OptionInUseReader("Code") IsNot System.DBNull.Value Then
                .Code = CStr(HL7OptionInUseReader("Code"))
            End If

            If HL7OptionInUseReader("Description") IsNot System.DBNull.Value Then
                .Description = CStr(HL7OptionInUseReader("Description"))
            End If

            If HL7OptionInUseReader("ListType") IsNot System.DBNull.Value Then
                .ListType = CStr(HL7OptionInUseReader("ListType"))
            End If

            If HL7OptionInUseReader("ApplicationType") IsNot System.DBNull.Value Then
                .ApplicationType = CStr(HL7OptionInUseReader("ApplicationType"))
            End If

            If HL7OptionInUseReader("InUse") IsNot System.DBNull.Value Then
                .InUse = CByte(HL7OptionInUseReader("InUse"))
            End If

        End With
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty collection when the reader is Nothing, already closed,
    ''' or has no rows, so every caller must test for Nothing before using the result.
    ''' </summary>
    Public Shared Function PopulateHL7OptionInUseList(ByVal HL7OptionInUseReader As SqlDataReader, ByVal CurrentUser As String) As HL7OptionInUseCollection
        Dim HL7OptionInUseList As New HL7OptionInUseCollection

        If HL7OptionInUseReader Is Nothing Then
            HL7OptionInUseList = Nothing
            Return Nothing
        End If

        If HL7OptionInUseReader.IsClosed Then
            HL7OptionInUseList = Nothing
            Return Nothing
        End If

        ' This Read both detects the empty case and moves onto the first row, which is why the
        ' first instance is built before the loop.
        If Not HL7OptionInUseReader.Read Then
            'Empty Reader
            HL7OptionInUseList = Nothing
            HL7OptionInUseReader.Close()
            Return Nothing
        End If

        Dim HL7OptionInUseInstance As HL7OptionInUse
        HL7OptionInUseInstance = New HL7OptionInUse
        PopulateHL7OptionInUse(HL7OptionInUseInstance, HL7OptionInUseReader, CurrentUser)
        HL7OptionInUseList.Add(HL7OptionInUseInstance)

        While HL7OptionInUseReader.Read
            HL7OptionInUseInstance = New HL7OptionInUse
            PopulateHL7OptionInUse(HL7OptionInUseInstance, HL7OptionInUseReader, CurrentUser)
            HL7OptionInUseList.Add(HL7OptionInUseInstance)
        End While


        ' Closing the reader also closes its connection, because INI.ExecuteDataReader opened it
        ' with CommandBehavior.CloseConnection.
        HL7OptionInUseReader.Close()
        HL7OptionInUseReader = Nothing

        Return HL7OptionInUseList
    End Function

    ''' <summary>
    ''' Returns every row for one list and application type, or Nothing when the query fails or
    ''' finds no rows.
    ''' </summary>
    Public Shared Function GetHL7OptionInUseList(ByVal ListType As String, ByVal ApplicationType As String, ByVal CurrentUser As String) As HL7OptionInUseCollection

        ' No ORDER BY is given, so the list comes back in whatever order the server returns the
        ' rows.
        Dim FetchQuery As String = "SELECT * FROM HL7OptionInUse WHERE ListType = @ListType AND ApplicationType = @ApplicationType"

        Dim HL7OptionInUseReader As SqlDataReader = INI.ExecuteDataReader(System.Data.CommandType.Text, FetchQuery, _
            TextParameter("@ListType", ListType), _
            TextParameter("@ApplicationType", ApplicationType))

        Return PopulateHL7OptionInUseList(HL7OptionInUseReader, CurrentUser)

    End Function

    ''' <summary>
    ''' Fills this instance from the first row matching Description, ListType and ApplicationType
    ''' and returns True. When several codes share a description, the first row the server returns
    ''' wins, with no ORDER BY. On failure or no match it returns False and leaves the instance
    ''' unchanged.
    ''' </summary>
    Public Function GetHL7OptionInUse(ByVal Description As String, ByVal ListType As String, ByVal ApplicationType As String, ByVal CurrentUser As String) As Boolean
        Dim FetchQuery As String = "SELECT * FROM HL7OptionInUse WHERE Description = @Description AND ListType = @ListType AND ApplicationType = @ApplicationType "
        Dim HL7OptionInUseReader As SqlDataReader = INI.ExecuteDataReader(System.Data.CommandType.Text, FetchQuery, _
            TextParameter("@Description", Description), _
            TextParameter("@ListType", ListType), _
            TextParameter("@ApplicationType", ApplicationType))

        If HL7OptionInUseReader Is Nothing Then
            Return False
        End If

        If HL7OptionInUseReader.IsClosed Then
            HL7OptionInUseReader = Nothing
            Return False
        End If

        If Not HL7OptionInUseReader.Read Then
            HL7OptionInUseReader.Close()
            HL7OptionInUseReader = Nothing
            Return False
        End If
        PopulateHL7OptionInUse(Me, HL7OptionInUseReader, CurrentUser)
        HL7OptionInUseReader.Close()
        HL7OptionInUseReader = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Same as the overload above but also matches Code, so it finds the exact row a later Save
    ''' with ESaveActionUpdate will target.
    ''' </summary>
    Public Function GetHL7OptionInUse(ByVal Code As String, ByVal Description As String, ByVal ListType As String, ByVal ApplicationType As String, ByVal CurrentUser As String) As Boolean
        Dim FetchQuery As String = "SELECT * FROM HL7OptionInUse WHERE Code = @Code AND Description = @Description AND ListType = @ListType AND ApplicationType = @ApplicationType "
        Dim HL7OptionInUseReader As SqlDataReader = INI.ExecuteDataReader(System.Data.CommandType.Text, FetchQuery, _
            TextParameter("@Code", Code), _
            TextParameter("@Description", Description), _
            TextParameter("@ListType", ListType), _
            TextParameter("@ApplicationType", ApplicationType))

        If HL7OptionInUseReader Is Nothing Then
            Return False
        End If

        If HL7OptionInUseReader.IsClosed Then
            HL7OptionInUseReader = Nothing
            Return False
        End If

        If Not HL7OptionInUseReader.Read Then
            HL7OptionInUseReader.Close()
            HL7OptionInUseReader = Nothing
            Return False
        End If
        PopulateHL7OptionInUse(Me, HL7OptionInUseReader, CurrentUser)
        HL7OptionInUseReader.Close()
        HL7OptionInUseReader = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Writes this instance using its current property values; the result is whatever
    ''' INI.ExecuteNonQuery reports.
    ''' </summary>
    Public Function Save(ByVal CurrentUser As String, ByVal SaveAction As HL7OptionInUse.ESaveAction) As Boolean
        ' If SaveAction is neither enum value, the text stays empty; the empty command then fails
        ' inside INI.ExecuteNonQuery, which logs it and returns False.
        Dim CommandText As String = ""

        Select Case SaveAction
            Case HL7OptionInUse.ESaveAction.ESaveActionAdd
                ' InUse is a Byte, so CStr gives only digits, for example "1", which is why it can
                ' be placed directly in the VALUES list.
                CommandText = "INSERT INTO [dbo].[HL7OptionInUse] " & _
                              "([Code] " & _
                              ",[Description] " & _
                              ",[ListType] " & _
                              ",[ApplicationType] " & _
                              ",[InUse]) " & _
                        " VALUES " & _
                              "(@Code" & _
                              ",@Description" & _
                              ",@ListType" & _
                              ",@ApplicationType" & _
                              "," & CStr(Me.InUse) & ")"
            Case HL7OptionInUse.ESaveAction.ESaveActionUpdate
                ' The WHERE clause matches the same four values the SET writes, so only InUse can
                ' actually change; a row whose Code, Description, ListType or ApplicationType
                ' differs from this instance is not touched, and the call still returns True.
                CommandText = "UPDATE [dbo].[HL7OptionInUse] " & _
                                "SET [Code] = @Code" & _
                                  ",[Description] = @Description" & _
                                  ",[ListType] =  @ListType" & _
                                  ",[ApplicationType] = @ApplicationType" & _
                                  ",[InUse] = " & CStr(Me.InUse) & _
                                  " WHERE Code = @Code AND Description = @Description AND ListType = @ListType AND ApplicationType = @ApplicationType"

        End Select

        ' The same four parameters serve both statements, since INSERT and UPDATE refer to them by
        ' the same names.
        Dim DidSucceed As Boolean = INI.ExecuteNonQuery(System.Data.CommandType.Text, CommandText, _
            TextParameter("@Code", Me.Code), _
            TextParameter("@Description", Me.Description), _
            TextParameter("@ListType", Me.ListType), _
            TextParameter("@ApplicationType", Me.ApplicationType))

        Return DidSucceed
    End Function

End Class
End Namespace
