' emailCrystalReport against a real SMTP server: Debian's aiosmtpd, started on a free port of
' 127.0.0.1, whose debugging handler prints each message it receives.
Public Class SmtpServer
    Implements IDisposable
    Public ReadOnly Port As Integer
    Private ReadOnly server As Process
    Private ReadOnly received As New Concurrent.BlockingCollection(Of String)
    Private ReadOnly current As New Text.StringBuilder

    Public Sub New()
        ' Binding to port 0 lets the system pick a free port; the listener is stopped at once so
        ' the SMTP process can bind that same number.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        ' -u turns off Python's output buffering, so each line the handler prints reaches the
        ' redirected output, and the handler below, as soon as it is written.
        server = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-u -m aiosmtpd -n -l 127.0.0.1:" & Port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Data is Nothing once the stream closes. Lines build up in current until the END MESSAGE
        ' line, and then the whole message is queued for NextMessage.
        AddHandler server.OutputDataReceived, Sub(sender, e)
                                                  If e.Data Is Nothing Then Return
                                                  current.AppendLine(e.Data)
                                                  If e.Data.Contains("END MESSAGE") Then
                                                      received.Add(current.ToString())
                                                      current.Clear()
                                                  End If
                                              End Sub
        server.BeginOutputReadLine()
        ' Polls up to 100 times, 100 ms apart, until a connection succeeds, so no test sends
        ' before the server listens; if it never does, the loop just ends.
        For attempt As Integer = 1 To 100
            Try
                Using client As New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Function NextMessage() As String
        Dim message As String = Nothing
        ' TryTake waits at most 10000 ms, so a message that never arrives fails the test instead
        ' of hanging it.
        Assert.True(received.TryTake(message, 10000), "no message arrived")
        Return message
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class

''' <summary>
''' xUnit creates one SmtpServer for all tests of this class and disposes it afterwards; each test
''' takes the next queued message, so each send must yield exactly one.
''' </summary>
Public Class EmailTests
    Implements IClassFixture(Of SmtpServer)
    Private ReadOnly smtp As SmtpServer

    Public Sub New(ByVal smtp As SmtpServer)
        Me.smtp = smtp
    End Sub

    Private Function Send(ByVal format As String) As Object
        Dim folder As String = NewFolder()
        Dim solution As New Solution(folder, "EmailReport[Orders]=" & WriteReport(folder) & "?dbuser=newuser&recip=to@example.com&subj=Monthly orders&CC=cc@example.com&BCC=bcc@example.com&msg=Figures attached&export=" & format &
                                     "&smtpserver=127.0.0.1&smtpport=" & smtp.Port & "&fromaddress=from@example.com&attachmentfilename=orders.csv&param[Region]=North&")
        Return crystalReportsFunctions.emailCrystalReport(solution.Report(), solution.Actions, 0)
    End Function

    <Fact>
    Public Sub EmailCrystalReportSendsTheExportAsAttachment()
        Assert.True(Send("Separated Values (CSV)"))
        Dim message As String = smtp.NextMessage()
        Assert.Contains("Subject: Monthly orders", message)
        Assert.Contains("To: to@example.com", message)
        Assert.Contains("Cc: cc@example.com", message)
        Assert.Contains("Figures attached", message)
        ' Finds the attachment's part by its filename header, skips to the blank line ending the
        ' part headers, then takes the base64 lines up to the next blank line or boundary.
        Dim attachment As IEnumerable(Of String) = message.Split({vbCrLf, vbLf}, StringSplitOptions.None).SkipWhile(Function(line) Not line.Contains("filename=orders.csv")).SkipWhile(Function(line) line <> "").Skip(1).TakeWhile(Function(line) line <> "" AndAlso Not line.StartsWith("--"))
        Dim content As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(String.Concat(attachment)))
        ' Cells are comma-joined; the table line holds server, database and user but no password,
        ' since the export content leaves the password out.
        Assert.Contains("table,Orders,dbhost,sales,newuser", content)
        Assert.Contains("parameter,Region,North", content)
    End Sub

    <Fact>
    Public Sub InlineHtmlIsRefusedInTheBodyInTheFreeEdition()
        Assert.True(Send("Inline HTML 4.0 (Pro Version Only)"))
        Dim message As String = smtp.NextMessage()
        Assert.Contains("Inline HTML output is only supported", message)
        Assert.DoesNotContain("filename=", message)
    End Sub
End Class
