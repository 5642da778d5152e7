' Shared settings and helpers for the parser: connection strings and the site name that switch its
' lookups and site rules, quote and space scrubbing, date-to-digit conversion, a start-up relaunch
' of a newer executable, and a dated-folder writer for message copies. The file helpers log errors
' to ErrorLog and return False instead of throwing.
Imports System.IO
Module Module1
    Public Const CurrentUserName = "iPMs"
    Public CnxnString As String = ""
    Public CnxnString2 As String = ""
    Public CnxnStringBB As String = ""
    Public SiteName As String = ""
    ''' <summary>
    ''' Compared upper-cased against site codes in modParse, so its case does not matter.
    ''' </summary>
    Public LabName As String = ""
    Public ReceivedACK As Boolean
    Public ReceivedNAK As Boolean
    Public POCTADTFolder As String = ""
    Public iPMSLocalCopyFolder As String = ""

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a quoted SQL literal, so a'b becomes
    ''' a''b.
    ''' </summary>
    Public Function AddTicks(ByVal strIP As String) As String
        Return Trim(Replace(strIP, "'", "''"))
    End Function
    ''' <summary>
    ''' Quotes become spaces before trimming, so an interior quote leaves a space while one at
    ''' either end disappears.
    ''' </summary>
    Public Function RemoveTicks(ByVal strIP As String) As String
        Return Trim(Replace(strIP, "'", " "))
    End Function
    Public Function RemoveSpace(ByVal StrIP As String) As String
        Return Trim(Replace(StrIP, " ", ""))
    End Function

    ''' <summary>
    ''' ByRef: a parseable date is rewritten as year, two-digit month and two-digit day with no
    ''' separators, and True is returned. Otherwise the argument is untouched and False comes back.
    ''' Right("0" &amp; n, 2) turns month 3 into 03 and leaves 11 as 11; the year is not padded.
    ''' </summary>
    Public Function FormatForDb(ByRef DateToConvert As String) As Boolean
        FormatForDb = False
        If IsDate(DateToConvert) Then
            Dim dt As Date = DateToConvert
            FormatForDb = True
            Dim y As String = Year(dt)
            Dim m As String = Right("0" & Month(dt), 2)
            Dim d As String = Right("0" & DateAndTime.Day(dt), 2)
            DateToConvert = y & m & d
        End If
    End Function

    ''' <summary>
    ''' Among start-up folder files matching NameOfExe*.exe, keeps the highest-sorting upper-cased
    ''' name. If that outranks the running file and is not plain NameOfExe.EXE, it is launched and
    ''' this process exits. Order comes from the names alone, so APP_V2.EXE beats APP_V1.EXE.
    ''' </summary>
    Public Sub CheckNewEXE(ByVal NameOfExe As String)
10:     Dim Current_Name As String
20:     Dim Name_Taken_From_Folder As String
50:     On Error GoTo guerr
60:     Dim NameChangeRequired As Boolean = False
70:     Current_Name = UCase(Application.ExecutablePath.Substring(InStrRev(Application.ExecutablePath, "\"), (Application.ExecutablePath.Length - (InStrRev(Application.ExecutablePath, "\")))))

80:     Dim LocalDB As String = Application.StartupPath & "\"

90:     Name_Taken_From_Folder = UCase(Dir(LocalDB & NameOfExe & "*.exe"))
100:    While Name_Taken_From_Folder <> ""
110:        If Name_Taken_From_Folder > Current_Name Then
                'More recent version, rename
120:            Current_Name = Name_Taken_From_Folder
130:            NameChangeRequired = True
140:        End If
150:        Name_Taken_From_Folder = UCase(Dir())
160:    End While

        'If Dir changed the Current_Name variable then a more recent file is present
170:    If NameChangeRequired And (UCase(NameOfExe & ".EXE") <> Current_Name) Then
180:        Shell(LocalDB & Current_Name)
190:        Application.Exit()
200:    End If
210:    Exit Sub
' Logs the failing statement's numeric label from Erl; the error is not rethrown.
guerr:
220:
230:
240:    Dim inErrl As Integer = Erl()
250:    Dim inErrdesc As String = Err.Description
260:    ErrorLog.LogError("basNewEXE", "CheckNewEXE", inErrl, inErrdesc, "", "")
    End Sub


    Public Function FolderExists(ByVal FolderPath As String) As Boolean
        Try
            Dim Folder_exists As Boolean = False
            If Not FolderPath.Trim = "" Then
                Dim di As New IO.DirectoryInfo(FolderPath)
                Folder_exists = di.Exists
            End If
            FolderExists = Folder_exists
        Catch ex As Exception
            ErrorLog.LogError("Form1.vb", "FolderExists", Err.Erl, Err.Description, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes MBFile under iPMSLocalCopyFolder\year\month name\weekday_day, creating any missing
    ''' folders and overwriting a file of the same name. On success FileName becomes the full path
    ''' through ByRef. On failure it is unchanged and False comes back. Month and weekday names
    ''' follow the current culture.
    ''' </summary>
    Public Function SaveToLocalDatedFolder(ByRef FileName As String, ByVal MBFile As String) As Boolean
        Try
            Dim Saved As Boolean = False
            Dim localDayFolder As String
            Dim CurrentYear As String = Year(Now())
            Dim CurrentMonth As String = MonthName(Month(Now()))
            Dim Today As String = Now.ToString("dddd_dd")
            localDayFolder = iPMSLocalCopyFolder & "\" & CurrentYear & "\" & CurrentMonth & "\" & Today
            If Not FolderExists(localDayFolder) Then
                Directory.CreateDirectory(localDayFolder)
            End If
            Using MBNew As New StreamWriter(localDayFolder & "\" & FileName)
                MBNew.Write(MBFile)
            End Using
            FileName = localDayFolder & "\" & FileName
            Saved = True
            Return Saved
        Catch ex As Exception
            ErrorLog.LogError("Form1.vb", "SaveToLocalDatedFolder", Err.Erl, Err.Description, "", "")
            Return False
        End Try
    End Function
End Module
