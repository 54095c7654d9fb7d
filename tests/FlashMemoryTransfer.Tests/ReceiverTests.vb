''' <summary>
''' R1, R2 and R3, then the rules the Receiver's jobs rest on: its wire protocol, spoken here by a
''' sender of the test's own, and safe extraction.
''' </summary>
Public Class ReceiverTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test gets its own Receiver
    ''' window, free port and empty destination folder, and Dispose releases them afterwards.
    ''' </summary>
    Private ReadOnly ui As New Ui()
    Private ReadOnly receiver As FlashMemoryReceiver.FrmMain = ui.Open(Of FlashMemoryReceiver.FrmMain)()
    Private ReadOnly port As Integer = Ui.FreePort()
    Private ReadOnly destination As String = ui.NewFolder("received")

    Public Sub New()
        ' The port is set before any test clicks Start, so the listener and the test's own client
        ' always agree on it.
        Ui.Find(Of NumericUpDown)(receiver, "nudPort").Value = port
    End Sub

    <Fact>
    Public Sub BrowseShowsChosenDestinationFolder()
        ui.Answers.Enqueue(destination)
        ui.Click(receiver, "btnBrowseDestination")

        Assert.Equal(destination, Ui.Find(Of TextBox)(receiver, "txtDestination").Text)
        Assert.Equal("Destination folder selected.", Ui.Shown(receiver, "lblStatus"))
    End Sub

    <Fact>
    Public Sub StartListensOnPort()
        ui.Click(receiver, "btnStartListening")

        Assert.Equal("Listening on port " & port, Ui.Shown(receiver, "lblStatus"))
        Assert.False(Ui.Find(Of Button)(receiver, "btnStartListening").Enabled)
        ' A second listener on the same port must fail with SocketException, which shows that the
        ' Receiver really holds the port and did not just change the label.
        Dim second As New TcpListener(IPAddress.Any, port)
        Assert.Throws(Of SocketException)(Sub() second.Start())
    End Sub

    <Fact>
    Public Sub StopClosesSocketAndEnablesStart()
        ui.Click(receiver, "btnStartListening")
        ui.Click(receiver, "btnStopListening")
        ui.WaitFor(Function() Ui.Shown(receiver, "lblStatus") = "Server stopped.")

        Assert.True(Ui.Find(Of Button)(receiver, "btnStartListening").Enabled)
        ' Starting and stopping a fresh listener here without an exception is the check itself: it
        ' proves Stop released the port.
        Dim listener As New TcpListener(IPAddress.Any, port)
        listener.Start()
        listener.Stop()
    End Sub

    <Fact>
    Public Sub StartOnTakenPortReportsAndClearsListener()
        ' The port is occupied before Start is clicked, so the Receiver's bind fails; freeing it
        ' straight after lets the second click show that the failed attempt left nothing behind
        ' that blocks a retry.
        Dim taken As New TcpListener(IPAddress.Any, port)
        taken.Start()
        ui.Click(receiver, "btnStartListening")
        taken.Stop()

        Assert.Equal("Server failed to start.", Ui.Shown(receiver, "lblStatus"))
        Assert.StartsWith("Unable to start server: ", ui.Messages.Single())
        ui.Click(receiver, "btnStartListening")
        Assert.Equal("Listening on port " & port, Ui.Shown(receiver, "lblStatus"))
    End Sub

    <Fact>
    Public Sub RefusesWrongTokenWritesNothingAndLogs()
        ' The error log lives under the local application data folder; deleting it first means
        ' File.Exists at the end proves this refusal wrote it.
        Dim log As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "FlashMemoryTransfer", "Logs", "ReceiverError.txt")
        File.Delete(log)
        Dim token As Byte() = SenderToken()
        ' Flipping the lowest bit of the first byte yields a token that differs from the right one
        ' in exactly one bit.
        token(0) = token(0) Xor CByte(1)

        ' The body and hash arguments are never sent, because Speak stops as soon as the reply is
        ' not AUTH_OK.
        Assert.Equal("AUTH_NO", Speak(token, "backup.zip", -1, {1, 2, 3}, Nothing))
        Assert.Contains("Authentication failed. The Sender is not authorized.", ui.Messages)
        Assert.Empty(Directory.GetFileSystemEntries(destination))
        Assert.True(File.Exists(log))
    End Sub

    ''' <summary>
    ''' A name of -1 sends the true UTF-8 length, 10 for "backup.zip"; the declared lengths 0 and
    ''' 256 lie about it and must be refused by length alone.
    ''' </summary>
    <Theory>
    <InlineData("../backup.zip", -1, "Invalid ZIP file name.")>
    <InlineData("backup.txt", -1, "Invalid ZIP file name.")>
    <InlineData("backup.zip", 0, "Invalid file name length.")>
    <InlineData("backup.zip", 256, "Invalid file name length.")>
    Public Sub RefusesNameThatIsNotPlainZip(name As String, nameLength As Integer, reason As String)
        ' AUTH_OK shows these refusals come after authentication, on the name alone.
        Assert.Equal("AUTH_OK", Speak(SenderToken(), name, nameLength, {1, 2, 3}, Nothing))
        Assert.Equal(reason, Ui.Shown(receiver, "lblTransferInfo"))
        Assert.Empty(Directory.GetFileSystemEntries(destination))
    End Sub

    <Fact>
    Public Sub DeletesBodyWhoseHashDoesNotMatch()
        ' Thirty-two bytes is the SHA-256 length, so the hash is well formed but is not the digest
        ' of {1, 2, 3}.
        Assert.Equal("AUTH_OK", Speak(SenderToken(), "backup.zip", -1, {1, 2, 3}, New Byte(31) {}))
        Assert.Equal("SHA-256 verification failed.", Ui.Shown(receiver, "lblTransferInfo"))
        Assert.Empty(Directory.GetFileSystemEntries(destination))
    End Sub

    <Fact>
    Public Sub RefusesAfterAuthenticationWithoutDestinationFolder()
        ' This subfolder is never created, and Speak keeps a non-empty destination, so the
        ' Receiver meets a missing folder.
        Ui.Find(Of TextBox)(receiver, "txtDestination").Text = Path.Combine(destination, "gone")

        Assert.Equal("AUTH_OK", Speak(SenderToken(), "backup.zip", -1, {1, 2, 3}, Nothing))
        Assert.Equal("Select a valid destination folder.", Ui.Shown(receiver, "lblTransferInfo"))
    End Sub

    <Theory>
    <InlineData("../evil.txt", False)>
    <InlineData("/evil.txt", False)>
    <InlineData("c:evil.txt", False)>
    <InlineData("Photos/link", True)>
    Public Sub ExtractionRefusesUnsafeEntryAndLeavesNothing(entryName As String, symbolicLink As Boolean)
        ' The harmless entry is written before the unsafe one, so an empty destination afterwards
        ' proves that extraction leaves nothing even when it fails part way through.
        Dim zipPath As String = Path.Combine(ui.NewFolder("zips"), "unsafe.zip")
        Using zip As ZipArchive = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            zip.CreateEntry("Photos/a.jpg").Open().Close()
            Dim entry As ZipArchiveEntry = zip.CreateEntry(entryName)
            ' The Unix file mode sits in the high 16 bits: &HA000 is a symbolic link.
            If symbolicLink Then entry.ExternalAttributes = &HA1FF << 16
            ' For the symbolic-link case this text is the link's target path.
            Using content As New StreamWriter(entry.Open())
                content.Write("/etc/passwd")
            End Using
        End Using

        ' CallPrivate calls the Receiver's private extraction method directly, without a network
        ' transfer.
        Assert.Throws(Of InvalidDataException)(Sub() Ui.CallPrivate(receiver, "ExtractZipSafely", zipPath, destination))
        Assert.Empty(Directory.GetFileSystemEntries(destination))
        ' "../evil.txt" would land in the destination's parent, so that folder is checked as well.
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(destination), "evil.txt")))
    End Sub

    <Fact>
    Public Sub ExtractionNeverMergesIntoExistingFolder()
        ' The destination already holds a "photos" folder with a file, the name a "photos.zip"
        ' archive would extract to.
        File.WriteAllText(Path.Combine(ui.NewFolder("received", "photos"), "old.txt"), "old")
        Dim zipPath As String = Path.Combine(ui.NewFolder("zips"), "photos.zip")
        Using zip As ZipArchive = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            zip.CreateEntry("new.txt").Open().Close()
        End Using

        Dim extracted As String = CStr(Ui.CallPrivate(receiver, "ExtractZipSafely", zipPath, destination))

        ' Extraction instead picks the archive's name followed by an 8-digit and a 6-digit stamp,
        ' e.g. photos_ plus date digits and time digits.
        Assert.Matches("photos_\d{8}_\d{6}$", extracted)
        Assert.True(File.Exists(Path.Combine(extracted, "new.txt")))
        ' The old folder still holds only old.txt, so nothing was merged into it.
        Assert.Equal({"old.txt"}, Directory.GetFiles(Path.Combine(destination, "photos")).Select(AddressOf Path.GetFileName))
    End Sub

    ''' <summary>
    ''' Speaks the Receiver's wire protocol with the Receiver started on the destination folder: the
    ''' token, then (once accepted) the name's length (its UTF-8 length when -1), the name, the size,
    ''' the body and its SHA-256 (the body's own when hash is Nothing). Pumps the window until the
    ''' Receiver has finished, and returns all the Receiver answered.
    ''' </summary>
    Private Function Speak(token As Byte(), name As String, nameLength As Integer, body As Byte(), hash As Byte()) As String
        ' The destination is filled only when empty, so a test that set a missing folder keeps it.
        If Ui.Shown(receiver, "txtDestination") = "" Then Ui.Find(Of TextBox)(receiver, "txtDestination").Text = destination
        ui.Click(receiver, "btnStartListening")
        ' The client runs on a worker thread because the Receiver's window must keep pumping
        ' messages on this thread while the conversation goes on.
        Dim conversation As Task(Of String) = Task.Run(
            Function()
                Using client As New TcpClient()
                    client.Connect(IPAddress.Loopback, port)
                    ' The validation callback returns True, so the client accepts whatever
                    ' certificate the Receiver presents.
                    Using tls As New SslStream(client.GetStream(), False, Function() True)
                        tls.AuthenticateAsClient("FlashMemoryTransferReceiver", Nothing, Authentication.SslProtocols.Tls12, False)
                        tls.Write(token)
                        Dim answer As New MemoryStream()
                        ' Both replies, "AUTH_OK" and "AUTH_NO", are 7 bytes; Read may return
                        ' fewer, so it loops, and a 0 means the Receiver closed early.
                        Dim reply(6) As Byte, read As Integer = 0
                        Do While read < 7
                            Dim count As Integer = tls.Read(reply, read, 7 - read)
                            If count = 0 Then Exit Do
                            read += count
                        Loop
                        answer.Write(reply, 0, read)
                        If Text.Encoding.UTF8.GetString(reply) <> "AUTH_OK" Then Return Text.Encoding.UTF8.GetString(answer.ToArray())
                        Try
                            Dim nameBytes As Byte() = Text.Encoding.UTF8.GetBytes(name)
                            Dim writer As New BinaryWriter(tls)
                            ' BinaryWriter writes a 4-byte little-endian length, then the raw name
                            ' bytes with no prefix, then the size as 8 bytes, then the body, then
                            ' the 32-byte hash.
                            writer.Write(If(nameLength = -1, nameBytes.Length, nameLength))
                            writer.Write(nameBytes)
                            writer.Write(CLng(body.Length))
                            writer.Write(body)
                            writer.Write(If(hash, Cryptography.SHA256.Create().ComputeHash(body)))
                            writer.Flush()
                            ' Everything the Receiver sends until it closes the connection is
                            ' appended to the answer.
                            tls.CopyTo(answer)
                        Catch ex As Exception When TypeOf ex.GetBaseException() Is IOException OrElse TypeOf ex.GetBaseException() Is SocketException
                            ' The Receiver closed the connection at a refusal, before all was written.
                        End Try
                        Return Text.Encoding.UTF8.GetString(answer.ToArray())
                    End Using
                End Using
            End Function)
        ' Every caller expects a refusal, so the wait ends only once the client has finished and
        ' the Receiver shows "Receive failed.".
        ui.WaitFor(Function() conversation.IsCompleted AndAlso Ui.Shown(receiver, "lblStatus") = "Receive failed.")
        Return conversation.Result
    End Function

    Private Shared Function SenderToken() As Byte()
        Dim hex As String = Environment.GetEnvironmentVariable("FLASHMEMORY_TRANSFER_TOKEN")
        ' The variable must hold at least 64 hex digits; each pair becomes one byte, e.g. "0a"
        ' becomes 10, giving a 32-byte token.
        Return Enumerable.Range(0, 32).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ui.Dispose()
    End Sub
End Class
