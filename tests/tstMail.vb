Option Explicit On

''' <summary>The error mail, against the real SMTP server aiosmtpd on a free loopback port.</summary>
Public Class tstMail

    <Fact>
    Public Sub OneMailToEveryAddressOnlyWhenAllSettingsAreThere()
        Dim r As New clsTestRun()
        r.pWrite("A/diff.txt", "1" & vbLf)
        r.pWrite("B/diff.txt", "2" & vbLf)
        r.pWrite("A/missing.txt", "1" & vbLf)
        Dim lsn As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        lsn.Start()
        ' Port 0 lets the system pick a free port. The listener is stopped so that the SMTP server
        ' can bind to that port.
        Dim intPort As Integer = CType(lsn.LocalEndpoint, Net.IPEndPoint).Port
        lsn.Stop()
        Dim strMailDir As String = Path.Combine(r.strWork, "mail")
        ' The Mailbox handler stores each received message as a file under mail/new.
        Using prc As Process = Process.Start("/usr/bin/python3", {"-m", "aiosmtpd", "-n", "-l", "127.0.0.1:" & intPort, "-c", "aiosmtpd.handlers.Mailbox", strMailDir})
            Try
                ' Tries to connect up to 100 times, 100 ms apart (about 10 s). If the server never
                ' accepts, the loop just ends.
                For ix As Integer = 1 To 100
                    Try
                        Using tcp As New Net.Sockets.TcpClient("127.0.0.1", intPort)
                        End Using
                        Exit For
                    Catch ex As Net.Sockets.SocketException
                        Threading.Thread.Sleep(100)
                    End Try
                Next

                r.pIni("SMTP_SERVER:", "SMTP_USER:me", "SMTP_PASSWORD:cGFzcw==", "ENCRYPT:1", "SMTP_PORT:" & intPort, "MAIL_FROM:from@example.com", "MAIL_TO:a@example.com,b@example.com")
                r.pRun("A", "B")
                ' An empty SMTP_SERVER stops the mail even when every other setting is given.
                Assert.Contains("SMTP.サーバーアドレスが未設定です.", r.pLog())
                Assert.Empty(Directory.GetFiles(Path.Combine(strMailDir, "new")))

                r.pIni("SMTP_SERVER:127.0.0.1", "SMTP_USER:me", "SMTP_PASSWORD:cGFzcw==", "ENCRYPT:1", "SMTP_PORT:" & intPort, "MAIL_FROM:from@example.com", "MAIL_TO:a@example.com,b@example.com")
                r.pRun("A", "B")
                Assert.Contains("エラーメールを送信しました.", r.pLog())
                Dim strMail As String = File.ReadAllText(Directory.GetFiles(Path.Combine(strMailDir, "new")).Single())
                ' aiosmtpd adds X-RcptTo with the envelope recipients, so one message went to both
                ' addresses.
                Assert.Contains("X-RcptTo: a@example.com, b@example.com", strMail)
                ' The body after the first blank line is Base64 of UTF-8 text. FromBase64String
                ' skips the leading line feeds.
                Dim strBody As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(strMail.Substring(strMail.IndexOf(vbLf & vbLf))))
                ' Two errors: diff.txt differs, and missing.txt is absent under B.
                Assert.Contains("エラー件数 = 2 件", strBody)
                Assert.Contains("確認先にファイルが存在しません.[ B/missing.txt ]", strBody)
                Assert.Matches("A/diff\.txt ⇒ /diff\.txt\s+: \*\*\*\*\* A/diff\.txt", strBody)
            Finally
                ' The Finally block stops the server even when an assertion fails.
                prc.Kill()
            End Try
        End Using
    End Sub

End Class
