' The real form on a UI thread of its own, as the program runs it
Friend Class RunningForm
    Implements IDisposable

    ''' <summary>
    ''' Set on the UI thread inside the thread body. Other threads read it only after the Shown
    ''' signal below.
    ''' </summary>
    Public Form As frmPopServer
    Private ReadOnly UiThread As Thread

    Public Sub New()
        ' Signalled from the form's Shown event, so the constructor returns only once the form is
        ' up and Invoke can reach it.
        Dim shown As New ManualResetEvent(False)
        UiThread = New Thread(Sub()
                                  Form = New frmPopServer
                                  AddHandler Form.Shown, Sub() shown.Set()
                                  Application.Run(Form)
                              End Sub)
        ' Windows Forms needs a single-threaded apartment thread to host a form.
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.Start()
        ' Allows up to 30 seconds for the form to appear before the test fails.
        If Not shown.WaitOne(30000) Then Throw New TimeoutException("the form did not show")
    End Sub

    Public Function Ui(Of T)(ByVal f As Func(Of T)) As T
        ' Invoke runs the delegate on the UI thread, waits for it and returns its result as
        ' Object, hence the cast.
        Return CType(Form.Invoke(f), T)
    End Function

    Public Sub Ui(ByVal a As Action)
        Form.Invoke(a)
    End Sub

    ' fills the form's fields and presses Start
    Public Sub Start(ByVal port As Integer, Optional ByVal threads As String = "1", Optional ByVal time As String = "60", Optional ByVal interval As String = "120")
        ' Every field takes text as a user would type it; the defaults are 1 receive thread, time
        ' 60 and interval 120.
        Ui(Sub()
               Form.txtPort.Text = CStr(port)
               Form.txtThread.Text = threads
               Form.txtTime.Text = time
               Form.txtInterval.Text = interval
               Form.btnStart.PerformClick()
           End Sub)
    End Sub

    Public Function Log() As String
        Return Ui(Function() Form.txtList.Text)
    End Function

    ''' <summary>
    ''' Closing the form ends Application.Run and lets the UI thread exit; the join waits up to 10
    ''' seconds for that.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Ui(Sub() Form.Close())
        UiThread.Join(10000)
    End Sub
End Class

' A mail client's side of a POP3 connection
Friend Class PopClient
    Public ReadOnly Client As TcpClient
    Private ReadOnly Stream As NetworkStream
    Public ReadOnly Greeting As String

    Public Sub New(ByVal port As Integer)
        ' The listener may not be open yet right after Start, so connecting is retried up to 50
        ' times, 100 ms apart, about 5 seconds in all.
        For tries As Integer = 1 To 50
            Try
                Client = New TcpClient("127.0.0.1", port)
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Stream = Client.GetStream()
        ' A 10-second read timeout makes a missing reply fail the test instead of blocking it.
        Stream.ReadTimeout = 10000
        ' The greeting is read as a single-line reply.
        Greeting = Answer(False)
    End Sub

    ' sends one command; a multi-line answer is read up to its closing "."
    Public Function Ask(ByVal line As String, Optional ByVal multiLine As Boolean = False) As String
        ' Commands end in CRLF and use the same default encoding that Answer decodes with.
        Dim data() As Byte = Encoding.Default.GetBytes(line + vbCrLf)
        Stream.Write(data, 0, data.Length)
        Return Answer(multiLine)
    End Function

    ''' <summary>
    ''' Reads until the text ends in CRLF. A multi-line reply also needs the closing dot line unless
    ''' it starts with -ERR, which is one line. A read of 0 bytes means the server closed, and
    ''' whatever has arrived, possibly empty, is returned.
    ''' </summary>
    Public Function Answer(ByVal multiLine As Boolean) As String
        Dim text As String = ""
        Dim buffer(4095) As Byte
        Do
            Dim n As Integer = Stream.Read(buffer, 0, buffer.Length)
            If n = 0 Then Exit Do
            text += Encoding.Default.GetString(buffer, 0, n)
        Loop Until text.EndsWith(vbCrLf) AndAlso (Not multiLine OrElse text.StartsWith("-ERR") OrElse text.EndsWith(vbCrLf + "." + vbCrLf))
        Return text
    End Function

    ''' <summary>
    ''' Both steps must answer a bare +OK, or the calling test fails.
    ''' </summary>
    Public Sub Login(ByVal user As String, ByVal pass As String)
        Assert.Equal("+OK" + vbCrLf, Ask("USER " + user))
        Assert.Equal("+OK" + vbCrLf, Ask("PASS " + pass))
    End Sub
End Class

' mail.mdb beside the test's copy of MAILServer.exe
Friend Module MailDb

    ''' <summary>
    ''' mail.mdb and mail.sql are looked up in the folder of the assembly that holds frmPopServer.
    ''' </summary>
    Private ReadOnly Folder As String = Path.GetDirectoryName(GetType(frmPopServer).Assembly.Location)

    Public Function Query(ByVal sql As String) As String
        ' Each call opens and closes its own connection, so the file is not held open between
        ' queries.
        Using connection As New SqliteConnection("Data Source=" + Path.Combine(Folder, "mail.mdb"))
            connection.Open()
            Dim command As SqliteCommand = connection.CreateCommand()
            command.CommandText = sql
            ' Returns the first column of the first row as a string.
            Return CStr(command.ExecuteScalar())
        End Using
    End Function

    ' a new mail.mdb from src/mail.sql: alice (2 mails) and bob (1 mail)
    Public Sub Reset()
        ' All statements go in one command text: both tables are dropped, mail.sql recreates them,
        ' and then the seed rows are inserted.
        Query("DROP TABLE IF EXISTS user_table; DROP TABLE IF EXISTS smtp_mail;" +
              File.ReadAllText(Path.Combine(Folder, "mail.sql")) +
              "INSERT INTO user_table VALUES ('alice', 'secret'), ('bob', 'pw2');" +
              "INSERT INTO smtp_mail (user_name, mail_data) VALUES ('alice', 'Subject: one'), ('alice', 'Subject: two'), ('bob', 'Subject: for bob');")
    End Sub
End Module
