''' <summary>
''' Runs every Public Shared Sub of the *Tests modules in order, on this (UI) thread, and ends with
''' "N passed, N failed". Run with the argument "exit" it is the program that File > Exit must end.
''' After each test its forms close, and their servers with them, as when the program ends.
''' </summary>
Module Harness
    ''' <summary>
    ''' TestPort is the default listening port. The exit run uses TestPort + 9, away from the
    ''' TestPort and TestPort + 1 used in this process.
    ''' </summary>
    Public Const TestPort As Integer = 50120
    ''' <summary>
    ''' This is the assembly holding Form1. SaveOption and GetOption reach iPMs.OptionSettings
    ''' through it by reflection.
    ''' </summary>
    Public ReadOnly Program As [Assembly] = GetType(Form1).Assembly

    <STAThread>
    Function Main(ByVal Args As String()) As Integer
        ' In the "exit" mode, 3 is returned only if the Exit menu click comes back.
        If Args.Length > 0 AndAlso Args(0) = "exit" Then
            Dim Form As Form1 = StartForm(TestPort + 9)
            Menu(Form, "ExitToolStripMenuItem").PerformClick()
            Return 3
        End If
        Dim Passed As Integer = 0, Failed As Integer = 0
        ' Picks every type whose name ends in "Tests" and takes its public static methods in
        ' MetadataToken order. That order follows declaration order, so tests run as written in
        ' each file.
        Dim Tests = Assembly.GetExecutingAssembly().GetTypes().Where(Function(t) t.Name.EndsWith("Tests")).
            SelectMany(Function(t) t.GetMethods(BindingFlags.Public Or BindingFlags.Static).OrderBy(Function(m) m.MetadataToken))
        For Each Test As MethodInfo In Tests
            Try
                Test.Invoke(Nothing, Nothing)
                Passed += 1
                Console.WriteLine("PASS " & Test.DeclaringType.Name & "." & Test.Name)
            Catch ex As TargetInvocationException
                Failed += 1
                Console.WriteLine("FAIL " & Test.DeclaringType.Name & "." & Test.Name & ": " & ex.InnerException.ToString())
            End Try
            ' The list is copied with ToArray because disposing changes OpenForms. Closing svr
            ' first frees the port for the next test's StartForm.
            For Each Open As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                If TypeOf Open Is Form1 Then DirectCast(Open, Form1).svr.Close()
                Open.Dispose()
            Next
        Next
        Console.WriteLine(Passed & " passed, " & Failed & " failed")
        ' The process exit code is 0 when every test passed and 1 otherwise.
        Return If(Failed = 0, 0, 1)
    End Function

    ''' <summary>Points the program at this machine and the port, then opens the form, which loads.</summary>
    Public Function StartForm(Optional ByVal Port As Integer = TestPort) As Form1
        ' Rereads INI so that a lab set by WithLab is seen. The address and port are saved before
        ' the form is built, so its load reads them.
        INI.GetINI()
        SaveOption("iPMsIP", "127.0.0.1")
        SaveOption("iPMsPort", CStr(Port))
        Dim Form As New Form1
        Form.Show()
        ' Pumping lets the form's load and activation handlers run before the test continues.
        Pump()
        Return Form
    End Function

    Public Function Find(Of T)(ByVal Form As Form, ByVal Name As String) As T
        ' Searches nested controls too. Indexing (0) throws when no control has that name.
        Return CType(CObj(Form.Controls.Find(Name, True)(0)), T)
    End Function

    Public Function Menu(ByVal Form As Form, ByVal Name As String) As ToolStripItem
        ' Looks the item up by name among the drop-down items of the first top-level menu.
        Return Find(Of MenuStrip)(Form, "MenuStrip1").Items.OfType(Of ToolStripMenuItem)().First().DropDownItems(Name)
    End Function

    ''' <summary>The form's folder dialog opens on Folder.</summary>
    Public Sub PresetFolder(ByVal Form As Form1, ByVal Folder As String)
        ' FolderBrowserDialog is a non-public instance property of Form1, so it is read by
        ' reflection.
        Dim Dialog As FolderBrowserDialog = CType(GetType(Form1).GetProperty("FolderBrowserDialog", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), FolderBrowserDialog)
        Dialog.SelectedPath = Folder
    End Sub

    ''' <summary>Answers the next modal dialog as a user would: types Text, if given, and presses Button.</summary>
    Public Sub AnswerDialog(ByVal Main As Form, Optional ByVal Text As String = Nothing, Optional ByVal Button As String = "OK")
        ' The timer ticks on the UI thread while the modal dialog runs its own loop. The first
        ' tick that finds a visible form other than Main stops the timer, fills that form's first
        ' TextBox if Text is given, and clicks the button whose caption equals Button.
        Dim Timer As New Timer With {.Interval = 200}
        AddHandler Timer.Tick, Sub()
                                   For Each Dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Main AndAlso f.Visible).ToArray()
                                       Timer.Stop()
                                       If Text IsNot Nothing Then Dialog.Controls.OfType(Of TextBox)().First().Text = Text
                                       Dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = Button).PerformClick()
                                   Next
                               End Sub
        Timer.Start()
    End Sub

    Public Sub Pump(Optional ByVal Milliseconds As Integer = 100)
        ' Processes window messages every 10 ms until the time is up. The loop always runs at
        ' least once.
        Dim Until As Date = Now.AddMilliseconds(Milliseconds)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While Now < Until
    End Sub

    Public Sub WaitFor(ByVal Condition As Func(Of Boolean), ByVal What As String)
        ' Polls every 20 ms while pumping, so UI events keep running, and gives up after 10
        ' seconds.
        Dim Until As Date = Now.AddSeconds(10)
        While Not Condition()
            If Now > Until Then Throw New Exception("timed out waiting for " & What)
            Pump(20)
        End While
    End Sub

    Public Sub Check(ByVal Condition As Boolean, ByVal What As String)
        If Not Condition Then Throw New Exception("expected " & What)
    End Sub

    Public Sub Equal(ByVal Expected As Object, ByVal Actual As Object, ByVal What As String)
        ' Equals compares boxed values by type as well, so 1L and an Integer 1 are unequal. This
        ' is why counts are compared with 1L.
        If Not Equals(Expected, Actual) Then Throw New Exception(What & ": expected <" & CStr(Expected) & "> but was <" & CStr(Actual) & ">")
    End Sub

    Public Sub SaveOption(ByVal Description As String, ByVal Contents As String)
        Program.GetType("iPMs.OptionSettings").GetMethod("SaveOptionSetting").Invoke(Nothing, {Description, Contents, ""})
    End Sub

    Public Function GetOption(ByVal Description As String, ByVal DefaultValue As String) As String
        Return CStr(Program.GetType("iPMs.OptionSettings").GetMethod("GetOptionSetting").Invoke(Nothing, {Description, DefaultValue, ""}))
    End Function

    Public Sub Exec(ByVal Sql As String, ByVal ParamArray Parameters As SqlParameter())
        ' ExecuteNonQuery reports success as a Boolean, so a failed statement fails the test with
        ' its SQL.
        Check(INI.ExecuteNonQuery(Data.CommandType.Text, Sql, Parameters), "to run " & Sql)
    End Sub

    ''' <summary>The first row, by column name (any case), or Nothing when there is none.</summary>
    Public Function Row(ByVal Sql As String, ByVal ParamArray Parameters As SqlParameter()) As Dictionary(Of String, Object)
        ' A Nothing reader means the query failed. No rows gives Nothing, and a row gives a
        ' dictionary with case-insensitive column names.
        Using Reader As SqlDataReader = INI.ExecuteDataReader(Data.CommandType.Text, Sql, Parameters)
            If Reader Is Nothing Then Throw New Exception("query failed: " & Sql)
            If Not Reader.Read() Then Return Nothing
            Return Enumerable.Range(0, Reader.FieldCount).ToDictionary(Function(i) Reader.GetName(i), Function(i) Reader.GetValue(i), StringComparer.OrdinalIgnoreCase)
        End Using
    End Function

    Public Function Count(ByVal Sql As String, ByVal ParamArray Parameters As SqlParameter()) As Long
        ' Reads the column aliased n, so every SQL passed to Count must name its count n.
        Return CLng(Row(Sql, Parameters)("n"))
    End Function

    Public Function P(ByVal Name As String, ByVal Value As Object) As SqlParameter
        Return New SqlParameter(Name, Value)
    End Function

    ''' <summary>A fresh folder under the system's temporary folder.</summary>
    Public Function NewFolder() As String
        ' The Guid makes every call return a new, empty folder.
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "ipms-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function
End Module

''' <summary>A sending host: frames HL7 in MLLP and reads the acknowledgment while the form works.</summary>
Public Class Sender
    Implements IDisposable
    Public ReadOnly Client As Net.Sockets.TcpClient

    Public Sub New(Optional ByVal Port As Integer = TestPort)
        Client = New Net.Sockets.TcpClient("127.0.0.1", Port)
    End Sub

    Public Sub Send(ByVal Message As String)
        ' Frames the message for MLLP: byte 11 first, then the message, byte 28, and a CR, all
        ' encoded as UTF-8.
        Dim Bytes As Byte() = Text.Encoding.UTF8.GetBytes(Chr(11) & Message & Chr(28) & vbCr)
        Client.GetStream().Write(Bytes, 0, Bytes.Length)
    End Sub

    ''' <summary>The acknowledgment as sent, or Nothing when none came within the time.</summary>
    Public Function ReadAck(Optional ByVal Seconds As Integer = 10) As String
        Dim Received As New List(Of Byte)
        Dim Until As Date = Now.AddSeconds(Seconds)
        ' Loops until byte 28, which ends the frame, has arrived or time runs out. Pumping between
        ' reads keeps the form's message loop running on this thread.
        While Now < Until AndAlso Not Received.Contains(28)
            While Client.Available > 0
                Received.Add(CByte(Client.GetStream().ReadByte()))
            End While
            Pump(20)
        End While
        ' Returns the whole frame, start byte included, or Nothing when no complete frame arrived.
        Return If(Received.Contains(28), Text.Encoding.UTF8.GetString(Received.ToArray()), Nothing)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
    End Sub
End Class
