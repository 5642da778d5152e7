Namespace General
    ''' <summary>
    ''' Keeps the program's errors: each call appends one line to ErrorLog.txt in the program's folder.
    ''' </summary>
    Public Class ErrorLog

        Public Shared Sub LogError(ByVal ModuleName As String, ByVal ProcedureName As String, ByVal LineNumber As Integer, ByVal Description As String, ByVal SQL As String, ByVal Extra As String)
            Dim Line As String = Join(New String() {Format(Now(), "dd/MM/yyyy HH:mm:ss"), ModuleName, ProcedureName, CStr(LineNumber), Description, SQL, Extra}, vbTab)
            IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\ErrorLog.txt", Line & vbCrLf)
        End Sub

    End Class
End Namespace
