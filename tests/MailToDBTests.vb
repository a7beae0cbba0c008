'Each job of MailToDB against the POP3 server of stubs/pop3.sh and SQLite files made from src/MDB1.sql and src/MDB2.sql.
Public Class MailToDBTests
    Private Const Maildir As String = "/tmp/mailtodb-pop3/Maildir"
    'new names at every run: dovecot remembers the names of mails that were removed by hand
    Private Shared Seq As Long = Date.UtcNow.Ticks \ 1000000
    ''' <summary>
    ''' Each test instance gets its own folder, so the two SQLite databases start fresh for every
    ''' test.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "mailtodb-test-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Dir)
        Sql("MDB1.db", File.ReadAllText("MDB1.sql") & "INSERT INTO Staff VALUES (7, 'staff@example.com');" &
            "INSERT INTO Customer VALUES ('A001', '山田', '花子'), ('B002', '鈴木', '一郎'), ('佐藤1', '佐藤', '次郎');")
        Sql("MDB2.db", File.ReadAllText("MDB2.sql") & "INSERT INTO ServiceCode VALUES (1, '移動'), (2, '身体介護'), (3, '生活援助');")
        ' The Maildir is shared by all tests, so it is emptied first to let MailsLeft count only
        ' this test's mails.
        For Each f As String In Directory.GetFiles(Maildir & "/new").Concat(Directory.GetFiles(Maildir & "/cur"))
            File.Delete(f)
        Next
        ' Program's shared settings are reset here because tests change host, pass, sslON and
        ' rdTime.
        Program.host = "localhost" : Program.user = "mailtodb" : Program.pass = "mailtodb"
        Program.sslON = False : Program.rdTime = 15
        Program.strMDB1 = Path.Combine(Dir, "MDB1.db") : Program.strMDB2 = Path.Combine(Dir, "MDB2.db")
    End Sub

    Private Function Sql(ByVal db As String, ByVal text As String) As List(Of String)
        Dim rows As New List(Of String)
        Using con As New SqliteConnection("Data Source=" & Path.Combine(Dir, db)), cmd As New SqliteCommand(text, con)
            con.Open()
            Using r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read()
                    ' Joins each row with "|"; a NULL column gives "", so an open record ends in
                    ' "|7|" with EndTime and WorkTime empty.
                    rows.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) r(i).ToString())))
                End While
            End Using
        End Using
        Return rows
    End Function

    Private Function WorkRecords() As List(Of String)
        Return Sql("MDB2.db", "SELECT WorkDate, StartTime, EndTime, CustomerID, CustomerName, ServiceCode, ServiceName, StaffCode, WorkTime FROM WorkRecord ORDER BY ID")
    End Function

    'time is "HH:mm:ss", sent at +0900, or "HH:mm:ss +zzzz"
    Private Shared Sub Deliver(ByVal time As String, ByVal subject As String, ByVal body As Byte(), Optional ByVal from As String = "staff@example.com")
        Seq += 1
        ' "09:05:00" gives "Date: Tue, 15 Dec 2026 09:05:00 +0900", while "23:40:00 -0100" keeps
        ' its own zone.
        Dim head As Byte() = Encoding.ASCII.GetBytes("Date: Tue, 15 Dec 2026 " & time & If(time.Contains(" "), "", " +0900") & vbLf &
            "From: " & from & vbLf & "Subject: " & subject & vbLf & vbLf)
        File.WriteAllBytes(Maildir & "/new/" & Seq & ".M1P1.test", head.Concat(body).ToArray())
    End Sub

    Private Shared Sub Deliver(ByVal time As String, ByVal subject As String, ByVal code As Integer, Optional ByVal from As String = "staff@example.com")
        ' The body is just the service code on one line, e.g. "2" then LF.
        Deliver(time, subject, Encoding.ASCII.GetBytes(code & vbLf), from)
    End Sub

    'one poll, as the timer makes it; returns what it printed
    Private Shared Function Poll() As String
        Dim output As New StringWriter(), console As TextWriter = System.Console.Out
        System.Console.SetOut(output)
        Try
            ' Calls the timer callback directly with no state; Console output is captured so that
            ' tests can read the POP3 log, and the Finally restores it even when the poll throws.
            Program.ThreadTimer.PopToDB(Nothing)
        Finally
            System.Console.SetOut(console)
        End Try
        Return output.ToString()
    End Function

    Private Shared Function MailsLeft() As Integer
        Return Directory.GetFiles(Maildir & "/new").Length + Directory.GetFiles(Maildir & "/cur").Length
    End Function

    <Fact>
    Public Sub StartPollsAtOnceAndEndsOnEnter()
        Deliver("09:05:00", "A001", 2)
        ' Runs the built program in the test folder; MONO_IOMAP lets Mono resolve Windows-style
        ' paths and LANG makes its console output UTF-8.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MailToDB.exe") & """") With {
            .WorkingDirectory = Dir, .UseShellExecute = False, .RedirectStandardInput = True,
            .RedirectStandardOutput = True, .StandardOutputEncoding = Encoding.UTF8}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("LANG") = "C.UTF-8"
        Using program As Process = Process.Start(start)
            Dim output As New StringBuilder()
            ' Collects output until the Enter prompt, so the RETR check proves the first poll ran
            ' before the prompt appeared.
            Dim polled = Threading.Tasks.Task.Run(
                Sub()
                    Dim line As String = program.StandardOutput.ReadLine()
                    Do Until line Is Nothing OrElse line = "Enterキーでプログラム終了"
                        output.AppendLine(line)
                        line = program.StandardOutput.ReadLine()
                    Loop
                End Sub)
            Assert.True(polled.Wait(60000))
            program.StandardInput.WriteLine()
            'Mono now and then takes some 45 s to end after Main has returned
            Assert.True(program.WaitForExit(90000))
            Assert.Contains("C:" & vbTab & "RETR 1", output.ToString())
        End Using
        ' 09:05 is rounded down to 09:00 with a 15-minute unit, and with no later mail the record
        ' stays open.
        Assert.Equal({"2026-12-15|09:00:00||A001|山田 花子|2|身体介護|7|"}, WorkRecords())
    End Sub

    <Fact>
    Public Sub MailsFromOneStaffMemberBecomeWorkRecords()
        'as on the staff's machines, where a time before 10:00 reads H:mm:ss
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ja-JP")
        Try
            Deliver("09:05:00", "A001", 2)
            Deliver("09:38:00", "A001", 3)
            Poll()
            Deliver("10:14:00", "A001", 3)
            Deliver("10:40:00", "B002", 2)
            'B002 is left open
            Deliver("11:10:00", "A001", 2)
            Poll()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' The expected rows show times rounded to the nearest 15 minutes (09:38 → 09:45, 10:14 →
        ' 10:15), each record ending where the next begins, travel rows with code 1 and no
        ' customer between visits, and WorkTime as minutes, e.g. 10:45 to 11:15 is 30.
        Assert.Equal({
            "2026-12-15|09:00:00|09:45:00|A001|山田 花子|2|身体介護|7|45",
            "2026-12-15|09:45:00|10:15:00|A001|山田 花子|3|生活援助|7|30",
            "2026-12-15|10:15:00|10:45:00|||1|移動|7|30",
            "2026-12-15|10:45:00|11:15:00|B002|鈴木 一郎|2|身体介護|7|30",
            "2026-12-15|11:15:00|11:15:00|||1|移動|7|0",
            "2026-12-15|11:15:00||A001|山田 花子|2|身体介護|7|"}, WorkRecords())
        Assert.Equal(0, MailsLeft())
    End Sub

    <Fact>
    Public Sub TimesRoundToRecUnit()
        ' Each tuple is (rdTime, sent time, service code); the codes alternate so that every mail
        ' starts a new record.
        For Each sent In {Tuple.Create(15, "09:53:00", 2), Tuple.Create(30, "10:16:00", 3), Tuple.Create(30, "10:46:00", 2), Tuple.Create(10, "11:07:00", 3),
                                 Tuple.Create(15, "23:55:00", 2), Tuple.Create(15, "23:40:00 -0100", 3)}
            Program.rdTime = CByte(sent.Item1)
            Deliver(sent.Item2, "A001", sent.Item3)
            Poll()
        Next
        ' 11:07 with a 10-minute unit stays 11:07, and 23:55 rounds to midnight of the next day,
        ' so WorkTime is 773 (11:07 to 24:00); 23:40 -0100 is 09:40 +0900 on the 16th, which
        ' rounds to 09:45, giving 585 minutes from midnight.
        Assert.Equal({"2026-12-15|10:00:00|10:30:00|30", "2026-12-15|10:30:00|11:00:00|30", "2026-12-15|11:00:00|11:07:00|7",
                      "2026-12-15|11:07:00|00:00:00|773", "2026-12-16|00:00:00|09:45:00|585", "2026-12-16|09:45:00||"},
            Sql("MDB2.db", "SELECT WorkDate, StartTime, EndTime, WorkTime FROM WorkRecord ORDER BY ID"))
    End Sub

    <Fact>
    Public Sub EncodedSubjectAndIso2022JpBody()
        Dim jis As Encoding = Encoding.GetEncoding("iso-2022-jp")
        ' The subject is two B-encoded words on a folded line, which must be unfolded and joined
        ' to give the customer ID "佐藤1"; the body is in ISO-2022-JP with a note after the code.
        Deliver("09:05:00", "=?ISO-2022-JP?B?" & Convert.ToBase64String(jis.GetBytes("佐藤")) & "?=" & vbLf &
            " =?ISO-2022-JP?B?" & Convert.ToBase64String(jis.GetBytes("1")) & "?=", jis.GetBytes("3" & vbLf & "買い物の付き添い" & vbLf))
        ' The same customer is Q-encoded in UTF-8, and the From address carries an encoded display
        ' name but still matches the staff address.
        Deliver("09:40:00", "=?UTF-8?Q?=E4=BD=90=E8=97=A41?=", 3, "=?UTF-8?B?5bGx55Sw?= <staff@example.com>")
        'not from a staff member: not recorded, left in the mailbox
        Deliver("09:50:00", "A001", 2, "someone@example.com")
        Poll()
        Assert.Equal({"佐藤1|佐藤 次郎|3|生活援助|09:00:00|09:45:00|7"},
            Sql("MDB2.db", "SELECT CustomerID, CustomerName, ServiceCode, ServiceName, StartTime, EndTime, StaffCode FROM WorkRecord"))
        ' Only the mail from the unknown sender remains.
        Assert.Equal(1, MailsLeft())
    End Sub

    <Fact>
    Public Sub SslRetrievesOver995WithTheCertificateChecked()
        Program.sslON = True
        Deliver("09:05:00", "A001", 2)
        Poll()
        Assert.Equal({"2026-12-15|09:00:00||A001|山田 花子|2|身体介護|7|"}, WorkRecords())
        Assert.Equal(0, MailsLeft())
        'the certificate is for localhost, not for the address
        Program.host = "127.0.0.1"
        Deliver("09:40:00", "A001", 2)
        Assert.DoesNotContain("USER", Poll())
        Assert.Equal(1, WorkRecords().Count)
        Assert.Equal(1, MailsLeft())
    End Sub

    <Fact>
    Public Sub ErrorsEndOnlyThatPoll()
        'an empty mailbox: logged in and out, nothing printed as an error
        Assert.EndsWith("C:" & vbTab & "QUIT" & vbCrLf & Environment.NewLine & "Enterキーでプログラム終了" & Environment.NewLine, Poll())
        Program.pass = "wrong"
        Deliver("09:05:00", "A001", 2)
        ' A failed login prints the error and leaves the mail unread in the box.
        Assert.Contains("unexpected or error response (PASS)", Poll())
        Assert.Empty(WorkRecords())
        Assert.Equal(1, MailsLeft())
        'a mail that can't be read: the one before it stays recorded and removed, at every poll
        Program.pass = "mailtodb"
        ' The body "x" holds no service code; the 09:05 mail kept by the failed login comes before
        ' it.
        Deliver("09:40:00", "B002", Encoding.ASCII.GetBytes("x" & vbLf))
        Poll()
        Poll()
        ' Two polls still give one record, so the mail before the unreadable one is not recorded
        ' twice.
        Assert.Equal({"2026-12-15|09:00:00||A001|山田 花子|2|身体介護|7|"}, WorkRecords())
        Assert.Equal(1, MailsLeft())
    End Sub
End Class
