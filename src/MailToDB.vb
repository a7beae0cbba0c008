Imports System
Imports System.Threading
Imports System.Net.Sockets
Imports System.IO
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Text
Imports System.Data
Imports System.Data.OleDb

Public Class MailToDB
    Public Shared port As Integer
    Public Shared strPath As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' Shared fields initialize top to bottom, so Ini must stay above every field that reads from
    ''' it, and ssl must stay above sslON.
    ''' </summary>
    Public Shared Ini As New ClsIni(strPath & "\MailtoDB.INI")
    Public Shared strMDB1 As String = Ini.GetProfileString("DATA", "MDB1", "")
    Public Shared strMDB2 As String = Ini.GetProfileString("DATA", "MDB2", "")

    Public Shared host As String = Ini.GetProfileString("MAIL", "POPSERVER", "")
    Public Shared user As String = Ini.GetProfileString("MAIL", "USERID", "")
    Public Shared pass As String = Ini.GetProfileString("MAIL", "PASSWORD", "")
    Public Shared smtpS As String = Ini.GetProfileString("MAIL", "SMTPSERVER", "")
    Public Shared smtpP As String = Ini.GetProfileString("MAIL", "SMTPPORT", "587")
    Public Shared smtpA As String = Ini.GetProfileString("MAIL", "SMTPAUTH", "yes")
    Public Shared ssl As String = Ini.GetProfileString("MAIL", "SSL", "no")
    Public Shared mngAdrs As String = Ini.GetProfileString("MAIL", "MNADDRESS", "")
    ''' <summary>
    ''' Read as a number of minutes: Run multiplies it by 60000 to get the timer period. CByte
    ''' throws during type initialization if the INI value is not a whole number from 0 to 255.
    ''' </summary>
    Public Shared nTimer As Byte = CByte(Ini.GetProfileString("INIT", "TIMER", "5"))
    ''' <summary>
    ''' Rounding step in minutes for recorded times. RoundTime rounds only for 15 or 30; any other
    ''' value leaves the minutes as they are.
    ''' </summary>
    Public Shared rdTime As Byte = CByte(Ini.GetProfileString("INIT", "RECUNIT", "15"))

    ''' <summary>
    ''' Con1 is opened and closed once for each message to look up staff and customers. Con2 stays
    ''' open for the whole pass; it holds the ServiceCode and WorkRecord tables.
    ''' </summary>
    Public Shared Con1 As New OleDbConnection
    Public Shared Con2 As New OleDbConnection
    Public Shared Cmd1 As New OleDbCommand
    Public Shared Cmd2 As New OleDbCommand

    Public Shared sslON As Boolean = String.Equals(ssl, "yes", StringComparison.OrdinalIgnoreCase)
    ''' <summary>
    ''' When True, each message is marked with DELE after its records are written. Under POP3 the
    ''' server removes marked messages only when QUIT ends the session.
    ''' </summary>
    Public Shared deleteAfterRetrieve As Boolean = True


    Public Class ThreadTimer
        Public Shared Sub Main()
            Dim timerApp As New ThreadTimer()
            timerApp.Run()
        End Sub

        Public Sub Run()
            ' Due time 0 runs the first pass at once. Later passes run every nTimer minutes until
            ' Enter is pressed and the timer is disposed.
            Dim tc As New TimerCallback(AddressOf PopToDB)
            Dim t As New Timer(tc, Nothing, 0, 60000 * nTimer)

            Console.ReadLine()
            t.Dispose()
        End Sub

        ''' <summary>
        ''' One polling pass. Any exception only ends the current pass, and the Finally block closes
        ''' both connections so the next tick can open them again.
        ''' </summary>
        Public Shared Sub PopToDB(ByVal o As Object)
            Try
                ConDB()
                PopGet()
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            Finally
                Con1.Close()
                Con2.Close()
            End Try
            Console.WriteLine()
            Console.WriteLine("Enterキーでプログラム終了")
        End Sub

        ''' <summary>
        ''' Sets both connection strings and opens only Con2, binding Cmd2 to it. PopGet opens Con1
        ''' itself for each message.
        ''' </summary>
        Private Shared Sub ConDB()
            If strMDB1 = Nothing Or strMDB2 = Nothing Or host = Nothing _
            Or user = Nothing Or pass = Nothing Then
                MsgBox("INIファイルに未設定項目があります。", vbOKOnly, "エラー")
            End If

            Con1.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strMDB1
            Con2.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strMDB2

            Con2.Open()

            Cmd2.Connection = Con2
        End Sub

        Public Shared Sub PopGet()
            If sslON Then
                port = 995 ' Default to 995 for SSL
            Else
                port = 110
            End If


            ' The constructor connects right away. On the SSL port the TLS handshake has to finish
            ' before the greeting is read, because the server speaks TLS from the first byte.
            Using client As New PopClient(host, port)
                If sslON Then
                    client.UpgradeToSsl()
                End If

                Dim response As String
                response = client.Receive(False)
                If Not response.StartsWith("+OK") Then
                    Throw New ApplicationException("unexpected or error response (greeting banner)")
                End If

                client.Send("USER " & user & vbCrLf)
                response = client.Receive(False)
                If Not response.StartsWith("+OK") Then
                    Throw New ApplicationException("unexpected or error response (USER)")
                End If

                client.Send("PASS " & pass & vbCrLf)
                response = client.Receive(False)
                If Not response.StartsWith("+OK") Then
                    Throw New ApplicationException("unexpected or error response (PASS)")
                End If

                client.Send("LIST " & vbCrLf)
                ' The LIST reply is not checked for +OK. The message count is taken as the second
                ' space-separated token of its first line, e.g. "+OK 3 ..." gives 3.
                response = client.Receive(True)
                Dim mem As New MemoryStream(Encoding.UTF8.GetBytes(response))
                Dim reader As New StreamReader(mem)
                Dim fStr As String
                fStr = reader.ReadLine()
                Dim arr As String()
                arr = Split(fStr, " ")
                Dim numMails As Integer = CInt(arr(1))
                If numMails = 0 Then
                    ' No messages: QUIT is sent directly, and the Finally block below is never
                    ' entered.
                    client.Send("QUIT" & vbCrLf)
                    Exit Sub
                End If

                Try
                    For mailNo As Integer = 1 To numMails
                        client.Send("RETR " + mailNo.ToString() + vbCrLf)
                        response = client.Receive(True)
                        If Not response.StartsWith("+OK") Then
                            Throw New ApplicationException("unexpected or error response (RETR)")
                        End If

                        Dim retrMail As Mail = New Mail(response)

                        'Subjectからコード取得

                        Dim strDate As String
                        Dim dtDate As Date
                        Dim strWorkTime As String
                        Dim dtWorkTime As Date

                        Dim Fromstr As String
                        Dim StfCode As Long

                        Dim CustomerName As String

                        Dim CustomerID As String
                        Dim bodyReader As StringReader
                        Dim ServiceCode As Long

                        Dim Contents As String

                        'Date
                        strDate = MailHeader.Decode(retrMail.Header("Date")(0))
                        dtDate = GetDate(strDate)
                        strWorkTime = GetTime(strDate)
                        ' GetTime returns "HH:mm" after the shift to +0900, and RoundTime then
                        ' snaps it to the rdTime grid. A result that rolls into hour 24 is turned
                        ' into midnight of the next day on the following line, e.g. 23:55 with a
                        ' 15-minute step gives "24:0", which becomes "0:0" one day later.
                        strWorkTime = RoundTime(strWorkTime, rdTime)
                        If strWorkTime.StartsWith("24:") Then strWorkTime = "0:0" : dtDate = dtDate.AddDays(1)
                        dtWorkTime = CDate(strWorkTime)

                        'From ->Staffcode
                        Fromstr = MailHeader.Decode(retrMail.Header("From")(0))
                        Fromstr = Fromstr.Replace("From: ", "")
                        ' "Name <addr>" is reduced to addr; a bare address is kept as it is. The
                        ' result is matched against Staff.Email.
                        If InStr(Fromstr, "<") > 0 Then Fromstr = Split(Split(Fromstr, "<")(1), ">")(0)

                        'Subject->CustomerID
                        CustomerID = MailHeader.Decode(retrMail.Header("Subject")(0))
                        CustomerID = CustomerID.Replace("Subject: ", "")

                        'Body->ServiceCode
                        Dim buff As Byte() = Encoding.ASCII.GetBytes(retrMail.Body.Text)
                        ' ISO-2022-JP is a 7-bit encoding, so taking the body text as ASCII bytes
                        ' keeps its escape sequences intact for decoding. The first body line must
                        ' parse as a Long service code, or CLng throws and the pass ends.
                        Dim unicodeBuffer As String = Encoding.GetEncoding("iso-2022-jp").GetString(buff)
                        bodyReader = New StringReader(unicodeBuffer)
                        ServiceCode = CLng(bodyReader.ReadLine())

                        Con1.Open()

                        Dim Query As String

                        Query = "SELECT StaffCode FROM Staff WHERE Email = ?"

                        Cmd1.Connection = Con1
                        Cmd1.CommandText = Query
                        Cmd1.Parameters.Clear()
                        Cmd1.Parameters.AddWithValue("Email", Fromstr)
                        'スタッフ以外からのメールは記録せず残す
                        If Cmd1.ExecuteScalar() Is Nothing Then
                            Con1.Close()
                            ' Continue For skips the DELE step, so mail from a sender who is not
                            ' staff stays on the server and is read again on every pass.
                            Continue For
                        End If
                        StfCode = CLng(Cmd1.ExecuteScalar())

                        Query = "SELECT LastName & ' ' & FirstName AS Name FROM Customer WHERE CustomID = ?"
                        Cmd1.CommandText = Query
                        Cmd1.Parameters.Clear()
                        Cmd1.Parameters.AddWithValue("CustomID", CustomerID)
                        CustomerName = CStr(Cmd1.ExecuteScalar())

                        Con1.Close()

                        Query = "SELECT Contents FROM ServiceCode WHERE Code = " & ServiceCode
                        Cmd2.CommandText = Query
                        Contents = CStr(Cmd2.ExecuteScalar())


                        'スタッフコードの確認
                        Dim sqlQuery As String
                        Dim reader1 As OleDbDataReader = Nothing


                        Dim dtLast As Date
                        Dim dtstartT As Date
                        Dim dtEndT As Date
                        Dim lngCode As Long
                        Dim intSpan As Integer
                        Dim intSSpan As Integer

                        '開始/終了

                        sqlQuery = "INSERT INTO WorkRecord (WorkDate, StartTime, CustomerID, CustomerName, ServiceCode, ServiceName, StaffCode) " & _
                        "VALUES (#" & dtDate & "#, #" & dtWorkTime & "#, ?, ?, ?, ?, ?)"
                        Dim insCmd As New OleDbCommand(sqlQuery, Con2)
                        insCmd.Parameters.AddWithValue("CustomerID", CustomerID)
                        insCmd.Parameters.AddWithValue("CustomerName", If(CustomerName, ""))
                        insCmd.Parameters.Add("ServiceCode", OleDbType.Integer).Value = ServiceCode
                        insCmd.Parameters.AddWithValue("ServiceName", If(Contents, ""))
                        insCmd.Parameters.Add("StaffCode", OleDbType.Integer).Value = StfCode

                        'If stfcode exists
                        Cmd2.CommandText = "SELECT MAX(ID) FROM WorkRecord WHERE StaffCode = " & StfCode

                        If IsDBNull(Cmd2.ExecuteScalar) Then

                            insCmd.ExecuteNonQuery()
                        Else
                            '前回記録取り出し
                            Dim lastID As Long = CLng(Cmd2.ExecuteScalar())
                            Cmd2.CommandText = "SELECT WorkDate, CustomerID, StartTime, EndTime, ServiceCode FROM WorkRecord WHERE StaffCode = " & StfCode & " and ID = " & lastID
                            reader1 = Cmd2.ExecuteReader(CommandBehavior.SingleRow)
                            Dim strCID As String = ""
                            ' Stays 1 unless the last record has a null EndTime, which marks it as
                            ' still open.
                            Dim isRecorded As Integer = 1

                            Do While reader1.Read
                                dtLast = reader1.Item("WorkDate")
                                strCID = reader1.Item("CustomerID")
                                dtstartT = reader1.Item("StartTime")
                                If IsDBNull(reader1.Item("EndTime")) Then
                                    isRecorded = 0
                                Else
                                    dtEndT = reader1.Item("EndTime")
                                End If
                                lngCode = reader1.Item("ServiceCode")
                            Loop
                            reader1.Close()


                            'CIDが一致して終了時間未記録なら　終了時間と作業時間記録
                            If CustomerID = strCID And isRecorded = 0 Then
                                intSpan = GetSpan(dtstartT, dtWorkTime)
                                If ServiceCode = lngCode Then
                                    'CID一致
                                    'Updateのみ
                                    Cmd2.CommandText = "UPDATE WorkRecord SET EndTime = #" & dtWorkTime & "#, WorkTime = " & intSpan & " WHERE ID = " & lastID

                                    Cmd2.ExecuteNonQuery()

                                Else
                                    'CID不一致
                                    '前回までの作業を終了記録して今回の入室記録
                                    Cmd2.CommandText = "UPDATE WorkRecord SET EndTime = #" & dtWorkTime & "#, WorkTime = " & intSpan & " WHERE ID = " & lastID
                                    Cmd2.ExecuteNonQuery()
                                    insCmd.ExecuteNonQuery()
                                End If
                            Else
                                '終了未記録なら今回の時刻で終了記録
                                If isRecorded = 0 Then
                                    dtEndT = dtWorkTime
                                    Cmd2.CommandText = "UPDATE WorkRecord SET EndTime = #" & dtWorkTime & "#, WorkTime = " & GetSpan(dtstartT, dtWorkTime) & " WHERE ID = " & lastID
                                    Cmd2.ExecuteNonQuery()
                                End If
                                '最終行が同日なら、前回終了から今回開始までを移動として記録
                                If dtDate = dtLast Then
                                    intSSpan = GetSpan(dtEndT, dtWorkTime)
                                    Query = "INSERT INTO WorkRecord (WorkDate, StartTime, EndTime, ServiceCode, ServiceName, StaffCode, WorkTime) " & _
                                    "VALUES (#" & dtDate & "#, #" & dtEndT & "#, #" & dtWorkTime & "#, 1, '移動'," & StfCode & "," & intSSpan & ")"
                                    Cmd2.CommandText = Query
                                    Cmd2.ExecuteNonQuery()
                                End If
                                '開始入力
                                insCmd.ExecuteNonQuery()
                            End If
                        End If

                        If deleteAfterRetrieve Then
                            client.Send("DELE " & mailNo.ToString() & vbCrLf)
                            response = client.Receive(False)
                            If Not response.StartsWith("+OK") Then
                                Throw New ApplicationException("unexpected or error response (DELE)")
                            End If
                        End If
                    Next
                Finally
                    ' QUIT is sent even after an exception, which commits any DELE already issued
                    ' in this session.
                    client.Send("QUIT" & vbCrLf)
                    client.Receive(False)
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Minutes between two clock times, ignoring their dates and wrapping past midnight once.
        ''' For example, 23:30 to 0:15: the end hour becomes 24, and borrowing an hour gives 23:75,
        ''' so the result is 0*60 + 45 = 45.
        ''' </summary>
        Private Shared Function GetSpan(ByVal StartT As Date, ByVal EndT As Date) As Integer
            Dim sHStart As Byte = StartT.Hour
            Dim sHEnd As Byte = EndT.Hour
            Dim sMStart As Byte = StartT.Minute
            Dim sMEnd As Byte = EndT.Minute
            If sHStart > sHEnd Then sHEnd += 24
            If sMStart > sMEnd Then
                sHEnd -= 1
                sMEnd += 60
            End If
            Dim sH As Integer = sHEnd - sHStart
            Dim sM As Integer = sMEnd - sMStart
            Return sH * 60 + sM
        End Function

        ''' <summary>
        ''' Expects a decoded header of the form "Date: weekday, day month year time offset", so
        ''' tokens 2 to 5 give the local date and time and token 6 gives the offset. Only one pass
        ''' of double-space collapsing is done, and text from the first line feed on is cut off.
        ''' </summary>
        Private Shared Function GetDate(ByVal strdate As String) As Date
            strdate = Replace(strdate, "  ", " ")
            If InStr(strdate, vbLf) > 0 Then
                strdate = Left(strdate, InStr(strdate, vbLf))
            End If

            Dim dt As Date
            Dim t As Integer

            Dim arr As String()
            arr = Split(strdate, " ")
            dt = CDate(arr(2) & "-" & arr(3) & "-" & arr(4) & " " & arr(5))
            ' The offset is converted to minutes and subtracted from 540, which moves the time to
            ' a fixed +0900 offset. For example, -0530 gives -5*60 - 30 = -330, so t = 540 + 330 =
            ' 870, and +0900 gives t = 0.
            t = 540 - (CInt(arr(6)) \ 100) * 60 - CInt(arr(6)) Mod 100

            ' Only the date part is returned, so a shift that crosses midnight moves the work
            ' date.
            Return dt.AddMinutes(t).Date
        End Function

        Private Shared Function GetTime(ByVal strdate As String) As String
            strdate = Replace(strdate, "  ", " ")
            If InStr(strdate, vbLf) > 0 Then
                strdate = Left(strdate, InStr(strdate, vbLf))
            End If

            Dim s As String

            Dim arr As String()
            arr = Split(strdate, " ")
            s = arr(2) & "-" & arr(3) & "-" & arr(4) & " " & arr(5)
            s = Format(CDate(s).AddMinutes(540 - (CInt(arr(6)) \ 100) * 60 - CInt(arr(6)) Mod 100), "HH:mm")

            Return s
        End Function

        ''' <summary>
        ''' The range checks run one after another; each assigned value falls outside the later
        ''' ranges, so at most one branch applies. The result has no zero padding, e.g. "9:0", which
        ''' CDate still accepts.
        ''' </summary>
        Private Shared Function RoundTime(ByVal MailTime As String, ByVal rdTime As Byte) As String
            Dim H As Byte = CByte(Left(MailTime, 2))
            Dim M As Byte = CByte(Right(MailTime, 2))

            Select Case rdTime
                Case 15
                    If M >= 0 And M <= 7 Then
                        M = 0
                    End If
                    If M >= 8 And M <= 22 Then
                        M = 15
                    End If
                    If M >= 23 And M <= 37 Then
                        M = 30
                    End If
                    If M >= 38 And M <= 52 Then
                        M = 45
                    End If
                    ' Minutes from 53 to 59 round up to the next hour. This can yield hour 24,
                    ' which the caller handles.
                    If M >= 53 And M <= 59 Then
                        M = 0
                        H += 1
                    End If
                Case 30
                    If M >= 0 And M <= 15 Then
                        M = 0
                    End If
                    If M >= 16 And M <= 45 Then
                        M = 30
                    End If
                    If M >= 46 And M <= 59 Then
                        M = 0
                        H += 1
                    End If
            End Select
            Return H & ":" & M

        End Function

    End Class


    Public Class PopClient
        Inherits TcpClient

        Private baseStream As Stream
        Private host As String
        Private receiveBuffer As Byte()

        Public Sub New(ByVal host As String, ByVal port As Integer)
            MyBase.New(host, port)
            receiveBuffer = New Byte(1023) {}
            Me.host = host
            baseStream = GetStream()
        End Sub

        Public Sub UpgradeToSsl()
            ' ValidateRemoteCertificate rejects any certificate that has policy errors, so
            ' AuthenticateAsClient throws and the pass ends. After this, all Send and Receive
            ' calls go through the TLS stream.
            Dim secureStream As New SslStream(baseStream, False, AddressOf ValidateRemoteCertificate)
            secureStream.AuthenticateAsClient(host)
            baseStream = secureStream
        End Sub

        Private Shared Function ValidateRemoteCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal policyErrors As SslPolicyErrors) As Boolean
            If policyErrors = SslPolicyErrors.None Then
                Return True
            End If
            Console.Error.WriteLine(policyErrors)
            Return False
        End Function

        Public Sub Send(ByVal command As String)
            Dim buffer As Byte() = Encoding.ASCII.GetBytes(command)
            baseStream.Write(buffer, 0, buffer.Length)
            Console.Write("C:" & vbTab & command)
        End Sub

        ''' <summary>
        ''' Keeps reading until no more bytes are waiting and the text ends with CRLF, or with
        ''' CRLF.CRLF when a multi-line reply is expected. A reply that does not end that way blocks
        ''' in Read.
        ''' </summary>
        Public Function Receive(ByVal expectMultiline As Boolean) As String
            Dim response As New StringBuilder()
            While True
                Dim read As Integer = baseStream.Read(receiveBuffer, 0, receiveBuffer.Length)
                response.Append(Encoding.ASCII.GetString(receiveBuffer, 0, read))
                If 0 < Available Then
                    Continue While
                End If
                If expectMultiline Then
                    If 5 <= response.Length AndAlso response.ToString(response.Length - 5, 5) = vbCrLf + "." & vbCrLf Then
                        Exit While
                    End If
                Else
                    If 2 <= response.Length AndAlso response.ToString(response.Length - 2, 2) = vbCrLf Then
                        Exit While
                    End If
                End If
            End While

            Dim result As String = response.ToString()
            ' The server text is echoed with a tab after each line break. The last character is
            ' dropped because the final CRLF would otherwise leave a stray tab.
            Console.Write("S:" & vbTab & response.Replace(vbCrLf, vbCrLf & vbTab).ToString(0, response.Length - 1))
            Return result
        End Function
    End Class

End Class
