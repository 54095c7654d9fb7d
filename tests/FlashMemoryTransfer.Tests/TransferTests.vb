''' <summary>
''' R4, R5, S5 and S6: a Receiver window and a Sender window in one test, on 127.0.0.1. The test
''' certificate that tests/run-tests.sh put in the store is pinned in this test assembly's config.
''' </summary>
Public Class TransferTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test gets its own Ui, its
    ''' own folders, a fresh port and a fresh Receiver window, and Dispose tears them down
    ''' afterwards.
    ''' </summary>
    Private ReadOnly ui As New Ui()
    Private ReadOnly destination As String = ui.NewFolder("received")
    Private ReadOnly port As Integer = Ui.FreePort()
    Private ReadOnly receiver As FlashMemoryReceiver.FrmMain

    Public Sub New()
        ' The Receiver window is opened and given its port and destination here, before any test
        ' clicks Start Listening, so every test starts from a configured but idle Receiver.
        receiver = ui.Open(Of FlashMemoryReceiver.FrmMain)()
        Ui.Find(Of NumericUpDown)(receiver, "nudPort").Value = port
        Ui.Find(Of TextBox)(receiver, "txtDestination").Text = destination
    End Sub

    <Fact>
    Public Sub SendsZipThatReceiverVerifiesAndSavesWithoutOverwriting()
        Dim zipPath As String = MakeZip(ui.NewFolder("sent"), "backup.zip", 0)
        ' A file already holding the incoming ZIP's name checks that the Receiver saves under a
        ' new name rather than replacing it.
        File.WriteAllText(Path.Combine(destination, "backup.zip"), "an earlier file")
        ui.Click(receiver, "btnStartListening")

        Dim sender As FlashMemorySender.FrmMain = Send(zipPath, port)
        ' Both labels must show success. WaitFor keeps pumping the message loop, so the two
        ' windows' background work and the message boxes Ui answers carry on while the test waits.
        ui.WaitFor(Function() Ui.Shown(sender, "lblStatus") = "ZIP file sent successfully." AndAlso
                       Ui.Shown(receiver, "lblStatus") = "ZIP received and verified successfully.")

        Dim received As String = Ui.Find(Of TextBox)(receiver, "txtReceivedFile").Text
        ' The saved name is the original base name followed by groups of 8, 6 and 3 digits joined
        ' by underscores, so it cannot collide with the earlier backup.zip.
        Assert.Matches("backup_\d{8}_\d{6}_\d{3}\.zip$", received)
        Assert.Equal(Hash(zipPath), Hash(received))
        Assert.Equal("an earlier file", File.ReadAllText(Path.Combine(destination, "backup.zip")))
        Assert.Equal(100, Ui.Find(Of ProgressBar)(receiver, "progressTransfer").Value)
        Assert.Equal(100, Ui.Find(Of ProgressBar)(sender, "progressTransfer").Value)
        ' Ui records the text of every message box it presses, so this message must contain a line
        ' break followed by the full saved path.
        Assert.Contains("ZIP file received and verified successfully!" & Environment.NewLine & received, ui.Messages)
        Assert.Contains("ZIP file sent successfully!", ui.Messages)
    End Sub

    <Fact>
    Public Sub ExtractsReceivedZipIntoFolderNamedAfterIt()
        Dim zipPath As String = MakeZip(ui.NewFolder("sent"), "photos.zip", 0)
        Ui.Find(Of CheckBox)(receiver, "chkAutoExtract").Checked = True
        ui.Click(receiver, "btnStartListening")
        ' Another folder is chosen while the ZIP is arriving; it is extracted beside where it was saved.
        AddHandler Ui.Find(Of Label)(receiver, "lblStatus").TextChanged,
            Sub()
                ' This runs on every status change. It swaps the destination only while the status
                ' reads "Receiving ZIP file...", and the assertions below still expect the folder
                ' set in the constructor.
                If Ui.Shown(receiver, "lblStatus") = "Receiving ZIP file..." Then Ui.Find(Of TextBox)(receiver, "txtDestination").Text = ui.NewFolder("later")
            End Sub

        Send(zipPath, port)
        ui.WaitFor(Function() Ui.Shown(receiver, "lblStatus") = "ZIP received and extracted successfully.")

        ' The folder is named after the ZIP without its extension, so photos.zip is extracted into
        ' photos.
        Dim extracted As String = Path.Combine(destination, "photos")
        Assert.Equal("Extracted to: " & extracted, Ui.Find(Of Label)(receiver, "lblTransferInfo").Text)
        ' MakeZip writes each entry's own path as its content, so reading the extracted file gives
        ' back "Photos/Trip/a.jpg".
        Assert.Equal("Photos/Trip/a.jpg", File.ReadAllText(Path.Combine(extracted, "Photos", "Trip", "a.jpg")))
        Assert.True(File.Exists(Path.Combine(destination, "photos.zip")))
    End Sub

    <Fact>
    Public Sub CancelStopsSendAndReturnsToIdle()
        ' 16 × 1024 × 1024 = 16,777,216 stored zero bytes make the transfer take more than one
        ' block, which leaves time to cancel it.
        Dim zipPath As String = MakeZip(ui.NewFolder("sent"), "large.zip", 16 * 1024 * 1024)
        ui.Click(receiver, "btnStartListening")

        Dim sender As FlashMemorySender.FrmMain = Prepare(zipPath, port)
        ' Clicked as soon as the first block is sent, as a person watching the status would.
        AddHandler Ui.Find(Of Label)(sender, "lblStatus").TextChanged,
            Sub()
                ' The Enabled check keeps later "Sending:" updates from clicking Cancel again once
                ' it has been pressed.
                If Ui.Shown(sender, "lblStatus").StartsWith("Sending:") AndAlso Ui.Find(Of Button)(sender, "btnCancelSend").Enabled Then ui.Click(sender, "btnCancelSend")
            End Sub
        ui.Click(sender, "btnSend")
        ui.WaitFor(Function() Ui.Shown(sender, "lblStatus") = "Transfer cancelled." AndAlso Ui.Shown(receiver, "lblStatus") = "Receive failed.")

        Assert.Equal(0, Ui.Find(Of ProgressBar)(sender, "progressTransfer").Value)
        Assert.True(Ui.Find(Of Button)(sender, "btnSend").Enabled)
        Assert.False(Ui.Find(Of Button)(sender, "btnCancelSend").Enabled)
        Assert.Contains("The ZIP transfer was cancelled.", ui.Messages)
        ' After a cancelled transfer, not even a partial file may remain in the destination.
        Assert.Empty(Directory.GetFiles(destination))
    End Sub

    <Fact>
    Public Sub RefusesReceiverWhoseCertificateIsNotPinned()
        ' The certificate is loaded from the file named by IMPOSTOR_CERTIFICATE with the password
        ' "test". It is not the pinned certificate, so the Sender must refuse the connection
        ' during TLS.
        Dim impostor As New X509Certificate2(Environment.GetEnvironmentVariable("IMPOSTOR_CERTIFICATE"), "test")
        Dim sender As FlashMemorySender.FrmMain = Send(MakeZip(ui.NewFolder("sent"), "backup.zip", 0), FakeReceiver(impostor))

        ui.WaitFor(Function() Ui.Shown(sender, "lblStatus") = "Transfer failed.")
        Assert.Contains(ui.Messages, Function(message) message.StartsWith("Unable to send ZIP file:"))
    End Sub

    <Fact>
    Public Sub StopsWhenReceiverRefusesToken()
        ' Here the real Receiver certificate is used, so TLS succeeds and the refusal can only
        ' come from the "AUTH_NO" answer.
        Dim sender As FlashMemorySender.FrmMain = Send(MakeZip(ui.NewFolder("sent"), "backup.zip", 0), FakeReceiver(ReceiverCertificate()))

        ' Send becoming enabled again is the signal that the Sender has finished its attempt.
        ui.WaitFor(Function() Ui.Find(Of Button)(sender, "btnSend").Enabled)
        Assert.Contains(ui.Messages, Function(message) message.Contains("Receiver rejected Sender authentication."))
        Assert.NotEqual(100, Ui.Find(Of ProgressBar)(sender, "progressTransfer").Value)
    End Sub

    ''' <summary>
    ''' Listens for one sender on a free port, shows it the certificate, takes its token and
    ''' answers "AUTH_NO", as the Receiver does to a wrong token. Returns the port.
    ''' </summary>
    Private Shared Function FakeReceiver(certificate As X509Certificate2) As Integer
        ' Port 0 lets the system choose a free port, which is read back after Start and returned
        ' to the caller.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Task.Run(
            Sub()
                Try
                    Using client As TcpClient = listener.AcceptTcpClient(), tls As New SslStream(client.GetStream())
                        ' The fake Receiver offers TLS 1.2 only, asks for no client certificate
                        ' and does no revocation check.
                        tls.AuthenticateAsServer(certificate, False, Authentication.SslProtocols.Tls12, False)
                        Dim token(31) As Byte, read As Integer = 0
                        ' Read may return fewer bytes than requested, so the loop keeps reading
                        ' until all 32 token bytes have arrived.
                        Do While read < 32
                            read += tls.Read(token, read, 32 - read)
                        Loop
                        tls.Write(Text.Encoding.UTF8.GetBytes("AUTH_NO"))
                    End Using
                Catch ex As IOException
                Catch ex As Authentication.AuthenticationException
                Finally
                    ' Only one connection is served. IO and authentication failures from a Sender
                    ' that drops the connection are ignored, and the listener is stopped whatever
                    ' happens.
                    listener.Stop()
                End Try
            End Sub)
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    ''' <summary>Opens a Sender, chooses the ZIP through Browse ZIP and fills in the address.</summary>
    Private Function Prepare(zipPath As String, toPort As Integer) As FlashMemorySender.FrmMain
        Dim sender As FlashMemorySender.FrmMain = ui.Open(Of FlashMemorySender.FrmMain)()
        ' The path is queued before the click because the file dialog is modal, and Ui's timer
        ' answers it from the queue.
        ui.Answers.Enqueue(zipPath)
        ui.Click(sender, "btnBrowseZip")
        ' This status confirms that the queued path was taken and the dialog was closed.
        Assert.Equal("Existing ZIP file selected.", Ui.Shown(sender, "lblStatus"))
        Ui.Find(Of TextBox)(sender, "txtIPAddress").Text = "127.0.0.1"
        Ui.Find(Of NumericUpDown)(sender, "nudPort").Value = toPort
        Return sender
    End Function

    Private Function Send(zipPath As String, toPort As Integer) As FlashMemorySender.FrmMain
        Dim sender As FlashMemorySender.FrmMain = Prepare(zipPath, toPort)
        ui.Click(sender, "btnSend")
        Return sender
    End Function

    ''' <summary>A ZIP holding Photos/Trip/a.jpg, stored uncompressed and followed by padding zero bytes.</summary>
    Private Shared Function MakeZip(folder As String, name As String, padding As Integer) As String
        Dim zipPath As String = Path.Combine(folder, name)
        ' Entries are stored without compression, so the padding keeps the ZIP file as large as
        ' requested.
        Using zip As ZipArchive = ZipFile.Open(zipPath, ZipArchiveMode.Create), entry As Stream = zip.CreateEntry("Photos/Trip/a.jpg", CompressionLevel.NoCompression).Open()
            Dim content As Byte() = Text.Encoding.UTF8.GetBytes("Photos/Trip/a.jpg")
            entry.Write(content, 0, content.Length)
            ' New Byte(padding - 1) {} is an array of exactly padding zero bytes.
            If padding > 0 Then entry.Write(New Byte(padding - 1) {}, 0, padding)
        End Using
        Return zipPath
    End Function

    Private Shared Function Hash(filePath As String) As String
        Return Convert.ToBase64String(SHA256.Create().ComputeHash(File.ReadAllBytes(filePath)))
    End Function

    Private Shared Function ReceiverCertificate() As X509Certificate2
        Using store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadOnly)
            ' The server side of TLS needs the private key, so only a matching certificate that
            ' has one is taken. First throws if the store holds none.
            Return store.Certificates.Find(X509FindType.FindBySubjectName, "FlashMemoryTransferReceiver", False).Cast(Of X509Certificate2)().First(Function(c) c.HasPrivateKey)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ui.Dispose stops any Receiver that is still listening, closes every window and deletes
        ' the test folders.
        ui.Dispose()
    End Sub
End Class
