' Each test runs the real form against a new mail.mdb; the README runs them
' in a network namespace whose only address is 127.0.0.1.
Public Class FormTests

    ''' <summary>
    ''' Bare status lines with no text after the indicator. The tests expect the server to answer
    ''' this way.
    ''' </summary>
    Private Shared ReadOnly Ok As String = "+OK" + vbCrLf
    Private Shared ReadOnly Err As String = "-ERR" + vbCrLf

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from the seeded mail.mdb
    ''' that MailDb.Reset writes.
    ''' </summary>
    Public Sub New()
        MailDb.Reset()
    End Sub

    <Fact>
    Public Sub StartListsThisHostsAddressAndTheUsers()
        Using f As New RunningForm
            Assert.Equal("127.0.0.1", f.Ui(Function() CStr(f.Form.ComboIP.SelectedItem)))
            ' DataGrid1(row, column) reads the cells in the order Reset inserted the users: alice
            ' secret on row 0 and bob pw2 on row 1.
            Assert.Equal("alice secret bob pw2", f.Ui(Function() String.Join(" ", f.Form.DataGrid1(0, 0), f.Form.DataGrid1(0, 1), f.Form.DataGrid1(1, 0), f.Form.DataGrid1(1, 1))))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateSavesAddedChangedAndDeletedUsers()
        Using f As New RunningForm
            f.Ui(Sub()
                     Dim users As DataTable = f.Form.DataSet11.Tables("user_table")
                     users.Rows.Add("carol", "pw3")
                     ' Row 1 is bob and row 0 is alice, so after the click the table should hold
                     ' bob with the new password and the added carol, with alice gone.
                     users.Rows(1)("pass") = "new"
                     users.Rows(0).Delete()
                     f.Form.btnUpdate.PerformClick()
                 End Sub)
        End Using
        ' The check runs after the form has closed and reads straight from the file. Sorting by
        ' user keeps the expected string independent of row order.
        Assert.Equal("bob new,carol pw3", MailDb.Query("SELECT group_concat([user] || ' ' || pass, ',') FROM (SELECT * FROM user_table ORDER BY [user])"))
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheLog()
        Using f As New RunningForm
            Assert.Equal("", f.Ui(Function()
                                      f.Form.txtList.Text = "■送信したデータ：+OK"
                                      f.Form.btnClear.PerformClick()
                                      Return f.Form.txtList.Text
                                  End Function))
        End Using
    End Sub

    <Fact>
    Public Sub SessionServesMailAndQuitRemovesDeleted()
        Using f As New RunningForm
            f.Start(11001)
            Dim c As New PopClient(11001)
            Assert.Equal(Ok, c.Greeting)
            c.Login("alice", "secret")
            ' Sizes are text lengths: Subject: one and Subject: two are 12 characters each, so 2
            ' messages total 24.
            Assert.Equal("+OK 2 24" + vbCrLf, c.Ask("STAT"))
            Assert.Equal("+OK 2 message (24)" + vbCrLf + "1 12" + vbCrLf + "2 12" + vbCrLf + "." + vbCrLf, c.Ask("LIST", True))
            ' Expects ids 1 and 2, the order in which Reset inserted alice's two mails.
            Assert.Equal(Ok + "1 1" + vbCrLf + "2 2" + vbCrLf + "." + vbCrLf, c.Ask("UIDL", True))
            Assert.Equal(Ok + "Subject: one" + vbCrLf + "." + vbCrLf, c.Ask("RETR 1", True))
            Assert.Equal("+OK message 1 has been deleted." + vbCrLf, c.Ask("DELE 1"))
            ' DELE only marks the mail, so all three rows stay in the table while the session is
            ' still open.
            Assert.Equal("3", MailDb.Query("SELECT count(*) FROM smtp_mail"))
            Assert.Equal(Ok, c.Ask("QUIT"))
            Assert.Contains("■受信したデータ：RETR 1" + vbCrLf + "■送信したデータ：" + Ok + "Subject: one", f.Log())
        End Using
        ' After QUIT only the mail marked by DELE 1 is gone, and bob's mail is untouched.
        Assert.Equal("Subject: two,Subject: for bob", MailDb.Query("SELECT group_concat(mail_data, ',') FROM smtp_mail"))
    End Sub

    <Fact>
    Public Sub WrongLoginsCommandsBeforeLoginAndMessageNumbersAnswerErr()
        Using f As New RunningForm
            f.Start(11002)
            Dim c As New PopClient(11002)
            ' Commands sent before a successful login answer -ERR.
            Assert.Equal(Err, c.Ask("STAT"))
            Assert.Equal(Err, c.Ask("RETR 1"))
            Assert.Equal(Ok, c.Ask("USER alice"))
            Assert.Equal(Err, c.Ask("PASS wrong"))
            ' An empty password is refused like a wrong one, and a failed PASS leaves the session
            ' unauthenticated, so STAT still fails.
            Assert.Equal(Err, c.Ask("PASS "))
            Assert.Equal(Err, c.Ask("STAT"))
            Assert.Equal(Err, c.Ask("USER nobody"))
            c.Login("alice", "secret")
            ' Alice has only 2 messages, so number 3 is out of range for both RETR and DELE.
            Assert.Equal(Err, c.Ask("RETR 3"))
            Assert.Equal(Err, c.Ask("DELE 3"))
            ' The failed DELE 3 marked nothing, so STAT still reports 2 messages totalling 24.
            Assert.Equal("+OK 2 24" + vbCrLf, c.Ask("STAT"))
        End Using
    End Sub

    <Fact>
    Public Sub IdleClientGetsTimeOutCheck()
        Using f As New RunningForm
            ' Time and interval of 1 make the server send its check line to a client that has said
            ' nothing since the greeting.
            f.Start(11003, time:="1", interval:="1")
            Dim c As New PopClient(11003)
            Assert.Equal("[TimeOutCheck]" + vbCrLf, c.Answer(False))
        End Using
    End Sub

    <Fact>
    Public Sub OthersAreServedAfterOneQuits()
        Using f As New RunningForm
            f.Start(11004)
            Dim alice As New PopClient(11004)
            alice.Login("alice", "secret")
            Dim bob As New PopClient(11004)
            bob.Login("bob", "pw2")
            Assert.Equal(Ok, alice.Ask("QUIT"))
            ' Alice quitting does not end bob's session, and he sees only his own 16-character
            ' mail.
            Assert.Equal("+OK 1 16" + vbCrLf, bob.Ask("STAT"))
            Assert.Equal("+OK 1 message (16)" + vbCrLf + "1 16" + vbCrLf + "." + vbCrLf, bob.Ask("LIST", True))
            ' Id 3 is the third mail that Reset inserted.
            Assert.Equal(Ok + "1 3" + vbCrLf + "." + vbCrLf, bob.Ask("UIDL", True))
            Assert.Equal(Ok, bob.Ask("QUIT"))
            ' A new connection made after both clients have quit still gets a greeting and can log
            ' in.
            Call New PopClient(11004).Login("alice", "secret")
        End Using
    End Sub

    <Fact>
    Public Sub ClientThatLeavesWithoutQuitIsClosed()
        Using f As New RunningForm
            f.Start(11006)
            Dim c As New PopClient(11006)
            c.Login("alice", "secret")
            ' Closing only the sending half lets the server read end of stream. Answer then
            ' returns an empty string once the server closes its side.
            c.Client.Client.Shutdown(SocketShutdown.Send)
            Assert.Equal("", c.Answer(False))
        End Using
    End Sub

    <Fact>
    Public Sub EachReceiveThreadServesItsOwnClients()
        Using f As New RunningForm
            ' With two receive threads, each of three clients in turn must see only its own user's
            ' mailbox: alice 2 mails totalling 24, bob 1 of 16.
            f.Start(11005, threads:="2")
            Dim logins(,) As String = {{"alice", "secret", "+OK 2 24"}, {"bob", "pw2", "+OK 1 16"}, {"alice", "secret", "+OK 2 24"}}
            For i As Integer = 0 To 2
                Dim c As New PopClient(11005)
                c.Login(logins(i, 0), logins(i, 1))
                Assert.Equal(logins(i, 2) + vbCrLf, c.Ask("STAT"))
            Next
        End Using
    End Sub

End Class
