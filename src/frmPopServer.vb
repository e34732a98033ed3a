Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.ComponentModel

Public Class frmPopServer
    Inherits System.Windows.Forms.Form

    ' Thread関連
    Dim MREventAccept As New ManualResetEvent(False)
    ''' <summary>
    ''' Runs Accept, which owns the listening socket and loops for the life of the service;
    ''' Form1_Closing aborts it.
    ''' </summary>
    Dim AcceptThread As Thread
    ''' <summary>
    ''' Holds one thread per configured receive worker; slot n runs Receive with n as its argument
    ''' and waits on the event at index n of MREventReceiveList.
    ''' </summary>
    Dim ReceiveThread(0) As Thread
    ''' <summary>
    ''' Holds connected client sockets in accept order, guarded by SyncLock on itself; the socket at
    ''' index i matches slot i+1 of Thread_ClientAccesses, Time_ClientAccesses and POP3StatusNo. It
    ''' is created by Accept, so it stays Nothing until the accept thread starts.
    ''' </summary>
    Dim ClientAccesses As ArrayList

    ' Socket関連
    Dim FSocketHandler As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

    ''' <summary>
    ''' Holds one event per receive thread; CallbackAccept sets the chosen thread's event to hand it
    ''' a newly accepted socket.
    ''' </summary>
    Dim MREventReceiveList As ArrayList
    ''' <summary>
    ''' Replaced on every accept by the event of the receive thread chosen for that client.
    ''' </summary>
    Dim MREventReceive As New ManualResetEvent(False)
    ''' <summary>
    ''' Set by Receive once it has taken over a socket, which releases a CallbackAccept waiting to
    ''' start the next hand-off.
    ''' </summary>
    Dim MREventUser As New ManualResetEvent(False)
    ''' <summary>
    ''' Set by Receive after it has copied FSocketHandler into its own state; CallbackAccept waits
    ''' on it while holding the FSocketHandler lock.
    ''' </summary>
    Dim MREventSocket As New ManualResetEvent(False)

    ''' <summary>
    ''' Flg is 1 while a socket hand-off to a receive thread is in progress and is set back to 0 by
    ''' Receive when the hand-off is done.
    ''' </summary>
    Dim WaitFlg As New WaitFlgObject()   '他Threadがユーザー待ちかを表す
    ''' <summary>
    ''' Counts clients per receive thread, indexed by thread number; CallbackAccept picks the
    ''' smallest count and RemoveUser decrements it.
    ''' </summary>
    Dim ThreadUserCount(0) As Integer    '各Threadに割り当てられているユーザー数
    ''' <summary>
    ''' Uses 1-based slots: the entry for ClientAccesses index i is at i+1, so slot 0 is unused.
    ''' </summary>
    Dim Thread_ClientAccesses(0) As Integer      '各ユーザーを処理するThreadNo.
    ''' <summary>
    ''' Records the last activity time per client in 1-based slots; TimeSet refreshes it and
    ''' Timer1_Tick compares it against _TimeOut.
    ''' </summary>
    Dim Time_ClientAccesses(0) As Date   '各ユーザーに対するアクセス時間
    ''' <summary>
    ''' Incremented on each accept; the round-robin thread number it yields is replaced by the
    ''' least-loaded choice in CallbackAccept.
    ''' </summary>
    Dim AcceptCount As Integer = 0


    ''' <summary>
    ''' Carries one line of text from _OutputData to AppOutputData across the Invoke call.
    ''' </summary>
    Private DispDataBuf As String         '表示用データ
    Dim _ThreadNumber As Integer = 1                        ' 作動スレッド数
    Dim _PortNumber As Integer                              ' ポート番号
    ''' <summary>
    ''' These defaults are overwritten from the form fields in btnStart_Click.
    ''' </summary>
    Dim _TimeOut As Integer = 60 * 1000                     ' タイムアウトするまでの時間(ミリ秒
    Dim _TimeOutCheckInterval As Integer = 120 * 1000       ' タイムアウトするまでの時間を調べる間隔(ミリ秒
    ''' <summary>
    ''' NoCheck leaves Timer1 off; Time closes clients idle longer than _TimeOut; DataSend sends
    ''' _CheckTimeOutData to them instead.
    ''' </summary>
    Dim _TimeOutCheckType As String = "NoCheck"             ' タイムアウト判断方法("NoCheck","Time","DataSend")
    Dim _CheckTimeOutData() As Byte = System.Text.Encoding.Default.GetBytes(" ")  ' タイムアウトを調べる際送信するデータ
    ''' <summary>
    ''' Indexes the resolved host address list, which is the same order in which ComboIP shows the
    ''' addresses.
    ''' </summary>
    Dim _NICNo As Integer = 0                                 ' 待ち受けるIPアドレス
    ''' <summary>
    ''' Sets the byte count requested by every BeginReceive call.
    ''' </summary>
    Dim _buffer_size As Integer = 1024                      ' 受信バッファサイズ

    ''' <summary>
    ''' Holds per-client POP3 state in 1-based slots like Thread_ClientAccesses; the value 1 marks
    ''' that QUIT was received, so AppCallbackSend closes the socket after the reply goes out.
    ''' </summary>
    Dim POP3StatusNo() As Integer
    ''' <summary>
    ''' Lists sockets whose last PASS matched a user row; the RETR, STAT, LIST, UIDL and DELE
    ''' commands are refused for sockets not in it.
    ''' </summary>
    Dim AuthenticatedSockets As New ArrayList                ' PASSでログインしたソケット

    ' ソケットがログイン済みか
    Private Function IsAuthenticated(ByVal s As Socket) As Boolean
        ' Locks the list because receive callbacks on different pool threads read and change it.
        SyncLock AuthenticatedSockets
            Return AuthenticatedSockets.Contains(s)
        End SyncLock
    End Function

    ' ソケットのログイン状態を設定
    Private Sub SetAuthenticated(ByVal s As Socket, ByVal flag As Boolean)
        SyncLock AuthenticatedSockets
            ' Removes first so that each socket is held at most once; ArrayList.Remove does
            ' nothing when the socket is absent.
            AuthenticatedSockets.Remove(s)
            If flag Then AuthenticatedSockets.Add(s)
        End SyncLock
    End Sub

    ' フォームロード時の処理
    Private Sub Form1_Load(ByVal sender As Object, _
     ByVal e As System.EventArgs) Handles MyBase.Load

        '利用可能なIPアドレスを表示

        Dim ipe As IPHostEntry = Dns.Resolve(Dns.GetHostName())
        ' Lists the addresses in resolver order; Accept resolves the host again and binds to the
        ' address at the selected index.
        Dim ip As System.Net.IPAddress
        Dim i As Integer
        For i = 0 To UBound(ipe.AddressList)
            ip = ipe.AddressList(i)
            ComboIP.Items.Add(ip.ToString)
        Next i
        ComboIP.SelectedIndex = 0

        ' Binds the form's data adapter to mail.mdb beside the executable and loads the user table
        ' for editing; btnUpdate writes the changes back.
        OleDbConnection1.ConnectionString = GetConnStr()
        OleDbDataAdapter1.Fill(DataSet11)

    End Sub

    ' 「スタートボタン」をクリックしたときの処理
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click

        ' Val returns 0 for text that is not numeric, so each setting becomes 0 in that case.
        _ThreadNumber = Val(txtThread.Text)                          ' ソケット待ち受けスレッドの数
        _PortNumber = Val(txtPort.Text)                              ' ポート番号
        _TimeOut = Val(txtTime.Text) * 1000                          ' タイムアウト時間
        _TimeOutCheckInterval = Val(txtInterval.Text) * 1000         ' タイムアウトチェック間隔
        ' Hard-codes DataSend, so _StartService always enables Timer1 when started from this
        ' button.
        _TimeOutCheckType = "DataSend"                               ' タイムアウトチェックメソッド("NoCheck","Time","DataSend")
        _CheckTimeOutData = Encoding.Default.GetBytes("[TimeOutCheck]" + vbCrLf)     ' タイムアウトをチェックする時に送信するデータ
        _NICNo = ComboIP.SelectedIndex                             '接続するIPアドレス

        ' Starts the service before the controls are disabled; Form1_Closing treats a disabled
        ' btnStart as proof that the threads exist.
        _StartService()

        txtThread.Enabled = False
        txtPort.Enabled = False
        txtTime.Enabled = False
        txtInterval.Enabled = False
        btnStart.Enabled = False
        ComboIP.Enabled = False

    End Sub

    ' 「表示のクリアボタン」をクリックしたときの処理
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click

        txtList.Text = ""             ' 表示のクリア

    End Sub

    ' 「更新ボタン」をクリックしたときの処理
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        ' Pushes rows edited in DataSet11 back to user_table through the adapter's update
        ' commands.
        OleDbDataAdapter1.Update(DataSet11, "user_table")

    End Sub

    ' データ受信時（Receive実行後）の処理
    Private Sub AppCallbackReceive(ByVal state As StateObject, ByVal bytesRead As Integer)

        ' ソケット
        Dim sHandler As Socket = state.workSocket

        '実行するサーバープロセス
        Dim param_state As String = ""

        ' Stays -1 if the socket is no longer in ClientAccesses; otherwise holds the 1-based slot
        ' used by POP3StatusNo.
        Dim ClNo As Integer = -1

        ' The StringBuilder is cleared after each command, so content holds only the bytes of this
        ' single read; a command is expected to arrive whole in one read.
        state.sb.Append(System.Text.Encoding.Default.GetString(state.buffer, 0, bytesRead))
        Dim content As String = state.sb.ToString()
        _OutputData("■受信したデータ：" + content)

        'クライアント
        SyncLock ClientAccesses
            For i As Integer = 0 To ClientAccesses.Count - 1
                If ClientAccesses.Item(i) Is sHandler Then
                    ClNo = i + 1
                    Exit For
                End If
            Next
        End SyncLock

        ' Takes the first four characters as the command; for example, "RETR 2" followed by CRLF
        ' gives "RETR". Matching is case-sensitive.
        Dim contentcmd As String = Mid(content, 1, 4)
        Dim user As String
        Dim pass As String
        If contentcmd <> "USER" Then
            ' Recovers the user name from history, which is reset at each USER. For history "USER
            ' bob" + CRLF + "+OK": p=1 and CRLF is at 9, so the length is 9-1-5=3, giving "bob".
            Dim p As Integer = InStr(state.history, "USER")
            If p > 0 Then
                user = Mid(state.history, p + 5, InStr(p, state.history, vbCrLf) - p - 5)
            End If
        End If

        Select Case contentcmd
            Case "USER"
                ' For "USER bob" + CRLF, CRLF is at 9, so Mid from 6 with length 3 gives "bob".
                user = Mid(content, 6, InStr(content, vbCrLf) - 6)
                ' Drops any earlier login and clears the history so that later commands look up
                ' this USER.
                SetAuthenticated(sHandler, False)
                state.history = ""        ' PASSは最後のUSERで調べる
                ' Passing an empty password makes GetUSER check only that the user row exists.
                If GetUSER(user, "") = True Then
                    param_state = "+OK"
                Else
                    param_state = "-ERR"
                End If

            Case "PASS"
                pass = Mid(content, 6, InStr(content, vbCrLf) - 6)
                ' The user comes from history, so PASS succeeds only after a USER on the same
                ' connection and with both values non-empty.
                If user <> "" AndAlso pass <> "" AndAlso GetUSER(user, pass) = True Then
                    SetAuthenticated(sHandler, True)
                    param_state = "+OK"
                Else
                    SetAuthenticated(sHandler, False)
                    param_state = "-ERR"
                End If

            Case "STAT"
                If Not IsAuthenticated(sHandler) Then
                    param_state = "-ERR"
                Else
                    Dim mail_count As Integer
                    Dim mail_size As Integer
                    ' GetSTAT returns the total size and passes the message count back through its
                    ' ByRef argument.
                    mail_size = GetSTAT(user, mail_count)

                    param_state = "+OK " + CStr(mail_count) + " " + CStr(mail_size)
                End If

            Case "LIST"
                If Not IsAuthenticated(sHandler) Then
                    param_state = "-ERR"
                    Exit Select
                End If
                ' Reuses the latest STAT reply stored in history: for "+OK 2 340", the text after
                ' "+OK " is "2 340", split at the space into "2 message (340)". Without an earlier
                ' STAT, the reply is a plain "+OK".
                Dim p As Integer = InStr(state.history, "STAT")
                If p > 0 Then
                    Dim p1 As Integer = InStr(p, state.history, "+OK")
                    pass = Mid(state.history, p1 + 4, InStr(p1, state.history, vbCrLf) - p1 - 4)
                    p = InStr(pass, " ")
                    pass = Mid(pass, 1, p) + "message (" + Mid(pass, p + 1) + ")"
                    param_state = "+OK " + pass + vbCrLf
                Else
                    param_state = "+OK" + vbCrLf
                End If

                ' Appends one line per message followed by the "." terminator line.
                param_state = param_state + GetLIST(user, "LIST")
            Case "UIDL"
                If Not IsAuthenticated(sHandler) Then
                    param_state = "-ERR"
                    Exit Select
                End If

                ' UIDL lines carry mess_id, with the same numbering order as LIST.
                param_state = "+OK" + vbCrLf + GetLIST(user, "UIDL")

            Case "RETR"
                If Not IsAuthenticated(sHandler) Then
                    param_state = "-ERR"
                    Exit Select
                End If

                Dim mail_id As Integer
                ' The message number is 1-based and is read from the text after "RETR ".
                mail_id = CInt(Mid(content, 6, InStr(content, vbCrLf) - 6))

                Try
                    ' An out-of-range number makes the DataRowCollection indexer inside GetRETR
                    ' throw IndexOutOfRangeException, which is answered with -ERR.
                    param_state = "+OK" + vbCrLf + GetRETR(user, mail_id)
                Catch ex As IndexOutOfRangeException
                    param_state = "-ERR"
                End Try
            Case "DELE"
                If Not IsAuthenticated(sHandler) Then
                    param_state = "-ERR"
                    Exit Select
                End If
                Dim mail_id As Integer
                mail_id = CInt(Mid(content, 6, InStr(content, vbCrLf) - 6))

                Try
                    ' Only sets delete_flg here; the rows are removed at QUIT by DeleteDataTable.
                    SetDELE(user, mail_id)
                    param_state = "+OK message " + CStr(mail_id) + " has been deleted."
                Catch ex As IndexOutOfRangeException
                    param_state = "-ERR"
                End Try
            Case "QUIT"
                param_state = "+OK"
                ' Flags the slot so that AppCallbackSend disconnects the client once this +OK has
                ' been sent.
                POP3StatusNo(ClNo) = 1
                If IsAuthenticated(sHandler) Then
                    ' Commits the flagged deletions only for a logged-in session.
                    DeleteDataTable(user)
                End If
                SetAuthenticated(sHandler, False)

            Case Else
        End Select
        ' Unrecognised commands fall through Case Else with an empty reply, so nothing is sent,
        ' but the command is still added to history.
        If param_state <> "" Then
            _SendOne(sHandler, Encoding.Default.GetBytes(param_state + vbCrLf))
            _OutputData("■送信したデータ：" + param_state + vbCrLf)
        End If

        ' 文字列の初期化
        state.sb.Remove(0, state.sb.Length)
        ' Appends the command and its reply so that later USER and STAT lookups can find them.
        state.history = state.history + content + param_state + vbCrLf

        ' After QUIT no further receive is posted; the socket is closed from AppCallbackSend
        ' instead.
        If contentcmd <> "QUIT" Then
            ' もう一度クライアントからのアクセスを待ち受ける
            sHandler.BeginReceive(state.buffer, 0, _buffer_size, SocketFlags.None, AddressOf CallbackReceive, state)
        End If
    End Sub

    'ユーザーチェック
    Private Function GetUSER(ByVal user As String, ByVal pass As String) As Boolean

        ' The OleDb provider fills ? placeholders by position, so the parameters are added in the
        ' same order as the placeholders appear. The result is True when at least one row matches.
        Dim sql As String = "SELECT user,pass FROM user_table WHERE "
        sql = sql + "user=?"
        If pass <> "" Then
            sql = sql + " and pass=?"
        End If

        Dim Connection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim Command As OleDb.OleDbCommand
        Dim DataAdapter As OleDb.OleDbDataAdapter
        Dim DS As DataSet
        Dim DT As DataTable

        Connection.ConnectionString = GetConnStr()
        Connection.Open()

        Command = New OleDb.OleDbCommand(sql, Connection)
        ' Concatenating with "" turns a Nothing user into an empty string.
        Command.Parameters.AddWithValue("user", user & "")
        If pass <> "" Then
            Command.Parameters.AddWithValue("pass", pass)
        End If
        DataAdapter = New OleDb.OleDbDataAdapter
        DataAdapter.SelectCommand = Command

        DS = New DataSet
        DataAdapter.Fill(DS, "MailDataTable")
        DT = DS.Tables("MailDataTable")
        If DT.Rows.Count > 0 Then
            GetUSER = True
        Else
            GetUSER = False
        End If


        Connection.Close()

    End Function

    'MAIL情報の取得
    Private Function GetSTAT(ByVal user As String, ByRef mcount As Integer) As Integer

        ' Returns the sum of Len of every mail_data value for the user, which is a character
        ' count, and sets mcount to the row count.
        Dim sql As String = "SELECT mess_id,mail_data FROM smtp_mail WHERE "
        sql = sql + "user_name=?"

        Dim Connection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim Command As OleDb.OleDbCommand
        Dim DataAdapter As OleDb.OleDbDataAdapter
        Dim DS As DataSet
        Dim DT As DataTable

        Connection.ConnectionString = GetConnStr()
        Connection.Open()

        Command = New OleDb.OleDbCommand(sql, Connection)
        Command.Parameters.AddWithValue("user_name", user & "")
        DataAdapter = New OleDb.OleDbDataAdapter
        DataAdapter.SelectCommand = Command

        DS = New DataSet
        DataAdapter.Fill(DS, "MailDataTable")
        DT = DS.Tables("MailDataTable")

        mcount = DT.Rows.Count
        Dim i As Integer
        GetSTAT = 0
        For i = 0 To DT.Rows.Count - 1
            GetSTAT = GetSTAT + Len(DT.Rows(i).Item("mail_data"))
        Next
        Connection.Close()

    End Function

    'MAIL一覧
    Private Function GetLIST(ByVal user As String, ByVal param_state As String) As String

        ' Numbers the rows 1..n in the order the query returns them; GetRETR and SetDELE run the
        ' same query and index rows by number-1.
        Dim sql As String = "SELECT mess_id,mail_data FROM smtp_mail WHERE "
        sql = sql + "user_name=?"

        Dim Connection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim Command As OleDb.OleDbCommand
        Dim DataAdapter As OleDb.OleDbDataAdapter
        Dim DS As DataSet
        Dim DT As DataTable

        Connection.ConnectionString = GetConnStr()
        Connection.Open()

        Command = New OleDb.OleDbCommand(sql, Connection)
        Command.Parameters.AddWithValue("user_name", user & "")
        DataAdapter = New OleDb.OleDbDataAdapter
        DataAdapter.SelectCommand = Command

        DS = New DataSet
        DataAdapter.Fill(DS, "MailDataTable")
        DT = DS.Tables("MailDataTable")
        Dim i As Integer
        Dim ml As String
        For i = 0 To DT.Rows.Count - 1
            If param_state = "LIST" Then
                ' For example, two rows of 120 and 300 characters give "1 120", "2 300" and then
                ' ".".
                ml = ml + CStr(i + 1) + " " + CStr(Len(DT.Rows(i).Item("mail_data"))) + vbCrLf
            Else
                ml = ml + CStr(i + 1) + " " + CStr(DT.Rows(i).Item("mess_id")) + vbCrLf
            End If
        Next
        ml = ml + "."
        GetLIST = ml

        Connection.Close()

    End Function

    ' DBからMAILデータ取り出し
    Private Function GetRETR(ByVal user As String, ByVal mail_id As Integer) As String


        ' mail_id 1 maps to row 0; the Finally closes the connection even when the row index
        ' throws, and the exception still reaches the caller.
        Dim sql As String = "SELECT mail_data FROM smtp_mail WHERE "
        sql = sql + "user_name=?"

        Dim Connection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim Command As OleDb.OleDbCommand
        Dim DataAdapter As OleDb.OleDbDataAdapter
        Dim DS As DataSet
        Dim DT As DataTable

        Connection.ConnectionString = GetConnStr()
        Connection.Open()

        Command = New OleDb.OleDbCommand(sql, Connection)
        Command.Parameters.AddWithValue("user_name", user & "")
        DataAdapter = New OleDb.OleDbDataAdapter
        DataAdapter.SelectCommand = Command

        DS = New DataSet
        DataAdapter.Fill(DS, "MailDataTable")
        DT = DS.Tables("MailDataTable")
        Try
            GetRETR = DT.Rows(mail_id - 1).Item("mail_data") & vbCrLf & "."
        Finally
            Connection.Close()
        End Try

    End Function

    ' DBからMAILデータの削除フラグセット
    Private Sub SetDELE(ByVal user As String, ByVal mail_id As Integer)

        ' Looks up the row by its 1-based position, as in GetRETR, then reuses the open connection
        ' to flag that mess_id.
        Dim sql As String = "SELECT mess_id FROM smtp_mail WHERE "
        sql = sql + "user_name=?"

        Dim Connection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim Command As OleDb.OleDbCommand
        Dim DataAdapter As OleDb.OleDbDataAdapter
        Dim DS As DataSet
        Dim DT As DataTable

        Connection.ConnectionString = GetConnStr()
        Connection.Open()

        Command = New OleDb.OleDbCommand(sql, Connection)
        Command.Parameters.AddWithValue("user_name", user & "")
        DataAdapter = New OleDb.OleDbDataAdapter
        DataAdapter.SelectCommand = Command

        DS = New DataSet
        DataAdapter.Fill(DS, "MailDataTable")
        DT = DS.Tables("MailDataTable")
        Try
            Dim mess_id As Integer = DT.Rows(mail_id - 1).Item("mess_id")

            sql = "UPDATE smtp_mail SET delete_flg=true WHERE "
            sql = sql + "mess_id=" + CStr(mess_id)

            ' Clears the user parameter because the UPDATE text has no placeholder.
            Command.Parameters.Clear()
            Command.CommandText = sql
            Command.ExecuteNonQuery()
        Finally
            Connection.Close()
        End Try

    End Sub

    ' DBの削除フラグを立てたレコードを削除する
    Private Sub DeleteDataTable(ByVal user As String)

        Dim Connection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim Command As OleDb.OleDbCommand
        Dim DeleteSQL As String

        Connection.ConnectionString = GetConnStr()
        Connection.Open()

        ' The command is created before its text is assigned; CommandText is set just below,
        ' before it runs.
        Command = New OleDb.OleDbCommand(DeleteSQL, Connection)
        ' Deletes only rows that DELE flagged for this user.
        DeleteSQL = "DELETE FROM smtp_mail WHERE delete_flg=true AND "
        DeleteSQL = DeleteSQL + "user_name=?"
        Command.CommandText = DeleteSQL
        Command.Parameters.AddWithValue("user_name", user & "")
        Command.ExecuteNonQuery()

        Connection.Close()

    End Sub

    ' パスの取得
    Public Function GetPathName() As String

        Dim result As String
        Dim execpath As String

        'EXEのパスを取得(最後に\を付加しておく)
        execpath = Reflection.Assembly.GetExecutingAssembly.Location
        ' Cuts the file name off the assembly path, leaving the folder with its trailing
        ' separator, so that callers can append a file name.
        result = Strings.Left(execpath, Len(execpath) - Len(Path.GetFileName(execpath)))

        GetPathName = result

    End Function

    ' mdbのパス作成
    Public Function GetConnStr() As String

        ' Points the Jet OLE DB provider at mail.mdb in the executable's folder.
        GetConnStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + GetPathName() + "mail.mdb"

    End Function

    ' データ表示
    Private Sub AppOutputData()

        ' Runs on the UI thread through Invoke and appends each line to txtList.
        txtList.Text = txtList.Text + DispDataBuf
        'イミディエイトウィンドウに出力
        Debug.Write(vbCrLf + DispDataBuf)

    End Sub

    ' サーバーへの接続があったときの処理
    Private Sub AppCallbackAccept(ByVal SocketHandler As Socket)


        ' Called after the new socket was added, so ClientAccesses.Count is the new client's
        ' 1-based slot; the array grows to hold it and the slot starts at 0.
        ReDim Preserve POP3StatusNo(ClientAccesses.Count)
        POP3StatusNo(ClientAccesses.Count) = 0

        ' Sends the POP3 greeting as soon as the client is registered.
        _SendOne(SocketHandler, Encoding.Default.GetBytes("+OK" + vbCrLf))
        _OutputData("■送信したデータ：+OK" + vbCrLf)

    End Sub

    ' ユーザーがサーバーを切断したときの処理
    Private Sub AppDisconnectionUser(ByVal SocketHandler As Socket)
    End Sub

    ' データ送信時（Send実行後）の処理
    Private Sub AppCallbackSend(ByVal SocketHandler As Socket)

        'クライアントがいなくなったのでSocketを閉じる
        Dim ClNo As Integer = -1
        ' Closes the connection only when the slot is flagged by QUIT; replies to other commands
        ' keep it open. ClNo>0 skips sockets already removed.
        SyncLock ClientAccesses
            For i As Integer = 0 To ClientAccesses.Count - 1
                If ClientAccesses.Item(i) Is SocketHandler Then
                    ClNo = i + 1
                    Exit For
                End If
            Next
            If ClNo > 0 AndAlso POP3StatusNo(ClNo) = 1 Then     ' 受信側で切断済みならリストにない
                _DisconnectionUser(SocketHandler)
            End If
        End SyncLock

    End Sub

    ' 表示処理
    Private Sub _OutputData(ByVal strDisp As String)

        ' Invoke blocks until AppOutputData has run on the UI thread, because callers are worker
        ' threads that cannot touch txtList directly.
        DispDataBuf = strDisp
        Me.Invoke(New AsyncServerDelegate(AddressOf AppOutputData))

    End Sub

    ' サーバーの作動
    Private Sub _StartService()

        ' Sets the timer interval, starts one receive thread per configured count, then starts the
        ' accept thread, and enables Timer1 unless the check type is NoCheck.
        Dim no As Integer

        ' Intervalは範囲内であればよいが作動時に再設定する
        Timer1.Interval = _TimeOutCheckInterval

        ' ソケット待ち受けスレッドの生成
        MREventReceiveList = New ArrayList
        ' Each event is added before its thread starts, because Receive reads its event from the
        ' list at index no as soon as it runs.
        For no = 0 To _ThreadNumber - 1

            ' データ受信を管理するシグナルの生成
            MREventReceiveList.Add(New ManualResetEvent(False))

            ' Grows the arrays while keeping the earlier threads' entries.
            ReDim Preserve ReceiveThread(no + 1)
            ReDim Preserve ThreadUserCount(no + 1)
            ThreadUserCount(no) = 0

            ReceiveThread(no) = New Thread(AddressOf Receive)
            ReceiveThread(no).Start(no)
        Next no

        ' クライアントのソケット接続待ちスレッド
        AcceptThread = New Thread(AddressOf Accept)
        AcceptThread.Start()

        If _TimeOutCheckType <> "NoCheck" Then Timer1.Enabled = True

    End Sub

    ' クライアントのソケット接続待ち（Accept実行後）
    Private Sub Accept()

        ' Binds to the address at _NICNo in the same resolver list that ComboIP shows, using a
        ' backlog of 100.
        Dim LocalIPAddress As IPAddress
        Dim ipe As IPHostEntry = Dns.Resolve(Dns.GetHostName())
        LocalIPAddress = ipe.AddressList(_NICNo)

        Dim ep As New IPEndPoint(LocalIPAddress, _PortNumber)
        Dim SocketHandler As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        ClientAccesses = New ArrayList   ' クライアントのソケットのリストを初期化

        SocketHandler.Bind(ep)           ' ソケットをローカルエンドポイントに結び付ける
        SocketHandler.Listen(100)        ' 待ち受け開始

        While (True)

            ' Reset, BeginAccept and then WaitOne keep exactly one accept pending; CallbackAccept
            ' sets the event after EndAccept so the next accept can be posted.
            MREventAccept.Reset()        ' ACCEPTを一時停止

            SocketHandler.BeginAccept(AddressOf CallbackAccept, SocketHandler)

            MREventAccept.WaitOne()      ' ACCEPTの一時停止を受信
        End While

    End Sub

    ' クライアントが接続されたときの処理（Accept実行後）
    Private Sub CallbackAccept(ByVal ar As IAsyncResult)

        Dim i As Integer

        ' The value derived from AcceptCount is overwritten below by the least-loaded choice.
        AcceptCount = AcceptCount + 1
        Dim ThreadNo As Integer = AcceptCount Mod _ThreadNumber

        ' If another hand-off is in progress (Flg = 1), this waits until Receive sets MREventUser,
        ' then claims the flag for this connection.
        MREventUser.Reset()


        ' 排他処理('他Thread'がユーザー待ちか調べる)
        SyncLock WaitFlg
            If WaitFlg.Flg = 1 Then
                MREventUser.WaitOne()
            End If
            WaitFlg.Flg = 1
        End SyncLock

        ' 接続されたソケットを取得
        Dim SocketHandler As Socket = ar.AsyncState.EndAccept(ar)

        ' Releases Accept to post the next BeginAccept while this client is still being
        ' registered.
        MREventAccept.Set()          ' ACCEPTの一時停止を発信

        ' クライアントのソケットのコレクションにソケットを追加
        SyncLock ClientAccesses
            ClientAccesses.Add(SocketHandler)

            ' 使用している数が最小のThreadNo.を求める
            Dim cnt As Integer = ThreadUserCount(0)
            ThreadNo = 0
            For i = 1 To _ThreadNumber - 1
                If cnt > ThreadUserCount(i) Then
                    cnt = ThreadUserCount(i)
                    ThreadNo = i
                End If
            Next i

            ' Stores the new client's thread number and start time at slot ClientAccesses.Count,
            ' the 1-based slot of the socket just added.
            ReDim Preserve Thread_ClientAccesses(ClientAccesses.Count)
            Thread_ClientAccesses(ClientAccesses.Count) = ThreadNo     ' クライアントのスレッドNo.を追加
            ThreadUserCount(ThreadNo) += 1                             ' Thread毎に割り当てられている数

            'タイムアウトチェック
            ReDim Preserve Time_ClientAccesses(ClientAccesses.Count)
            Time_ClientAccesses(ClientAccesses.Count) = Date.Now

            'サーバーへの接続表示処理を行う
            AppCallbackAccept(SocketHandler)
        End SyncLock


        ' クライアント読み込み待ち状態に遷移(ONのとき読み込む))
        MREventReceive = MREventReceiveList.Item(ThreadNo)

        ' ソケットをスレッド間で共有化するため排他処理
        SyncLock FSocketHandler
            ' Publishes the socket through the shared FSocketHandler field, wakes the chosen
            ' receive thread, and waits until that thread has copied the reference.
            FSocketHandler = SocketHandler
            MREventReceive.Set()         ' 'データ受信'
            MREventSocket.WaitOne()      ' ソケット受信完了
        End SyncLock

    End Sub

    ' クライアントからのデータ受信
    Private Sub Receive(ByVal no As Object)

        ' Each thread waits only on its own event, so a hand-off reaches exactly the thread that
        ' CallbackAccept chose.
        Dim MREventReceive As ManualResetEvent = MREventReceiveList.Item(no)


        While (True)
            MREventReceive.WaitOne()    'WaitOne:指定されたハンドルが受信されるまで現在のスレッドがブロック
            ' バッファの初期化
            Dim state As New StateObject
            ' Allocates _buffer_size+1 bytes; reads request _buffer_size bytes.
            state.buffer = New Byte(_buffer_size) {}
            ' Copies the shared socket before signalling MREventSocket, after which CallbackAccept
            ' may reuse the field. The BeginReceive chain then continues in CallbackReceive, so
            ' this thread loops back to wait.
            state.workSocket = FSocketHandler

            ' 別スレッドでFSocketHandlerを使うためのシグナルを送る
            MREventSocket.Set()

            ' クライアントからのアクセスを待ち受ける
            FSocketHandler.BeginReceive(state.buffer, 0, _buffer_size, SocketFlags.None, AddressOf CallbackReceive, state)

            ' データを受信を中断する
            MREventReceive.Reset()

            ' Ends the hand-off: clears the busy flag and releases any CallbackAccept waiting in
            ' its SyncLock on WaitFlg.
            WaitFlg.Flg = 0
            MREventUser.Set()

        End While
    End Sub

    'データ受信時（Receive実行後）の処理
    Private Sub CallbackReceive(ByVal ar As IAsyncResult)

        ' クライアントから送られてきたら読み込む 
        Dim state As StateObject = ar.AsyncState
        ' Receives the socket and buffer as the async state posted by BeginReceive.
        Dim SocketHandler As Socket = state.workSocket

        Dim bytesRead As Integer
        Try
            ' An EndReceive failure leaves bytesRead at 0, which is handled as a disconnect.
            bytesRead = SocketHandler.EndReceive(ar)
        Catch ex As Exception

        End Try

        ' Zero bytes means the peer closed the connection; the Contains check skips sockets
        ' already removed, for example after QUIT.
        If bytesRead > 0 Then

            ' 文字列再現
            AppCallbackReceive(state, bytesRead)

            'タイムアウトチェック
            If _TimeOutCheckType <> "NoCheck" Then TimeSet(SocketHandler)

        ElseIf ClientAccesses.Contains(SocketHandler) Then
            ' クライアントが切断した
            _DisconnectionUser(SocketHandler)
        End If

    End Sub

    ' サーバーがデータを送信するときの処理
    Private Sub _SendOne(ByVal SocketHandler As Socket, ByVal byteData() As Byte)

        ' データの送信
        ' サーバーから送られてきたデータをクライアントに送信する
        Try
            ' Completion goes to CallbackSend with the socket as its state; if BeginSend throws at
            ' once, the client is dropped from the list.
            SocketHandler.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, AddressOf CallbackSend, SocketHandler)
        Catch sendExc As Exception
            Dim Ccnt As Integer

            SyncLock ClientAccesses
                For Ccnt = 0 To ClientAccesses.Count - 1
                    If ClientAccesses.Item(Ccnt) Is SocketHandler Then

                        ' ユーザーがサーバーを切断する処理
                        RemoveUser(Ccnt)

                        Exit For
                    End If
                Next
            End SyncLock

        End Try

    End Sub

    ' 現在のユーザーすべてに同じものを送信するときの処理
    Private Sub _SendAll(ByVal SocketHandler As Socket, ByVal byteData() As Byte)

        ' Collects failed indexes first and then removes them from the highest down, so earlier
        ' removals do not shift later indexes; slot 0 of the failure list is unused, so UBound>0
        ' means at least one failure.
        Dim Ccnt As Integer
        Dim ts As Socket

        Dim ErrorDisconnectClientNumber() As Integer   'クライアントからの切断処理で切断が確認されていないクライアントのリストNo.
        ReDim ErrorDisconnectClientNumber(0)

        ' 現在接続されているクライアントを順番に調べていく
        For Ccnt = 0 To ClientAccesses.Count - 1

            Try
                ts = CType(ClientAccesses.Item(Ccnt), Socket)
                ts.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, AddressOf CallbackSend, ts)
            Catch sendExc As Exception
                'クライアントからの切断処理で切断が確認されていないクライアントのリストを作成
                ReDim Preserve ErrorDisconnectClientNumber(UBound(ErrorDisconnectClientNumber) + 1)
                ErrorDisconnectClientNumber(UBound(ErrorDisconnectClientNumber)) = Ccnt

            End Try
        Next
        'クライアントからの切断処理で切断が確認されていないクライアントを切断する
        If UBound(ErrorDisconnectClientNumber) > 0 Then
            For Ccnt = UBound(ErrorDisconnectClientNumber) To 1 Step -1
                RemoveUser(ErrorDisconnectClientNumber(Ccnt))
            Next Ccnt
        End If

    End Sub
    ' データ送信時（Send実行後）の処理
    Private Sub CallbackSend(ByVal ar As IAsyncResult)

        ' EndSend is called late-bound on the socket; a failure means the peer is gone and skips
        ' the timestamp and close handling.
        Try
            ar.AsyncState.EndSend(ar)
        Catch ex As Exception
            ' 相手が切断済み（受信側で切断処理を行う）
            Exit Sub
        End Try

        'タイムアウトチェック
        If _TimeOutCheckType <> "NoCheck" Then TimeSet(ar.AsyncState)

        'クライアント側に送信したことを知らせる
        AppCallbackSend(ar.AsyncState)

    End Sub

    ' タイムアウトチェック
    Private Sub TimeSet(ByVal SocketHandler As Socket)
        ' Refreshes slot Ccnt+1, the 1-based slot of this socket's ClientAccesses index.
        Dim Ccnt As Integer

        SyncLock ClientAccesses
            For Ccnt = 0 To ClientAccesses.Count - 1
                If ClientAccesses.Item(Ccnt) Is SocketHandler Then
                    Time_ClientAccesses(Ccnt + 1) = Now
                    Exit For
                End If
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Removes the client from the list and the parallel arrays, then shuts down and closes the
    ''' socket; Close runs even if Shutdown throws on a reset connection.
    ''' </summary>
    Private Sub _DisconnectionUser(ByVal SocketHandler As Socket)

        ' ユーザーがサーバーを切断する処理
        Dim Ccnt As Integer

        ' 切断を行ったユーザーを見つける
        SyncLock ClientAccesses
            For Ccnt = 0 To ClientAccesses.Count - 1
                If ClientAccesses.Item(Ccnt) Is SocketHandler Then

                    ' ユーザーがサーバーを切断する処理
                    RemoveUser(Ccnt)

                    Exit For
                End If
            Next
        End SyncLock

        ' 切断を行ったユーザーが初めはリストにない場合を考える
        AppDisconnectionUser(SocketHandler)

        ' ソケット通信が最後まで行われてないので１度で切れない場合もある
        Try
            SocketHandler.Shutdown(SocketShutdown.Both)
        Catch ex As SocketException
            ' 相手から切断済み(リセット)
        End Try
        SocketHandler.Close()

    End Sub

    ''' <summary>
    ''' uIndex is the 0-based list index. Monitor locks are re-entrant, so callers that already hold
    ''' ClientAccesses can call this safely.
    ''' </summary>
    Private Sub RemoveUser(ByVal uIndex As Integer)

        Dim ti As Integer

        SyncLock ClientAccesses
            ' Releases the client's count on its receive thread before its slot is overwritten.
            ThreadUserCount(Thread_ClientAccesses(uIndex + 1)) -= 1
            For ti = uIndex + 1 To ClientAccesses.Count - 1
                ' Shifts the 1-based slots down by one so that slot k+1 still matches list index k
                ' after RemoveAt; for example, removing index 0 of three clients copies slots 2
                ' and 3 into 1 and 2.
                Thread_ClientAccesses(ti) = Thread_ClientAccesses(ti + 1)      ' ClientAccesses削除のため書き換え
                Time_ClientAccesses(ti) = Time_ClientAccesses(ti + 1)
                POP3StatusNo(ti) = POP3StatusNo(ti + 1)
            Next ti
            SetAuthenticated(CType(ClientAccesses.Item(uIndex), Socket), False)
            ClientAccesses.RemoveAt(uIndex)
        End SyncLock
    End Sub

    'フォームクロース時のThread終了処理
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        Dim no As Integer

        ' A disabled btnStart means _StartService ran and the threads exist.
        If btnStart.Enabled = False Then
            AcceptThread.Abort()
            For no = 0 To _ThreadNumber - 1
                ReceiveThread(no).Abort()
            Next no
        End If

    End Sub

    '切れているかチェックする
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Dim Ccnt As Integer
        ' Walks the list backwards so that RemoveUser's index shift does not skip any client.
        For Ccnt = ClientAccesses.Count - 1 To 0 Step -1

            ' A client last active at time t is treated as expired once Now passes t plus _TimeOut
            ' milliseconds.
            If Now > Time_ClientAccesses(Ccnt + 1).AddMilliseconds(_TimeOut) Then

                Try
                    Dim ts As Socket = CType(ClientAccesses.Item(Ccnt), Socket)
                    ' In Time mode the client is dropped and closed; otherwise a probe is sent,
                    ' and a successful send refreshes the time through TimeSet in CallbackSend.
                    If _TimeOutCheckType = "Time" Then
                        '切断されたとみなす
                        RemoveUser(Ccnt)

                        ts.Shutdown(SocketShutdown.Both)
                        ts.Close()
                    Else
                        'クライアントに生存確認メッセージを送信する
                        _SendOne(ts, _CheckTimeOutData)
                    End If
                Catch exc As Exception
                    ' Shows any failure in the log window instead of stopping the timer handler.
                    _OutputData(vbCrLf + exc.ToString)
                End Try

            End If
        Next
    End Sub

    ''' <summary>
    ''' Lets worker threads marshal AppOutputData onto the UI thread through Invoke.
    ''' </summary>
    Private Delegate Sub AsyncServerDelegate()

End Class
