' Each test runs the built LanreRo.exe under mono as a user does: a fresh folder holding a copy of the
' exe and the .cmpmx files the test writes, against an SmtpServer on 127.0.0.1 that requires the user
' name and password of the test's files. Jobs are those of shared/jobs.md.
Public Class LanreRoTests
    Implements IDisposable

    Const USERNAME As String = "lanre-user"
    Const PASSWORD As String = "lanre-secret"

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, named with a fresh GUID in "N"
    ''' form, so tests never share files. Dispose deletes it afterwards.
    ''' </summary>
    ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "lanrero-" & Guid.NewGuid().ToString("N"))
    ReadOnly history As String = Path.Combine(folder, "LanreRo-HISTORY")
    ''' <summary>
    ''' The port is chosen once per instance, before the constructor body runs, and the server below
    ''' binds to it on the loopback address.
    ''' </summary>
    ReadOnly port As Integer = FreePort()
    ReadOnly server As SmtpServer.SmtpServer
    ReadOnly received As New Mailbox()

    ''' <summary>
    ''' Field initializers have already run here, so folder and port are set. The program writes its
    ''' log and HISTORY folder next to the copied exe, which keeps every run inside this folder.
    ''' </summary>
    Sub New()
        Directory.CreateDirectory(folder)
        File.Copy(Path.Combine(AppContext.BaseDirectory, "LanreRo.exe"), Path.Combine(folder, "LanreRo.exe"))
        Dim options = New SmtpServerOptionsBuilder().ServerName("localhost").Endpoint(
            Sub(e) e.Endpoint(New Net.IPEndPoint(Net.IPAddress.Loopback, port)).AuthenticationRequired(True).AllowUnsecureAuthentication(True)).Build()
        Dim services As New SmtpServer.ComponentModel.ServiceProvider()
        services.Add(received)
        ' A login succeeds only when both values equal the constants exactly. Any other pair is
        ' refused.
        services.Add(New DelegatingUserAuthenticator(Function(user As String, pass As String) user = USERNAME AndAlso pass = PASSWORD))
        server = New SmtpServer.SmtpServer(options, services)
        ' The returned task is not awaited, so the server keeps listening in the background while
        ' Run starts the program.
        server.StartAsync(CancellationToken.None)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Shutdown()
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the system pick an unused port. Reading it back and stopping the
    ''' listener frees it for the caller. Job6 calls this again to get a port nothing listens on.
    ''' </summary>
    Shared Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' smtpPort is text so that a test can pass a non-number; Integer ports are converted on the
    ''' call. With one recipient the result has 11 LF-terminated lines: a NOTIFY line, seven header
    ''' tags, and a body whose middle line is blank. The same arguments always give the same text,
    ''' which lets Job5 compare a history copy with a fresh call.
    ''' </summary>
    Function Complete(smtpPort As String, smtpPassword As String, ParamArray recipients() As String) As String
        Dim lines As New List(Of String)
        For Each recipient In recipients
            lines.Add("##NOTIFY: " & recipient)
        Next
        lines.AddRange({"##FROM: sender@example.com", "##SMTPSERVER: 127.0.0.1", "##SMTPPORT: " & smtpPort,
                        "##SMTPUSERNAME: " & USERNAME, "##SMTPPASSWORD: " & smtpPassword, "##Subject: Hello There",
                        "##COMPANYNAME: Acme", "Line one", "", "Line three"})
        Return String.Join(vbLf, lines) & vbLf
    End Function

    Sub Write(name As String, text As String)
        File.WriteAllText(Path.Combine(folder, name), text)
    End Sub

    ''' <summary>
    ''' The parts are combined below folder, so Exists("LanreRo-HISTORY", "a.cmpmx") looks inside
    ''' the history folder.
    ''' </summary>
    Function Exists(ParamArray parts() As String) As Boolean
        Return File.Exists(Path.Combine(folder, Path.Combine(parts)))
    End Function

    ' Starts the program as jobs.md says and returns its log.
    Function Run() As String
        ' UseShellExecute must be False for Environment to be set. The working directory decides
        ' where the program finds its files and writes its log.
        Dim start As New ProcessStartInfo("mono", "LanreRo.exe") With {.WorkingDirectory = folder, .UseShellExecute = False}
        start.Environment("MONO_IOMAP") = "all"
        Using program = Process.Start(start)
            ' A run longer than 60000 ms (60 s) is killed and the test fails, so a hung program
            ' cannot stall the suite. The log is read only after the process has ended.
            If Not program.WaitForExit(60000) Then
                program.Kill()
                Assert.Fail("LanreRo did not end within 60 s")
            End If
        End Using
        Return File.ReadAllText(Path.Combine(folder, "cmpLanreRo.log"))
    End Function

    <Fact>
    Sub Job1_FirstRunCreatesHistoryFolder()
        ' The folder starts with no .cmpmx files, so this checks that HISTORY is created even when
        ' there is nothing to send.
        Dim log = Run()
        Assert.True(Directory.Exists(history))
        Assert.Contains("-- HISTORY folder created in application folder", log)
    End Sub

    <Fact>
    Sub Job2And3_SendsToEachGoodRecipientSkipsTheBadOneAndFilesTheMessage()
        ' The first subject is overridden by the later one, whose tag differs in case; unknown tags
        ' are dropped and blank lines stay in the body.
        Write("a.cmpmx", "##subject: Old" & vbLf & "##PRIORITY: high" & vbLf &
              Complete(port, PASSWORD, "alice@example.com", "not an address", "bob@example.org"))
        Dim log = Run()
        ' Two of the three NOTIFY addresses are valid, so exactly two mails must arrive.
        Assert.Equal(2, received.Count)
        For Each recipient In {"alice@example.com", "bob@example.org"}
            Dim mail = Assert.Single(received, Function(m) m.Contains("To: " & recipient))
            ' Mailbox puts the authenticated user in front of each mail, so this proves the login
            ' used the file's SMTPUSERNAME.
            Assert.StartsWith("user: " & USERNAME & vbCrLf, mail)
            Assert.Contains("Subject: Hello There" & vbCrLf, mail)
            ' The blank body line must survive as an empty line between CRLF line endings.
            Assert.Contains("Line one" & vbCrLf & vbCrLf & "Line three", mail)
            Assert.DoesNotContain("PRIORITY", mail)
        Next
        Assert.Contains("-- Recipent address failed validation and was skipped for not an address", log)
        Assert.Contains("== Recipients: 2", log)
        Assert.Contains("== Bad Addresses: 1", log)
        Assert.False(Exists("a.cmpmx"))
        Assert.True(Exists("LanreRo-HISTORY", "a.cmpmx"))
    End Sub

    <Fact>
    Sub Job4_InvalidFileIsFiledAsInvalidAndOneWithoutNotifyStays()
        ' c has a password of only spaces, d has no NOTIFY line, and e is empty. Only c is
        ' expected to be filed as invalid.
        Write("c.cmpmx", Complete(port, "   ", "carol@example.com"))
        Write("d.cmpmx", "##SUBJECT: no one to tell" & vbLf & "body" & vbLf)
        Write("e.cmpmx", "")
        Dim log = Run()
        Assert.Empty(received)
        Assert.True(Exists("LanreRo-HISTORY", "INVALID-c.cmpmx"))
        Assert.False(Exists("c.cmpmx"))
        Assert.True(Exists("d.cmpmx"))
        Assert.True(Exists("e.cmpmx"))
        Assert.DoesNotContain("== Messages Found", log)
        Assert.DoesNotContain("FATAL", log)
    End Sub

    <Fact>
    Sub Job5_SentFileReplacesTheOneOfTheSameNameInHistory()
        Directory.CreateDirectory(history)
        File.WriteAllText(Path.Combine(history, "a.cmpmx"), "old")
        Write("a.cmpmx", Complete(port, PASSWORD, "alice@example.com"))
        Write("b.cmpmx", Complete(port, PASSWORD, "bob@example.org"))
        Dim log = Run()
        ' The old "old" copy must be overwritten by the sent file's exact text.
        Assert.Equal(Complete(port, PASSWORD, "alice@example.com"), File.ReadAllText(Path.Combine(history, "a.cmpmx")))
        Assert.True(Exists("LanreRo-HISTORY", "b.cmpmx"))
        ' Unlike the other summary lines, this one has no space after the colon.
        Assert.Contains("== Messages Found:2", log)
    End Sub

    <Fact>
    Sub Job5_InvalidFileReplacesTheOldInvalidOneAndLeavesTheSentOne()
        Directory.CreateDirectory(history)
        File.WriteAllText(Path.Combine(history, "INVALID-b.cmpmx"), "old invalid")
        File.WriteAllText(Path.Combine(history, "b.cmpmx"), "sent")
        ' A file with NOTIFY but none of the server tags is expected to be filed as invalid.
        Write("b.cmpmx", "##NOTIFY: bob@example.org" & vbLf & "##SUBJECT: s" & vbLf)
        Run()
        Assert.Equal("##NOTIFY: bob@example.org" & vbLf & "##SUBJECT: s" & vbLf, File.ReadAllText(Path.Combine(history, "INVALID-b.cmpmx")))
        Assert.Equal("sent", File.ReadAllText(Path.Combine(history, "b.cmpmx")))
        Assert.False(Exists("b.cmpmx"))
    End Sub

    <Fact>
    Sub Job6_SendFailuresAreLoggedCountedAndTheFilesStillMoved()
        ' Nothing listens on the first port, the second is not a number, the third file's password
        ' is refused.
        Write("closed.cmpmx", Complete(FreePort(), PASSWORD, "alice@example.com"))
        Write("text.cmpmx", Complete("twenty-five", PASSWORD, "alice@example.com"))
        Write("refused.cmpmx", Complete(port, "wrong", "alice@example.com"))
        Dim log = Run()
        Assert.Empty(received)
        ' Splitting on a string gives one more piece than there are occurrences, so three errors
        ' give four pieces.
        Assert.Equal(3, log.Split("ERROR IN SUB [EmailThis]").Length - 1)
        ' All three recipients are counted even though every send failed.
        Assert.Contains("== Recipients: 3", log)
        For Each name In {"closed.cmpmx", "text.cmpmx", "refused.cmpmx"}
            Assert.True(Exists("LanreRo-HISTORY", name))
        Next
    End Sub

    <Fact>
    Sub Job7_ByteOrderMarkDoesNotHideTheFirstTag()
        ' The byte order mark comes before the ASCII text, so the first line does not begin with
        ' the NOTIFY tag itself.
        File.WriteAllBytes(Path.Combine(folder, "g.cmpmx"),
            New Byte() {&HEF, &HBB, &HBF}.Concat(Text.Encoding.ASCII.GetBytes(Complete(port, PASSWORD, "frank@example.com"))).ToArray())
        Run()
        Dim mail = Assert.Single(received)
        Assert.Contains("To: frank@example.com", mail)
        Assert.DoesNotContain("##NOTIFY", mail)
        Assert.True(Exists("LanreRo-HISTORY", "g.cmpmx"))
    End Sub

    <Fact>
    Sub Job8_LogKeepsTheCredentialsOutAndClosesWithTheSummary()
        Write("a.cmpmx", Complete(port, PASSWORD, "alice@example.com"))
        Dim log = Run()
        Assert.Contains("-- File name extracted: [a.cmpmx]", log)
        Assert.Contains("-- MSG SMTP UN/PW: [ see source cmpmx file ]", log)
        Assert.DoesNotContain(USERNAME, log)
        Assert.DoesNotContain(PASSWORD, log)
        ' Trims the trailing newline, splits on LF, and reverses twice to keep the last four lines
        ' in order. Each line is then cut after its " :: " prefix, and TrimEnd drops any CR.
        Dim last = log.TrimEnd().Split(vbLf).Reverse().Take(4).Reverse().Select(Function(l) l.Substring(l.IndexOf(" :: ") + 4).TrimEnd())
        Assert.Equal({"== Messages Found:1", "== Recipients: 1", "== Bad Addresses: 0", New String("="c, 50)}, last)
    End Sub

    <Fact>
    Sub Job9_LogOverFiveMebibytesIsMovedToHistory()
        Directory.CreateDirectory(history)
        ' 5242881 is 5 × 1024 × 1024 + 1, one byte over five mebibytes.
        File.WriteAllText(Path.Combine(folder, "cmpLanreRo.log"), New String("x"c, 5242881))
        Write("d.cmpmx", "##SUBJECT: no one to tell" & vbLf)
        Dim log = Run()
        ' d.cmpmx has no NOTIFY, so it stays in place, and the moved log must be the only file in
        ' history.
        Dim moved = Assert.Single(Directory.GetFiles(history))
        Assert.Matches("^cmpLanreRo-Log-[0-9]+\.txt$", Path.GetFileName(moved))
        Assert.Equal(5242881, New FileInfo(moved).Length)
        ' The log after the move starts fresh, so its first entry is the program's own.
        Assert.StartsWith("-- File: ", log.Substring(log.IndexOf(" :: ") + 4))

        ' With the HISTORY folder gone, it is created before the log is moved into it.
        Directory.Delete(history, True)
        File.WriteAllText(Path.Combine(folder, "cmpLanreRo.log"), New String("x"c, 5242881))
        Run()
        Assert.Single(Directory.GetFiles(history, "cmpLanreRo-Log-*.txt"))
    End Sub

    <Fact>
    Sub Job10_UnreadableFileIsFatalAndStays()
        ' A link whose target is gone is listed but can't be opened.
        File.CreateSymbolicLink(Path.Combine(folder, "e.cmpmx"), "gone.txt")
        Dim log = Run()
        ' \d+ requires an error number and \S a non-blank description.
        Assert.Matches("!! !! Err #\d+ --Desc: \S", log)
        Assert.Contains("!! !! This error is fatal.. This application will now terminate!", log)
        Assert.True(Exists("e.cmpmx"))
    End Sub

End Class

' Each mail the server accepts, as "user: <authenticated user>" and the raw message.
Public Class Mailbox
    Inherits List(Of String)
    Implements IMessageStore

    ''' <summary>
    ''' Sessions may save at the same time, and List(Of String) is not thread-safe, so every Add
    ''' runs under the lock.
    ''' </summary>
    Public Function SaveAsync(context As ISessionContext, transaction As IMessageTransaction, buffer As ReadOnlySequence(Of Byte), cancellationToken As CancellationToken) As Task(Of SmtpResponse) Implements IMessageStore.SaveAsync
        SyncLock Me
            ' ToArray copies the possibly segmented sequence into one array before UTF-8 decoding.
            Add("user: " & context.Authentication.User & vbCrLf & Text.Encoding.UTF8.GetString(buffer.ToArray()))
        End SyncLock
        ' Replying Ok makes the program see each delivery as a success.
        Return Task.FromResult(SmtpResponse.Ok)
    End Function
End Class
