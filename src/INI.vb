' Holds the shared database settings and the helpers that run SQL Server commands. GetINI reads
' INI.xml beside the executable, sets the lab and site names, and builds three connection strings
' in shared members; it must run before any Execute method, since those connect with CnxnString2.
' ExecuteDataReader hands ownership of an open connection to the caller through the reader, while
' ExecuteNonQuery opens and closes its own connection on each call. Failures are not thrown to
' callers: they are logged through ErrorLog.LogError and signalled by Nothing or False.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports iPMs.General
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports System.IO.Compression
Public Class INI

    ''' <summary>
    ''' Attempts to retrieve INI.xml, containing paths etc.
    ''' </summary>
    Public Shared Sub GetINI()
        ' Load the xml file.
        Dim strPathToFile As String = My.Application.Info.DirectoryPath & "\INI.xml"
        ' XElement.Load throws if the file is missing or is not well-formed XML; that is not
        ' caught here.
        Dim INIXMLfile As XElement = XElement.Load(strPathToFile)

        ' Make sure the INI.xml file at least has contents!
        If (INIXMLfile.Elements.Count <> 0) Then
            ' Elements(...).Value is the Visual Basic XML extension property, which gives the
            ' first matching element's value or Nothing when there is none, so a missing Server,
            ' Database, TransfusionDatabase or Site tag leaves an empty piece in the string rather
            ' than throwing.
            Dim ServerName As String = INIXMLfile.Elements("Server").Value
            Dim DatabaseNameiPMs As String = INIXMLfile.Elements("Database").Value
            Dim DatabaseNameBB As String = INIXMLfile.Elements("TransfusionDatabase").Value
            ' Unlike the lines around it, Element(...) returns Nothing when there is no Lab tag,
            ' so reading Value then throws a NullReferenceException.
            LabName = INIXMLfile.Element("Lab").Value
            SiteName = INIXMLfile.Elements("Site").Value
            ' CnxnStringBB and CnxnString use the OLE DB format with a Provider key, for OleDb
            ' connections.
            CnxnStringBB = "Provider=SQLOLEDB;Data Source=" & ServerName & _
                        ";Initial Catalog=" & DatabaseNameBB & _
                        ";User ID=" & GetUID() & _
                        ";Password=" & GetPass() & _
                        ";"
            CnxnString = "Provider=SQLOLEDB;Data Source=" & ServerName & _
                        ";Initial Catalog=" & DatabaseNameiPMs & _
                        ";User ID=" & GetUID() & _
                        ";Password=" & GetPass() & _
                        ";"

            ' CnxnString2 omits the Provider key because it is the SqlClient format used by
            ' ExecuteDataReader and ExecuteNonQuery below.
            CnxnString2 = "Server=" & ServerName & _
                        ";Database=" & DatabaseNameiPMs & _
                        ";User ID=" & GetUID() & _
                        ";Password=" & GetPass() & _
                        ";"

        Else
            ' xml file has no content!
            ErrorLog.LogError("INI", "GetINI", Erl, "", "INI.xml is empty!", "")
        End If


    End Sub

    ''' <summary>
    ''' Returns the fixed value assigned below; the result of GeneratePassString is not used to form
    ''' it.
    ''' </summary>
    Private Shared Function GetPass() As String
        Dim strToReturn As String = ""
        Dim string1 As String = GeneratePassString()
        strToReturn = "<DATABASE_PASSWORD>"

        GetPass = strToReturn

    End Function

    Private Shared Function GetUID() As String
        Dim strToReturn As String = ""
        Dim string1 As String = GeneratePassString()
        strToReturn = "<DATABASE_USER>"

        GetUID = strToReturn
    End Function

    ''' <summary>
    ''' Builds one string of the lowercase letters a to z, the uppercase letters A to Z, the
    ''' punctuation literal, and the digits 0 to 9, in that order.
    ''' </summary>
    Private Shared Function GeneratePassString() As String
        Dim stringToReturn As String = ""

        Dim i As Integer = 97
        For i = 97 To 122
            stringToReturn = stringToReturn & Chr(i)

        Next i

        i = 65
        For i = 65 To 90
            stringToReturn = stringToReturn & Chr(i)

        Next i

        stringToReturn = stringToReturn & "!£$%^&*()<>-_+={}[]:@~||;'#,./?"

        i = 48
        For i = 48 To 57
            stringToReturn = stringToReturn & Chr(i)

        Next i
        GeneratePassString = stringToReturn

    End Function

    ''' <summary>
    ''' Returns an open reader. Its connection closes only when the caller closes the reader. Any
    ''' exception is logged and Nothing is returned.
    ''' </summary>
    Public Shared Function ExecuteDataReader( _
        ByVal CommandType As System.Data.CommandType, _
        ByVal CommandText As System.String) _
        As SqlDataReader

10:     Dim SqlConnectionObject As New SqlConnection
20:     Dim SqlCommandObject As New SqlCommand
30:     Dim Reader As SqlDataReader

40:     Try
50:         With SqlConnectionObject
60:             .ConnectionString = CnxnString2
70:             .Open()
80:
            End With

            ' CommandBehavior.CloseConnection ties the connection's lifetime to the reader, so the
            ' connection stays open after this method returns until the caller closes the reader.
            With SqlCommandObject
90:             .CommandType = CommandType
100:            .CommandText = CommandText
110:            .Connection = SqlConnectionObject
120:            Reader = .ExecuteReader(CommandBehavior.CloseConnection)
130:
            End With

140:        ExecuteDataReader = Reader

        Catch objError As Exception
            ' On failure the connection is closed here, because no reader exists to close it
            ' later; Close is harmless even if Open never succeeded.
            ErrorLog.LogError("INI", "ExecuteDataReader", Erl(), Err.Description, CommandText, "")
160:        SqlConnectionObject.Close()
170:        SqlConnectionObject = Nothing
180:        SqlCommandObject = Nothing
190:        ExecuteDataReader = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Parameterized form of the method above, with the same ownership rule: the caller must close
    ''' the returned reader to release the connection.
    ''' </summary>
    Public Shared Function ExecuteDataReader( _
        ByVal CommandType As System.Data.CommandType, _
        ByVal CommandText As System.String, _
        ByVal ParamArray Parameters() As SqlParameter) _
        As SqlDataReader

        Dim SqlConnectionObject As New SqlConnection
        Dim SqlCommandObject As New SqlCommand

        Try
            SqlConnectionObject.ConnectionString = CnxnString2
            SqlConnectionObject.Open()

            With SqlCommandObject
                .CommandType = CommandType
                .CommandText = CommandText
                .Connection = SqlConnectionObject
                ' AddRange attaches each SqlParameter to this command's collection; an
                ' SqlParameter object cannot belong to two collections at once, so callers build
                ' new ones on every call, as TextParameter does.
                .Parameters.AddRange(Parameters)
            End With

            ExecuteDataReader = SqlCommandObject.ExecuteReader(CommandBehavior.CloseConnection)

        Catch objError As Exception
            ' Any failure, including a bad connection string or SQL error, ends here and returns
            ' Nothing instead of throwing.
            ErrorLog.LogError("INI", "ExecuteDataReader", Erl(), Err.Description, CommandText, "")
            SqlConnectionObject.Close()
            ExecuteDataReader = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns False on any exception, which is logged. The rows-affected count is discarded, so
    ''' a statement that matches nothing still returns True.
    ''' </summary>
    Public Shared Function ExecuteNonQuery( _
        ByVal CommandType As System.Data.CommandType, _
        ByVal CommandText As System.String) _
        As Boolean

10:     Dim SqlConnectionObject As New SqlConnection
20:     Dim SqlCommandObject As New SqlCommand

30:     Try
40:         With SqlConnectionObject
50:             .ConnectionString = CnxnString2
60:             .Open()
70:
            End With

            ' Connection and command settings are applied in this order because the command needs
            ' an open connection before ExecuteNonQuery.
            With SqlCommandObject
80:             .CommandType = CommandType
90:             .CommandText = CommandText
100:            .Connection = SqlConnectionObject

110:            SqlCommandObject.ExecuteNonQuery()

120:
            End With
            ' Closed explicitly because this overload has no Using block to release it.
            SqlConnectionObject.Close()
130:        SqlConnectionObject = Nothing
140:        SqlCommandObject = Nothing
150:        ExecuteNonQuery = True

        Catch objError As Exception
            ' Logs the failing SQL text along with the error description, then reports False.
            ErrorLog.LogError("INI", "ExecuteNonQuery", Erl(), Err.Description, CommandText, "")
170:        SqlConnectionObject.Close()
180:        SqlConnectionObject = Nothing
190:        SqlCommandObject = Nothing
200:        ExecuteNonQuery = False

        End Try
    End Function

    ''' <summary>
    ''' Parameterized form of the method above; parameters are added the same way as in the
    ''' parameterized ExecuteDataReader.
    ''' </summary>
    Public Shared Function ExecuteNonQuery( _
        ByVal CommandType As System.Data.CommandType, _
        ByVal CommandText As System.String, _
        ByVal ParamArray Parameters() As SqlParameter) _
        As Boolean

        Dim SqlConnectionObject As New SqlConnection
        Dim SqlCommandObject As New SqlCommand

        Try
            SqlConnectionObject.ConnectionString = CnxnString2
            SqlConnectionObject.Open()

            With SqlCommandObject
                .CommandType = CommandType
                .CommandText = CommandText
                .Connection = SqlConnectionObject
                .Parameters.AddRange(Parameters)
            End With

            ' The connection is closed right after the command, so no connection stays open once
            ' this method returns.
            SqlCommandObject.ExecuteNonQuery()
            SqlConnectionObject.Close()
            ExecuteNonQuery = True

        Catch objError As Exception
            ErrorLog.LogError("INI", "ExecuteNonQuery", Erl(), Err.Description, CommandText, "")
            ' Closing here covers failures both before and after Open succeeded.
            SqlConnectionObject.Close()
            ExecuteNonQuery = False
        End Try
    End Function

End Class
