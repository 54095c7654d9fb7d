Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

''' <summary>
''' Every handler and the receive pipeline run on the UI thread. The listener task is started from a
''' click handler, and its awaits resume on the form's synchronization context, so the receive code
''' updates labels and the progress bar directly. Only ZIP extraction is moved to a worker thread.
''' Start creates the listener, the token source and the listener task. Stop cancels and tears them
''' down, then resets all four fields to Nothing.
''' </summary>
Public Class FrmMain

    ''' <summary>
    ''' A non-Nothing value is what marks the server as running. btnStartListening_Click checks it
    ''' to refuse a second start, and btnStopListening_Click clears it.
    ''' </summary>
    Private tcpListener As TcpListener
    ''' <summary>
    ''' One token source per listening session. Its token is passed through the accept loop, the
    ''' receive, every read and the extraction, so cancelling it stops work at the next check or
    ''' awaited read.
    ''' </summary>
    Private listenerCancellation As CancellationTokenSource
    ''' <summary>
    ''' Kept so Stop can await the accept loop to its end before resetting state and re-enabling
    ''' Start.
    ''' </summary>
    Private listenerTask As Task
    ''' <summary>
    ''' Set by the accept loop while a transfer is in progress, so Stop can close the socket and
    ''' break a pending read or TLS handshake that takes no token.
    ''' </summary>
    Private activeClient As TcpClient

    ''' <summary>
    ''' Only an existing folder is written to txtDestination. The receive code re-checks that folder
    ''' when each transfer begins, because it may have been deleted in the meantime.
    ''' </summary>
    Private Sub btnBrowseDestination_Click(sender As Object, e As EventArgs) Handles btnBrowseDestination.Click
        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Select Destination Folder"
            dialog.ShowNewFolderButton = True

            If dialog.ShowDialog() = DialogResult.OK Then
                Try
                    If IO.Directory.Exists(dialog.SelectedPath) Then
                        txtDestination.Text = dialog.SelectedPath
                        lblStatus.Text = "Destination folder selected."
                    Else
                        MessageBox.Show(
                            "Selected folder does not exist.",
                            "Invalid Folder",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning
                        )
                    End If
                Catch ex As Exception
                    MessageBox.Show(
                        "Unable to select folder: " & ex.Message,
                        "Error",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error
                    )
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The listener task is started without being awaited, so this handler returns at once and the
    ''' UI stays responsive. The task is stored so Stop can await it.
    ''' </summary>
    Private Sub btnStartListening_Click(sender As Object, e As EventArgs) Handles btnStartListening.Click
        Try
            ' A listener left over from a session whose loop ended on an error still counts as
            ' running here. Stop must be clicked before Start works again.
            If tcpListener IsNot Nothing Then
                MessageBox.Show("Server is already running.")
                Return
            End If

            ' nudPort is limited to 1..65535 by the designer, so the conversion always fits a
            ' valid port.
            Dim port As Integer = Convert.ToInt32(nudPort.Value)

            ' IPAddress.Any accepts connections on every local network interface.
            tcpListener = New TcpListener(IPAddress.Any, port)
            ' Start throws SocketException if the port is already in use. The Catch below then
            ' stops the listener and clears the field, so a later Start can retry.
            tcpListener.Start()  ' Starts the listening.

            listenerCancellation = New CancellationTokenSource()

            btnStartListening.Enabled = False
            btnStopListening.Enabled = True

            lblStatus.Text = "Listening on port " & port
            lblTransferInfo.Text = "Waiting for Sender connection..."

            ' The loop's awaits capture the UI context from this click, which lets
            ' ReceiveZipFileAsync touch controls without marshalling.
            listenerTask = ListenForConnectionsAsync(listenerCancellation.Token)
        Catch ex As Exception
            ' The listener may already have been created but failed in Start. Stopping it releases
            ' the socket before the field is cleared.
            If tcpListener IsNot Nothing Then
                tcpListener.Stop()
            End If

            tcpListener = Nothing

            lblStatus.Text = "Server failed to start."

            MessageBox.Show(
                "Unable to start server: " & ex.Message,
                "Socket Error",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error
            )
        End Try
    End Sub

    ''' <summary>
    ''' Works in two passes over the archive. The first pass checks every entry and writes nothing.
    ''' Only if the whole archive passes is the folder created and the second pass copies entries
    ''' out. Returns the absolute folder that received the contents. Errors surface as
    ''' InvalidDataException or IO exceptions, which propagate through the Task.Run in
    ''' ReceiveZipFileAsync.
    ''' </summary>
    Private Function ExtractZipSafely(zipPath As String, destinationRoot As String) As String
        ' The folder is named after the archive, so "photos.zip" unpacks into
        ' destinationRoot\photos.
        Dim extractionFolderName As String = IO.Path.GetFileNameWithoutExtension(zipPath)
        Dim extractionPath As String = IO.Path.Combine(destinationRoot, extractionFolderName)

        ' An existing folder is never merged into. A name such as "photos_20240101_120000" is used
        ' instead, which has per-second resolution.
        If IO.Directory.Exists(extractionPath) Then
            extractionPath = IO.Path.Combine(
            destinationRoot,
            extractionFolderName & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss")
        )
        End If

        Dim fullDestination As String = IO.Path.GetFullPath(extractionPath)
        ' The trailing separator stops a sibling folder from passing the containment test. For
        ' example, "C:\Out\photos2\x" starts with "C:\Out\photos" but not with "C:\Out\photos\".
        Dim safeDestinationPrefix As String =
        fullDestination.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar

        Using archive As ZipArchive = ZipFile.OpenRead(zipPath)
            ' The entry count is capped before any entry is inspected, so an archive with a huge
            ' central directory is rejected cheaply.
            If archive.Entries.Count > 100_000 Then
                Throw New InvalidDataException("Too many entries in ZIP archive.")
            End If

            Dim totalExtractedBytes As Long = 0

            For Each entry As ZipArchiveEntry In archive.Entries
                Dim entryName As String = entry.FullName

                ' Rejects empty names, names starting with a slash or backslash, rooted paths, and
                ' any colon, which on Windows marks a drive or an alternate data stream.
                If String.IsNullOrWhiteSpace(entryName) OrElse entryName.StartsWith("/") OrElse entryName.StartsWith("\") OrElse
                IO.Path.IsPathRooted(entryName) OrElse entryName.Contains(":") Then
                    Throw New InvalidDataException("Invalid ZIP entry path.")
                End If

                ' Both separator styles are split on, so "a/../b.txt" and "a\..\b.txt" are both
                ' caught by the ".." segment test.
                Dim normalizedParts As String() = entryName.Replace("\"c, "/"c).Split("/"c)
                If normalizedParts.Any(Function(s) s = "..") Then
                    Throw New InvalidDataException("ZIP contains an unsafe path.")
                End If

                ' For archives made on Unix, the high 16 bits of the external attributes hold the
                ' file mode. Masking with &HF000 keeps the file-type bits, and &HA000 is the
                ' symbolic-link type.
                Dim unixMode As Integer = (entry.ExternalAttributes >> 16) And &HF000
                If unixMode = &HA000 Then
                    Throw New InvalidDataException("Symbolic links are not allowed.")
                End If

                ' The remaining allowance is compared instead of adding first, so the running
                ' total cannot overflow. With the 53,687,091,200-byte limit and 53,687,000,000
                ' already counted, a 100,000-byte entry is rejected because 100,000 > 91,200. The
                ' check uses each entry's declared uncompressed Length.
                If entry.Length > 53687091200L - totalExtractedBytes Then
                    Throw New InvalidDataException("Extracted content exceeds 50 GB.")
                End If

                totalExtractedBytes += entry.Length

                ' The final resolved path is tested as well as the name. GetFullPath collapses
                ' anything the earlier checks let through, and the prefix test decides
                ' containment.
                Dim candidateFullPath As String =
                IO.Path.GetFullPath(
                    IO.Path.Combine(
                        fullDestination,
                        entryName.Replace("/"c, IO.Path.DirectorySeparatorChar)
                    )
                )

                If Not candidateFullPath.StartsWith(safeDestinationPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("ZIP entry is outside the destination folder.")
                End If
            Next

            ' The folder is created only after every entry has passed validation, so a rejected
            ' archive leaves nothing on disk.
            IO.Directory.CreateDirectory(fullDestination)

            Try
                ' Security measure, extraction is manual for each entry instead of extracting the whole archive at once.
                For Each entry As ZipArchiveEntry In archive.Entries
                    Dim targetPath As String =
                    IO.Path.GetFullPath(
                        IO.Path.Combine(
                            fullDestination,
                            entry.FullName.Replace("/"c, IO.Path.DirectorySeparatorChar)
                        )
                    )

                    ' Entries whose names end in a separator are directory records with no data.
                    ' Only the folder is created for them.
                    If entry.FullName.EndsWith("/") OrElse entry.FullName.EndsWith("\") Then
                        IO.Directory.CreateDirectory(targetPath)
                    Else
                        Dim parentDirectory As String = IO.Path.GetDirectoryName(targetPath)

                        ' Parent folders are created explicitly because archives may list a file
                        ' without a separate directory entry for its path.
                        IO.Directory.CreateDirectory(parentDirectory)

                        Using entryStream As IO.Stream = entry.Open()
                            ' CreateNew throws if the target already exists, for example when the
                            ' archive holds two entries with the same name. That failure falls
                            ' into the Catch below.
                            Using fileStream As New IO.FileStream(
                                targetPath,
                                IO.FileMode.CreateNew,
                                IO.FileAccess.Write,
                                IO.FileShare.None
                            )
                                entryStream.CopyTo(fileStream)
                            End Using
                        End Using
                    End If
                Next
            Catch
                ' Any write failure removes the whole extraction folder, including entries already
                ' copied, and the original exception is rethrown. The received ZIP itself is kept
                ' because the transfer had already completed.
                IO.Directory.Delete(fullDestination, True)
                Throw
            End Try
        End Using

        Return fullDestination
    End Function

    ''' <summary>
    ''' Searches the current user's personal store by subject name. The match is a substring match,
    ''' and validOnly is False, so no chain or trust check is made. Only the private-key and
    ''' validity-window tests below decide whether a certificate is used. The first certificate
    ''' passing both tests wins.
    ''' </summary>
    Private Function LoadReceiverCertificate() As X509Certificate2
        Using store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadOnly)

            Dim certificates As X509Certificate2Collection =
            store.Certificates.Find(
                X509FindType.FindBySubjectName,
                "FlashMemoryTransferReceiver",
                validOnly:=False
            )

            For Each certificate As X509Certificate2 In certificates
                If certificate.HasPrivateKey AndAlso
               DateTime.Now >= certificate.NotBefore AndAlso
               DateTime.Now <= certificate.NotAfter Then
                    ' A new instance is returned because the store is disposed on leaving the
                    ' Using. The caller owns and disposes the result.
                    Return New X509Certificate2(certificate)
                End If
            Next
        End Using

        ' Reached when no certificate matches or none has a private key within its validity dates.
        ' The receive code catches this under the "Loading receiver certificate" stage.
        Throw New InvalidOperationException(
        "Receiver certificate was not found or its private key is unavailable."
    )
    End Function

    ''' <summary>
    ''' On Windows read from the user-level environment variable, not the process one, so a value set
    ''' at user level is found even if the process environment lacks it. Elsewhere there is no
    ''' user-level store, and the process environment, where a Unix user's variables live, is read.
    ''' </summary>
    Private Function GetAuthenticationToken() As String
        Dim token As String =
        Environment.GetEnvironmentVariable(
            "FLASHMEMORY_TRANSFER_TOKEN",
            If(Environment.OSVersion.Platform = PlatformID.Win32NT, EnvironmentVariableTarget.User, EnvironmentVariableTarget.Process)
        )

        ' Exactly 64 characters are required because the caller decodes the token as hex into 32
        ' bytes, the same length the sender must send. A 64-character value that is not valid hex
        ' makes Byte.Parse throw FormatException during the authentication stage.
        If String.IsNullOrWhiteSpace(token) OrElse token.Length <> 64 Then
            Throw New InvalidOperationException(
            "Authentication token is missing or invalid."
        )
        End If

        Return token
    End Function

    ''' <summary>
    ''' Order matters. EndOfStreamException is a subclass of IOException, so it is tested first to
    ''' get its more specific message. Exceptions not listed, such as a TLS AuthenticationException
    ''' or a FormatException from the token, fall to the generic message that names the stage.
    ''' </summary>
    Private Function GetFriendlyErrorMessage(ex As Exception, receiveStage As String) As String
        If TypeOf ex Is UnauthorizedAccessException Then
            Return "Authentication failed. The Sender is not authorized."
        ElseIf TypeOf ex Is IO.EndOfStreamException Then
            Return "The network connection was interrupted before the transfer completed."
        ElseIf TypeOf ex Is OperationCanceledException Then
            Return "The transfer was cancelled."
        ElseIf TypeOf ex Is InvalidDataException Then
            Return "The received ZIP data is invalid or failed verification."
        ElseIf TypeOf ex Is IO.IOException Then
            Return "A file or network input/output error occurred."
        ElseIf TypeOf ex Is SocketException Then
            Return "A network connection error occurred. Check the network and try again."
        End If

        Return "An unexpected error occurred during " & receiveStage & ": " & ex.Message
    End Function

    ''' <summary>
    ''' Each log name is overwritten with WriteAllText, so only the latest error of each kind
    ''' survives. Failures are swallowed so a logging problem inside a Catch block never replaces
    ''' the exception being handled.
    ''' </summary>
    Private Sub WriteErrorLog(fileName As String, errorDetails As String)
        Try
            Dim logDirectory As String = IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "FlashMemoryTransfer",
            "Logs"
        )

            IO.Directory.CreateDirectory(logDirectory)

            Dim logFilePath As String = IO.Path.Combine(logDirectory, fileName)

            IO.File.WriteAllText(
            logFilePath,
            DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") &
            Environment.NewLine &
            errorDetails
        )
        Catch
            ' Ignore logging failures intentionally.
        End Try
    End Sub

    ''' <summary>
    ''' Handles one sender at a time. The next accept only starts after the current transfer
    ''' finishes. ReceiveZipFileAsync rethrows every failure, so an error or cancellation in a
    ''' transfer ends this loop and lands in the Catch blocks below.
    ''' </summary>
    Private Async Function ListenForConnectionsAsync(token As CancellationToken) As Task
        Try

            Do While Not token.IsCancellationRequested
                ' Stopping the listener ends this pending accept with SocketException or
                ' ObjectDisposedException.
                Dim client As TcpClient = Await tcpListener.AcceptTcpClientAsync()

                activeClient = client

                Try
                    Await ReceiveZipFileAsync(client, token)
                Finally
                    ' Closing in Finally releases the socket whether the transfer succeeded or
                    ' threw. Clearing activeClient stops Stop from closing a client that is
                    ' already finished.
                    client.Close()
                    activeClient = Nothing
                End Try
            Loop

        Catch ex As OperationCanceledException
            ' Server shutdown is treated as a normal shutdown
        Catch ex As SocketException
            ' Errors are shown only when no shutdown was requested. Exceptions caused by Stop
            ' tearing down the listener stay silent.
            If Not token.IsCancellationRequested Then MessageBox.Show("A socket error occurred: " & ex.Message, "Socket Error",
            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As ObjectDisposedException
            If Not token.IsCancellationRequested Then MessageBox.Show("The listener was disposed unexpectedly: " & ex.Message, "Socket Error",
            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            If Not token.IsCancellationRequested Then MessageBox.Show("An unexpected error has ocurred: " & ex.Message, "Error",
            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' The shutdown order is: cancel the token, stop the listener to break a pending accept, close
    ''' the client to break pending reads or a handshake, and then await the loop. Fields are
    ''' cleared only in Finally, after the loop has ended.
    ''' </summary>
    Private Async Sub btnStopListening_Click(sender As Object, e As EventArgs) Handles btnStopListening.Click

        btnStopListening.Enabled = False
        lblStatus.Text = "Stopping server..."
        lblTransferInfo.Text = "Closing active connection..."

        ' Fields are copied to locals first. The loop's Finally sets activeClient to Nothing while
        ' this handler awaits, and the locals keep the references used here stable.
        Dim cancellation As CancellationTokenSource = listenerCancellation
        Dim listenerTaskToWait As Task = listenerTask

        Dim clientToClose As TcpClient = activeClient
        Dim listenerToStop As TcpListener = tcpListener

        Try
            If cancellation IsNot Nothing Then
                cancellation.Cancel()
            End If

            If listenerToStop IsNot Nothing Then
                listenerToStop.Stop()
            End If

            If clientToClose IsNot Nothing Then
                clientToClose.Close()
            End If

            If listenerTaskToWait IsNot Nothing Then
                ' Every exception from the ended loop is swallowed below, because the loop has
                ' already reported anything that was not caused by shutdown.
                Await listenerTaskToWait
            End If
        Catch ex As OperationCanceledException
            ' Shutdown is treated as a normal shutdown.
        Catch ex As SocketException
            ' Ignore socket exceptions created during shutdown.
        Catch ex As ObjectDisposedException
            ' Ignore disposed socket and listener exceptions from shutdown.
        Catch ex As Exception
        Finally
            ' The token source is disposed only after the loop has finished, so no code still
            ' observes its token.
            If cancellation IsNot Nothing Then
                cancellation.Dispose()
            End If

            listenerCancellation = Nothing
            listenerTask = Nothing
            tcpListener = Nothing

            activeClient = Nothing

            btnStartListening.Enabled = True
            btnStopListening.Enabled = False

            lblStatus.Text = "Server stopped."

            lblTransferInfo.Text = "Not listening."
        End Try
    End Sub

    ''' <summary>
    ''' The wire format is fixed. The sender sends a 32-byte token, and the receiver replies
    ''' "AUTH_OK" or "AUTH_NO". Then come a 4-byte name length, the UTF-8 name, an 8-byte file size,
    ''' the file bytes and a 32-byte SHA-256 of them. The receiver replies "OK" only after the hash
    ''' matches. The flags below decide whether a partial file is deleted on failure. transferStage
    ''' names the step for the log and the error message.
    ''' </summary>
    Private Async Function ReceiveZipFileAsync(client As TcpClient, cancellationToken As CancellationToken) As Task
        Dim fileName As String
        Dim localPath As String = Nothing
        Dim transferStage As String = "Loading receiver certificate"
        Dim transferCompleted As Boolean = False
        Dim writeStarted As Boolean = False
        Try

            cancellationToken.ThrowIfCancellationRequested()

            ' Loaded for each connection, so a certificate replaced in the store is used by the
            ' next sender without a restart.
            Using certificate As X509Certificate2 = LoadReceiverCertificate()
                ' leaveInnerStreamOpen is False, so disposing the TLS stream also closes the
                ' network stream.
                Using sslStream As New SslStream(
                    client.GetStream(),
                    leaveInnerStreamOpen:=False
                )

                    transferStage = "TLS handshake"

                    ' No client certificate is requested. The sender is identified only by the
                    ' token exchanged inside the encrypted channel. This call takes no
                    ' cancellation token, so Stop interrupts it by closing the client.
                    Await sslStream.AuthenticateAsServerAsync(
                        certificate,
                        clientCertificateRequired:=False,
                        enabledSslProtocols:=SslProtocols.Tls12 Or SslProtocols.Tls13,
                        checkCertificateRevocation:=False
                    )

                    cancellationToken.ThrowIfCancellationRequested()

                    transferStage = "Authenticating Sender"

                    Dim tokenHex As String = GetAuthenticationToken()
                    Dim expectedToken As Byte() = Enumerable.Range(0, tokenHex.Length \ 2).
                        Select(Function(i) Byte.Parse(tokenHex.Substring(i * 2, 2), Globalization.NumberStyles.AllowHexSpecifier)).ToArray()

                    ' Sized at 32 bytes to match the hex-decoded token. FixedTimeEquals returns
                    ' False for different lengths, so a mismatched configured length is always
                    ' rejected.
                    Dim receivedToken As Byte() = New Byte(31) {}

                    Await ReadExactAsync(
                        sslStream,
                        receivedToken,
                        receivedToken.Length,
                        cancellationToken
                    )

                    ' The comparison runs in constant time, so response timing does not reveal how
                    ' many leading bytes matched.
                    If Not CryptographicOperations.FixedTimeEquals(
                        receivedToken,
                        expectedToken
                    ) Then
                        ' The refusal is written and flushed before throwing, so the sender can
                        ' read the reason before the connection closes.
                        Dim denied As Byte() =
                            Encoding.UTF8.GetBytes("AUTH_NO")

                        Await sslStream.WriteAsync(
                            denied,
                            0,
                            denied.Length
                        )

                        Await sslStream.FlushAsync()

                        Throw New UnauthorizedAccessException(
                            "Sender authentication failed. Invalid token."
                        )
                    End If

                    Dim accepted As Byte() =
                        Encoding.UTF8.GetBytes("AUTH_OK")

                    Await sslStream.WriteAsync(
                        accepted,
                        0,
                        accepted.Length
                    )

                    Await sslStream.FlushAsync()

                    ' The stage stays at this value through the name, size, data and hash reads. A
                    ' failure in any of them is logged under this label.
                    transferStage = "Reading filename length"

                    Dim fileNameLengthBytes As Byte() =
                        New Byte(3) {}

                    Await ReadExactAsync(
                        sslStream,
                        fileNameLengthBytes,
                        fileNameLengthBytes.Length,
                        cancellationToken
                    )

                    ' BitConverter reads in the host's byte order, so the sender must write the
                    ' length in that same order.
                    Dim fileNameLength As Integer =
                        BitConverter.ToInt32(fileNameLengthBytes, 0)

                    ' The range 1..255 bounds the name buffer allocated next. A length of 0, a
                    ' negative value, or 1,000 is rejected before any allocation.
                    If fileNameLength < 1 OrElse fileNameLength > 255 Then
                        Throw New InvalidDataException(
                            "Invalid file name length."
                        )
                    End If

                    Dim fileNameBytes As Byte() =
                        New Byte(fileNameLength - 1) {}

                    Await ReadExactAsync(
                        sslStream,
                        fileNameBytes,
                        fileNameLength,
                        cancellationToken
                    )

                    fileName =
                        Encoding.UTF8.GetString(fileNameBytes)

                    ' GetFileName strips any directory part, so "..\evil.zip" becomes "evil.zip",
                    ' no longer equals the input, and is rejected. The extension test accepts
                    ' ".zip" in any letter case.
                    If fileName <> Path.GetFileName(fileName) OrElse
                       Not String.Equals(
                           Path.GetExtension(fileName),
                           ".zip",
                           StringComparison.OrdinalIgnoreCase
                       ) Then
                        Throw New InvalidDataException(
                            "Invalid ZIP file name."
                        )
                    End If

                    Dim fileSizeBytes As Byte() =
                        New Byte(7) {}

                    Await ReadExactAsync(
                        sslStream,
                        fileSizeBytes,
                        fileSizeBytes.Length,
                        cancellationToken
                    )

                    Dim expectedFileSize As Long =
                        BitConverter.ToInt64(
                            fileSizeBytes,
                            0
                        )

                    ' The limit is 50L * 1024^3 = 53,687,091,200 bytes, the same figure the
                    ' extraction total is capped at. Zero or negative sizes are rejected.
                    If expectedFileSize <= 0 OrElse
                       expectedFileSize > 50L * 1024 * 1024 * 1024 Then
                        Throw New InvalidDataException(
                            "Invalid or excessive file size."
                        )
                    End If

                    ' The folder is checked only now, after authentication, so a sender can
                    ' connect before one is chosen. Without a folder the transfer fails here.
                    If String.IsNullOrWhiteSpace(txtDestination.Text) OrElse
                       Not Directory.Exists(txtDestination.Text) Then
                        Throw New InvalidDataException(
                            "Select a valid destination folder."
                        )
                    End If

                    localPath =
                        Path.Combine(
                            txtDestination.Text,
                            fileName
                        )

                    ' An existing file is never overwritten. A millisecond timestamp suffix is
                    ' added instead, such as "backup_20240101_120000_123.zip". If even that name
                    ' exists, CreateNew below throws.
                    If IO.File.Exists(localPath) Then
                        localPath =
                            Path.Combine(
                                txtDestination.Text,
                                Path.GetFileNameWithoutExtension(fileName) &
                                "_" &
                                DateTime.Now.ToString(
                                    "yyyyMMdd_HHmmss_fff"
                                ) &
                                ".zip"
                            )
                    End If

                    progressTransfer.Value = 0

                    lblStatus.Text =
                        "Receiving ZIP file..."

                    ' CreateNew guarantees the file did not exist before this call. That is why
                    ' the failure handlers may delete it once writeStarted is True.
                    Using fileStream As New IO.FileStream(
                        localPath,
                        IO.FileMode.CreateNew,
                        IO.FileAccess.Write,
                        IO.FileShare.None
                    )

                        ' Set only after the file is created. A failure before this point never
                        ' deletes a file that another transfer or the user owns.
                        writeStarted = True

                        Using sha256 As IncrementalHash =
                            IncrementalHash.CreateHash(
                                HashAlgorithmName.SHA256
                            )

                            ' A 64 KiB buffer is used. A 200,000-byte file arrives as chunks of
                            ' 65,536, 65,536, 65,536 and 3,392 bytes.
                            Dim buffer As Byte() =
                                New Byte(65535) {}

                            Dim remaining As Long =
                                expectedFileSize

                            Do While remaining > 0
                                cancellationToken.ThrowIfCancellationRequested()

                                ' The Min keeps the final read to exactly the bytes left, so the
                                ' hash trailer that follows is never consumed as file data.
                                Dim requested As Integer =
                                    CInt(
                                        Math.Min(
                                            buffer.Length,
                                            remaining
                                        )
                                    )

                                Await ReadExactAsync(
                                    sslStream,
                                    buffer,
                                    requested,
                                    cancellationToken
                                )

                                Await fileStream.WriteAsync(
                                    buffer,
                                    0,
                                    requested
                                )

                                ' The hash is built from the same bytes written to disk, so no
                                ' second pass over the file is needed.
                                sha256.AppendData(
                                    buffer,
                                    0,
                                    requested
                                )

                                remaining -=
                                    requested

                                Dim received As Long =
                                    expectedFileSize -
                                    remaining

                                ' Division with / yields a Double that CInt rounds to nearest.
                                ' After 65,536 of 200,000 bytes this gives 32.768, shown as 33. It
                                ' reaches exactly 100 at the end.
                                progressTransfer.Value =
                                    CInt(
                                        received * 100 /
                                        expectedFileSize
                                    )

                                lblStatus.Text =
                                    "Receiving: " &
                                    received.ToString(
                                        "N0"
                                    ) &
                                    " / " &
                                    expectedFileSize.ToString(
                                        "N0"
                                    ) &
                                    " bytes"
                            Loop

                            ' The file is flushed before the hash check and the acknowledgment, so
                            ' "OK" is only sent for data handed to the file stream.
                            Await fileStream.FlushAsync()

                            cancellationToken.ThrowIfCancellationRequested()

                            Dim expectedHash As Byte() =
                                New Byte(31) {}

                            Await ReadExactAsync(
                                sslStream,
                                expectedHash,
                                expectedHash.Length,
                                cancellationToken
                            )

                            Dim actualHash As Byte() =
                                sha256.GetHashAndReset()

                            ' On a mismatch no "OK" is sent. The exception deletes the partial
                            ' file because transferCompleted is still False.
                            If Not CryptographicOperations.FixedTimeEquals(
                                expectedHash,
                                actualHash
                            ) Then
                                Throw New InvalidDataException(
                                    "SHA-256 verification failed."
                                )
                            End If

                            cancellationToken.ThrowIfCancellationRequested()

                            transferStage = "Sending receiver acknowledgment"

                            Dim ok As Byte() =
                                Encoding.UTF8.GetBytes(
                                    "OK"
                                )

                            Await sslStream.WriteAsync(
                                ok,
                                0,
                                ok.Length
                            )

                            Await sslStream.FlushAsync()

                            ' Set only after "OK" has been flushed. Later failures, such as
                            ' extraction errors or a cancellation at the next check, keep the
                            ' verified file on disk.
                            transferCompleted =
                                True
                        End Using
                    End Using

                End Using
            End Using

            cancellationToken.ThrowIfCancellationRequested()

            txtReceivedFile.Text =
                localPath

            If chkAutoExtract.Checked Then
                lblStatus.Text =
                    "Extracting ZIP file..."

                Dim extractionPath As String =
                    Await Task.Run(
                        Function()
                            Return ExtractZipSafely(
                                localPath,
                                Path.GetDirectoryName(localPath)
                            )
                        End Function,
                        cancellationToken
                    )

                lblStatus.Text =
                    "ZIP received and extracted successfully."

                lblTransferInfo.Text =
                    "Extracted to: " &
                    extractionPath

                MessageBox.Show(
                    "ZIP file received, verified and extracted successfully!" &
                    Environment.NewLine &
                    extractionPath,
                    "Transfer Complete",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information
                )
            Else
                lblStatus.Text =
                    "ZIP received and verified successfully."

                lblTransferInfo.Text =
                    "Received: " &
                    Path.GetFileName(
                        localPath
                    )

                MessageBox.Show(
                    "ZIP file received and verified successfully!" &
                    Environment.NewLine &
                    localPath,
                    "Transfer Complete",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information
                )
            End If

        Catch ex As OperationCanceledException
            ' Cancellation deletes only a file this call created and had not finished. It does not
            ' log or show a dialog, because a Stop request is expected.
            If writeStarted AndAlso
               Not transferCompleted AndAlso
               localPath IsNot Nothing AndAlso
               IO.File.Exists(localPath) Then

                Try
                    IO.File.Delete(localPath)
                Catch cleanupException As Exception
                    WriteErrorLog(
                    "CleanupError.txt",
                    cleanupException.ToString()
                )
                End Try
            End If

            lblStatus.Text = "Transfer cancelled."

            lblTransferInfo.Text = "The transfer was cancelled."
            ' Rethrown so the accept loop ends. That loop treats OperationCanceledException as
            ' normal shutdown.
            Throw
        Catch ex As Exception
            ' The same cleanup rule as the cancellation path. A failure during deletion is logged
            ' separately, so the original error is still reported.
            If writeStarted AndAlso
               Not transferCompleted AndAlso
               localPath IsNot Nothing AndAlso
               IO.File.Exists(localPath) Then

                Try
                    IO.File.Delete(localPath)
                Catch cleanupException As Exception
                    WriteErrorLog(
                    "CleanupError.txt",
                    cleanupException.ToString()
                )

                End Try
            End If

            ' The full exception with its stack trace and the stage go to the log, while the user
            ' sees only the shorter message from GetFriendlyErrorMessage.
            WriteErrorLog(
            "ReceiverError.txt",
            "Failed at: " &
            transferStage &
            Environment.NewLine &
            ex.ToString()
        )

            lblStatus.Text = "Receive failed."

            lblTransferInfo.Text = ex.Message

            Dim receiveMessage As String =
            GetFriendlyErrorMessage(
                ex,
                transferStage
            )

            MessageBox.Show(
            receiveMessage,
            "Receive Error",
            MessageBoxButtons.OK,
            MessageBoxIcon.Error
        )

            ' Rethrown after reporting, which ends the accept loop.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A single stream read may return fewer bytes than requested, so reads repeat until exactly
    ''' count bytes fill the buffer from index 0. count must not exceed the buffer length. A count
    ''' of 0 returns at once without reading.
    ''' </summary>
    Private Async Function ReadExactAsync(
        stream As IO.Stream,
        buffer As Byte(),
        count As Integer,
        cancellationToken As CancellationToken
    ) As Task
        Dim offset As Integer = 0

        Do While offset < count

            Dim bytesRead As Integer =
            Await stream.ReadAsync(
                buffer,
                offset,
                count - offset,
                cancellationToken
            )

            ' A zero-byte read means the peer closed the connection. It is turned into
            ' EndOfStreamException so GetFriendlyErrorMessage can report an interrupted transfer.
            If bytesRead = 0 Then
                Throw New IO.EndOfStreamException(
                "Connection interrupted before all expected data was received."
            )
            End If

            offset += bytesRead

        Loop
    End Function

End Class
