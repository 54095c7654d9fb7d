Imports System.IO
Imports System.IO.Compression
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Partial Public Class FrmMain
    ''' <summary>
    ''' Replaced as a whole by the collect handler and read by the compress handler, which takes a
    ''' copy of it. An empty list is what stops compression from starting.
    ''' </summary>
    Private collectedFiles As New List(Of String)
    ''' <summary>
    ''' Holds the absolute path of the ZIP that the send handler will transmit. An empty string
    ''' means no archive is ready. It is set only after a compression succeeds or a chosen ZIP
    ''' passes validation, and it is reset to empty when a compression fails.
    ''' </summary>
    Private compressedFilePath As String = ""

    ''' <summary>
    ''' Exists only while a send is running. The cancel button signals it, and the send handler's
    ''' Finally disposes it and sets it back to Nothing, so a cancel click outside a transfer does
    ''' nothing.
    ''' </summary>
    Private sendCancellation As Threading.CancellationTokenSource

    ' File browse
    Private Sub btnBrowseList_Click(sender As Object, e As EventArgs) Handles btnBrowseList.Click
        ' The dialog is disposed when the Using block ends, whether or not the user picks a file.
        Using ofd As New OpenFileDialog()
            ofd.Title = "Select Folder List File"
            ofd.Filter = "Text Files (*.txt)|*.txt|All Files (*.*)|*.*"
            ofd.Multiselect = False
            If ofd.ShowDialog() = DialogResult.OK Then
                txtListFile.Text = ofd.FileName

                ' Clear the folder ListBox before filling it
                lstFolders.Items.Clear()
                ' The list box has already been cleared, so a file that cannot be read leaves it
                ' empty while the text box still shows the chosen path.
                Try
                    ' Read each line from the selected text file
                    Dim lines As String() = File.ReadAllLines(ofd.FileName)
                    ' Counts only folders that exist. Missing folders are still listed, but they
                    ' do not raise this count.
                    Dim validCount As Integer = 0
                    For Each line As String In lines
                        ' Remove leading/trailing spaces
                        line = line.Trim()
                        ' Blank lines and lines of only spaces are dropped without being shown.
                        If String.IsNullOrWhiteSpace(line) Then Continue For

                        ' Check if the folder exists
                        If Directory.Exists(line) Then
                            ' These list box items are for display only. The collect and compress
                            ' handlers read the list file again rather than these items, so the "
                            ' (Not Found)" suffix never reaches collection.
                            lstFolders.Items.Add(line)
                            validCount += 1
                        Else
                            ' A missing folder is shown with a marker, so the user can see which
                            ' lines will be ignored later.
                            lstFolders.Items.Add(line & " (Not Found)")
                        End If
                    Next
                    lblStatus.Text = "Loaded " & validCount & " valid folders."
                Catch ex As Exception
                    MessageBox.Show("Unable to read file: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    lblStatus.Text = "Failed to read folder list."
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Reads the shared token from the user-scope environment variable on Windows, and from the
    ''' process environment elsewhere, where no user scope exists. Exactly 64 hex characters
    ''' decode to 32 raw bytes. It is called only after the TLS handshake, so a missing token is
    ''' reported after the connection has already been made.
    ''' </summary>
    Private Function GetAuthenticationToken() As Byte()
        Dim token As String = Environment.GetEnvironmentVariable(
            "FLASHMEMORY_TRANSFER_TOKEN",
            If(Environment.OSVersion.Platform = PlatformID.Win32NT, EnvironmentVariableTarget.User, EnvironmentVariableTarget.Process))

        If String.IsNullOrWhiteSpace(token) OrElse token.Length <> 64 Then
            Throw New InvalidOperationException("Authentication token is missing or invalid.")
        End If

        ' Byte.Parse throws a FormatException if any character is not a hex digit. The send handler
        ' reports that through its general catch.
        Return Enumerable.Range(0, token.Length \ 2).
            Select(Function(i) Byte.Parse(token.Substring(i * 2, 2), Globalization.NumberStyles.AllowHexSpecifier)).ToArray()
    End Function

    ''' <summary>
    ''' Runs its checks in order: the file exists, the extension is .zip (in any case), the size is
    ''' non-zero, and the file opens as an archive. The browse handler calls it, and the send
    ''' handler calls it again before connecting, because the file can change between the two.
    ''' </summary>
    Private Sub ValidateZipFile(filePath As String)
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Throw New FileNotFoundException("The selected ZIP file does not exist.")
        End If

        ' ".ZIP" passes because the comparison ignores case. A valid archive with any other
        ' extension is rejected.
        If Not String.Equals(Path.GetExtension(filePath), ".zip", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Please select a ZIP file.")
        End If

        Dim zipInfo As New FileInfo(filePath)

        If zipInfo.Length <= 0 Then
            Throw New InvalidDataException("The selected ZIP file is empty.")
        End If

        Try
            ' Opening the file and reading the entry count makes the library parse the archive's
            ' directory. Parse or read errors are rethrown as InvalidDataException, with the
            ' original kept as the inner exception.
            Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(filePath)
                Dim entryCount As Integer = archive.Entries.Count
            End Using
        Catch ex As InvalidDataException
            Throw New InvalidDataException("The selected file is not a valid ZIP archive.", ex)
        Catch ex As IOException
            Throw New InvalidDataException("Unable to read the selected ZIP archive.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only signals the token. The send handler stops at its next cancellation check or cancellable
    ''' await and then lands in its OperationCanceledException catch.
    ''' </summary>
    Private Sub btnCancelSend_Click(sender As Object, e As EventArgs) Handles btnCancelSend.Click
        If sendCancellation IsNot Nothing Then
            sendCancellation.Cancel()
            lblStatus.Text = "Cancelling transfer..."
            ' Disabled at once so repeated clicks do nothing. The send handler's Finally disables
            ' it again when the transfer ends.
            btnCancelSend.Enabled = False
        End If
    End Sub

    Private Sub btnBrowseZip_Click(sender As Object, e As EventArgs) Handles btnBrowseZip.Click
        Using zipDialog As New OpenFileDialog()
            zipDialog.Title = "Select ZIP File"
            zipDialog.Filter = "ZIP Files (*.zip)|*.zip"
            zipDialog.Multiselect = False

            If zipDialog.ShowDialog() = DialogResult.OK Then
                Try
                    ' Validation runs before the assignment, so a rejected file leaves any earlier
                    ' compressedFilePath unchanged.
                    ValidateZipFile(zipDialog.FileName)

                    Dim fileInfo As New FileInfo(zipDialog.FileName)
                    compressedFilePath = fileInfo.FullName

                    lblStatus.Text = "Existing ZIP file selected."
                    MessageBox.Show(
                    "ZIP file selected successfully!" & Environment.NewLine &
                    compressedFilePath,
                    "ZIP Selected",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Unable to select ZIP file: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    ' Collect files
    Private Async Sub btnCollectFiles_Click(sender As Object, e As EventArgs) Handles btnCollectFiles.Click
        ' Checks only the path in the text box. The folder list box is not consulted.
        If String.IsNullOrWhiteSpace(txtListFile.Text) OrElse Not File.Exists(txtListFile.Text) Then
            MessageBox.Show("Please select a valid folder list TXT file.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Disabled until the Finally, so a second collection cannot overlap this one.
        btnCollectFiles.Enabled = False
        lblStatus.Text = "Collecting files..."

        ' Cleared up front, so a failed collection leaves an empty list that the compress handler
        ' will refuse.
        collectedFiles.Clear()
        lstFiles.Items.Clear()

        Try
            ' Reads the list file again and keeps only trimmed, non-blank lines naming folders
            ' that exist now.
            Dim folders As List(Of String) = File.ReadAllLines(txtListFile.Text).
                Select(Function(p) p.Trim()).
                Where(Function(p) Not String.IsNullOrWhiteSpace(p) AndAlso Directory.Exists(p)).
                ToList()

            ' Enumeration runs on a worker thread. The code after the Await resumes on the UI
            ' thread, where the controls can be updated.
            Dim allFiles As List(Of String) = Await Task.Run(
                Function()
                    Dim result As New List(Of String)()
                    ' Removes duplicates without regard to case. For example, if both "C:\Data"
                    ' and "C:\Data\Photos" are listed, files under Photos are found twice but kept
                    ' once.
                    Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                    ' Recursion covers all subfolders, unreadable folders are skipped instead of
                    ' throwing, and reparse points such as junctions and symbolic links are not
                    ' followed.
                    Dim attributesToSkip As FileAttributes = FileAttributes.ReparsePoint

                    For Each folder In folders
                        ' Any exception stops enumeration of this folder only. Files already added
                        ' from it are kept, and the loop moves on to the next folder.
                        Try
                            For Each sourceFile In EnumerateFilesSafely(folder, attributesToSkip)
                                If seen.Add(sourceFile) Then
                                    result.Add(sourceFile)
                                End If
                            Next
                        Catch
                        End Try
                    Next

                    ' Sorts the paths with the default string comparer. This order is both the
                    ' display order and the order in which the compress handler adds entries.
                    Return result.OrderBy(Function(f) f).ToList()
                End Function)

            ' The collected list is replaced by the new one rather than filled in place.
            collectedFiles = allFiles
            lstFiles.BeginUpdate()
            lstFiles.Items.Clear()
            lstFiles.Items.AddRange(allFiles.ToArray())
            lstFiles.EndUpdate()
            lblFileCount.Text = "Files Found: " & collectedFiles.Count
            lblStatus.Text = If(collectedFiles.Count > 0, "File collection completed.", "No files found.")

        Catch ex As Exception
            MessageBox.Show("Unable to collect files: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            lblStatus.Text = "File collection failed."
        Finally
            ' Runs on both success and failure, so the list box always leaves update mode.
            If lstFiles.IsHandleCreated Then lstFiles.EndUpdate()
            btnCollectFiles.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Lists every file under folder and its subfolders. A folder that cannot be read is skipped
    ''' instead of throwing, and files and folders carrying any of attributesToSkip are left out, so
    ''' symbolic links and junctions are not followed.
    ''' </summary>
    Private Iterator Function EnumerateFilesSafely(folder As String, attributesToSkip As FileAttributes) As IEnumerable(Of String)
        Dim entries As FileSystemInfo()
        Try
            entries = New DirectoryInfo(folder).GetFileSystemInfos()
        Catch ex As UnauthorizedAccessException
            Return
        End Try

        For Each entry In entries.Where(Function(item) (item.Attributes And attributesToSkip) = 0)
            If TypeOf entry Is DirectoryInfo Then
                For Each sourceFile In EnumerateFilesSafely(entry.FullName, attributesToSkip)
                    Yield sourceFile
                Next
            Else
                Yield entry.FullName
            End If
        Next
    End Function

    ' Compress - create the ZIP file at the location chosen in the save dialog
    Private Async Sub btnCompress_Click(sender As Object, e As EventArgs) Handles btnCompress.Click
        ' Compression works only from a completed collection, not straight from the folder list.
        If collectedFiles.Count = 0 Then
            MessageBox.Show("Please collect files before compression.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Using dialog As New SaveFileDialog()
            dialog.Title = "Save Compressed ZIP File"
            dialog.Filter = "ZIP Files (*.zip)|*.zip"
            dialog.FileName = "FlashMemoryBackup.zip"

            If dialog.ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If

            ' Both buttons stay disabled until the Finally, so the file list cannot be replaced
            ' while the archive is being written.
            btnCompress.Enabled = False
            btnCollectFiles.Enabled = False
            lblStatus.Text = "Compressing files..."

            Try
                ' Takes a copy, so the worker thread iterates a list that no other handler
                ' replaces.
                Dim filesToZip As List(Of String) = collectedFiles.ToList()
                ' Roots are read from the list file at compression time. Any collected file that
                ' no longer falls under a listed folder is left out of the archive.
                Dim folders As List(Of String) = File.ReadAllLines(txtListFile.Text).
                    Select(Function(p) p.Trim()).
                    Where(Function(p) Not String.IsNullOrWhiteSpace(p) AndAlso Directory.Exists(p)).
                    ToList()

                ' The path is copied into a local variable before Task.Run, so the worker thread
                ' does not touch the dialog.
                Dim zipPath As String = dialog.FileName

                Await Task.Run(
                    Sub()
                        Using zip As Compression.ZipArchive =
                        New Compression.ZipArchive(File.Create(zipPath), IO.Compression.ZipArchiveMode.Create)

                            ' Tracks entry names already written, ignoring case, so the archive
                            ' never holds two entries with the same name.
                            Dim usedEntries As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                            For Each sourceFile In filesToZip
                                ' Chooses the longest listed folder that contains the file. A
                                ' separator is added before the prefix test, so "C:\Data" does not
                                ' match "C:\Database\x.txt". If "C:\Data" and "C:\Data\Photos"
                                ' both contain a file, the root is "C:\Data\Photos".
                                Dim root As String = folders.
                                    Where(Function(folder) sourceFile.
                                        StartsWith(folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) &
                                        Path.DirectorySeparatorChar,
                                        StringComparison.OrdinalIgnoreCase)).
                                    OrderByDescending(Function(folder) folder.Length).
                                    FirstOrDefault()

                                ' A file under none of the listed folders is skipped and nothing
                                ' is reported.
                                If root IsNot Nothing Then
                                    ' For root "C:\Data\Photos" and file
                                    ' "C:\Data\Photos\Trip\a.jpg", the relative path "Trip\a.jpg"
                                    ' becomes "Trip/a.jpg", because ZIP entry names use forward
                                    ' slashes.
                                    Dim entryName As String = sourceFile.Substring(root.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar).Length + 1).Replace("\", "/")
                                    ' Prefixes the root folder's own name. The example entry
                                    ' becomes "Photos/Trip/a.jpg". The trailing separator is
                                    ' trimmed first, because GetFileName would return an empty
                                    ' string for "Photos\".
                                    entryName = Path.GetFileName(root.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)) & "/" & entryName
                                    ' Two roots that share a last folder name, such as
                                    ' "D:\A\Photos" and "E:\Photos", can produce the same entry
                                    ' name. In that case only the first file in sorted order is
                                    ' stored.
                                    If usedEntries.Add(entryName) Then
                                        zip.CreateEntryFromFile(sourceFile, entryName, System.IO.Compression.CompressionLevel.Optimal)
                                    End If
                                End If
                            Next
                        End Using
                    End Sub)

                ' Set only after the archive has been closed without error, so the send handler
                ' never picks up a half-written ZIP from this path.
                compressedFilePath = zipPath
                lblStatus.Text = "Compression completed successfully."
                MessageBox.Show("ZIP file created successfully!" & Environment.NewLine & zipPath, "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                ' Cleared on failure, so an archive from an earlier compression is not sent by
                ' mistake.
                compressedFilePath = ""
                lblStatus.Text = "Compression failed."
                MessageBox.Show("Compression failed: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                btnCompress.Enabled = True
                btnCollectFiles.Enabled = True
            End Try
        End Using
    End Sub

    ' Send ZIP
    ' =========================================================================================
    ' SECURE FILE TRANSFER - SENDER
    ' Flow: TLS Connect -> Authenticate -> Send Header -> Send File -> SHA256 -> Receive ACK
    ' =========================================================================================

    Private Async Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        ' The send needs a path from a successful compression or from a validated ZIP selection.
        If String.IsNullOrWhiteSpace(compressedFilePath) OrElse Not File.Exists(compressedFilePath) Then
            MessageBox.Show("Please compress the folders or select an existing ZIP file before sending.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim destinationIP As Net.IPAddress = Nothing
        ' Accepts only a literal IPv4 or IPv6 address. Host names fail to parse and are rejected
        ' here.
        If Not Net.IPAddress.TryParse(txtIPAddress.Text.Trim(), destinationIP) Then
            MessageBox.Show("Enter a valid destination IP address.")
            Exit Sub
        End If

        ' The designer limits the control to 1 to 65535, so the conversion always gives a valid
        ' port.
        Dim destinationPort As Integer = CInt(nudPort.Value)
        Dim zipFileName As String = IO.Path.GetFileName(compressedFilePath)
        ' A new token source is created for each send. The Finally disposes it.
        sendCancellation = New Threading.CancellationTokenSource()
        Dim cancellationToken As Threading.CancellationToken = sendCancellation.Token

        ' Send stays disabled and Cancel stays enabled until the Finally, so only one transfer
        ' runs at a time.
        btnSend.Enabled = False
        btnCancelSend.Enabled = True
        progressTransfer.Value = 0
        lblStatus.Text = "Connecting securely to Receiver..."

        Try
            ' 1. CONNECT & ENCRYPT (TLS)
            ValidateZipFile(compressedFilePath)

            ' The size is measured once, before connecting. The same value is sent in the header,
            ' bounds the send loop, and is checked again against the reopened file.
            Dim zipLength As Long
            Using fileStreamLength As New IO.FileStream(
        compressedFilePath,
        IO.FileMode.Open,
        IO.FileAccess.Read,
        IO.FileShare.Read)

                zipLength = fileStreamLength.Length
                If zipLength <= 0 Then
                    Throw New IO.InvalidDataException("The selected ZIP file is empty.")
                End If
            End Using
            ' Disposing the client closes the socket, whether the transfer succeeds, fails or is
            ' cancelled.
            Using tcpClient As New Net.Sockets.TcpClient()
                ' Connects to the receiver's IP address and port
                Await tcpClient.ConnectAsync(destinationIP, destinationPort)
                ' Catches a cancel request that arrives after the connect has completed.
                cancellationToken.ThrowIfCancellationRequested()

                ' The SslStream below is created with leaveInnerStreamOpen set to False, so
                ' disposing it also closes this network stream.
                Dim networkStream As Net.Sockets.NetworkStream = tcpClient.GetStream()

                ' Wraps the connection in SSL/TLS protocol (Encryption layer)
                Using sslStream As New Net.Security.SslStream(
                    networkStream,
                    False,
                    Function(senderCertificate As Object,
                             certificate As System.Security.Cryptography.X509Certificates.X509Certificate,
                             chain As System.Security.Cryptography.X509Certificates.X509Chain,
                             sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean

                        ' This callback decides on the server certificate by itself.
                        ' sslPolicyErrors is not read, so only the validity window and the
                        ' fingerprint decide the result.
                        If certificate Is Nothing Then
                            Return False
                        End If

                        ' The receiver's certificate is pinned by its SHA-256 fingerprint, the
                        ' ReceiverCertificateFingerprint setting. A missing setting matches nothing.
                        Dim expectedFingerprint As String = Configuration.ConfigurationManager.AppSettings("ReceiverCertificateFingerprint")
                        ' The validity window is compared with the local clock. A certificate that
                        ' is expired or not yet valid is refused before its hash is computed.
                        Using liveCertificate As New X509Certificate2(certificate)
                            If DateTime.Now < liveCertificate.NotBefore OrElse
       DateTime.Now > liveCertificate.NotAfter Then
                                Return False
                            End If

                            ' The SHA-256 hash covers the certificate's whole DER encoding,
                            ' written as uppercase hex. The comparison ignores case either way.
                            Dim actualFingerprint As String =
                          BitConverter.ToString(SHA256.Create().ComputeHash(liveCertificate.RawData)).Replace("-", "")

                            Return String.Equals(actualFingerprint,
                                 expectedFingerprint,
                                 StringComparison.OrdinalIgnoreCase)
                        End Using
                    End Function)
                    ' Performs SSL/TLS handshake.
                    ' FlashMemoryTransferReceiver is the expected certificate subject/common name used by the receiver.
                    Await sslStream.AuthenticateAsClientAsync(
                                "FlashMemoryTransferReceiver",
                                Nothing,
                                System.Security.Authentication.SslProtocols.Tls12 Or
                                                   System.Security.Authentication.SslProtocols.Tls13,
                                False)
                    ' After the handshake, the token is checked once more before any secret is
                    ' written.
                    cancellationToken.ThrowIfCancellationRequested()

                    ' 2. AUTHENTICATE SENDER
                    ' Sends a shared pre-authentication token after TLS has been established.

                    lblStatus.Text = "TLS established. Authenticating Sender..."

                    ' A missing or malformed token throws here, over an open TLS session. The
                    ' using blocks then close the connection.
                    Dim authToken As Byte() = GetAuthenticationToken()

                    ' Writes the 32 raw token bytes with no length prefix, so the receiver must
                    ' read exactly 32 bytes.
                    Await sslStream.WriteAsync(
                    authToken, 0, authToken.Length,
                    cancellationToken)

                    Await sslStream.FlushAsync(cancellationToken)

                    ' Waits for the receiver to either approve the sender or reject it and disconnect.
                    Dim response(6) As Byte
                    ' response(6) has an upper bound of 6, which gives 7 bytes: the length of
                    ' "AUTH_OK". The loop keeps reading because a single ReadAsync may return
                    ' fewer bytes than asked for.
                    Dim totalRead As Integer = 0

                    Do While totalRead < response.Length
                        Dim bytes As Integer =
                            Await sslStream.ReadAsync(response, totalRead, response.Length - totalRead, cancellationToken)

                        ' A read of zero bytes means the receiver closed the stream, for example
                        ' after rejecting the token.
                        If bytes = 0 Then
                            Throw New IOException("Receiver closed the connection during authentication.")
                        End If

                        totalRead += bytes
                    Loop

                    Dim authResult As String = System.Text.Encoding.UTF8.GetString(response)

                    ' Any other 7 bytes, including a partly matching reply, count as a rejection.
                    If authResult <> "AUTH_OK" Then
                        Throw New UnauthorizedAccessException("Receiver rejected Sender authentication.")
                    End If
                    cancellationToken.ThrowIfCancellationRequested()

                    ' 3. SEND ZIP FILE SECURELY
                    lblStatus.Text = "Sender authenticated. Sending ZIP..."

                    ' leaveOpen is True, so disposing the writer does not close sslStream. The
                    ' acknowledgement is read from sslStream after this block ends.
                    Using bw As New IO.BinaryWriter(sslStream, System.Text.Encoding.UTF8, True)

                        ' Send File Header
                        ' Stage 1: Send ZIP filename length and filename
                        Dim nameBytes As Byte() =
                    System.Text.Encoding.UTF8.GetBytes(zipFileName)

                        ' Writes the name length as a 4-byte little-endian Int32. For example,
                        ' "FlashMemoryBackup.zip" is 21 UTF-8 bytes, sent as 15 00 00 00 followed
                        ' by the name. The Int64 file size follows the name.
                        bw.Write(nameBytes.Length)
                        bw.Write(nameBytes)

                        ' Stage 2: Send ZIP file size
                        ' - long data type for large files
                        bw.Write(zipLength)
                        ' The file body is written straight to sslStream and bypasses the writer.
                        ' Flushing here makes sure the header reaches the stream before the body.
                        bw.Flush()
                        cancellationToken.ThrowIfCancellationRequested()

                        ' File Body & Hash
                        Dim originalZipHash As Byte()

                        ' Stage 3: Open the ZIP file locally
                        Using fileStream As New IO.FileStream(
                    compressedFilePath,
                    IO.FileMode.Open,
                    IO.FileAccess.Read,
                    IO.FileShare.Read)

                            ' Stage 4: Calculate SHA-256 hash of the original ZIP file.
                            If fileStream.Length <> zipLength Then
                                ' The file is reopened, so its length is checked against the size
                                ' already sent in the header.
                                Throw New IOException("The ZIP file size changed before transfer.")
                            End If

                            ' Hashing reads the whole file once before sending, which leaves the
                            ' stream at its end. That is why the position is reset next.
                            originalZipHash = Await Task.Run(Function() SHA256.Create().ComputeHash(fileStream), cancellationToken)

                            cancellationToken.ThrowIfCancellationRequested()

                            ' Stage 5: Reset stream position to the beginning before sending.
                            fileStream.Position = 0

                            ' Stage 6: Send ZIP contents in controlled 64 KB blocks.
                            ' - Prevents loading the whole file into RAM
                            Dim buffer(65535) As Byte
                            ' Counts bytes actually written. Together with the size check below,
                            ' this ensures the receiver gets exactly the number of bytes announced
                            ' in the header.
                            Dim totalSent As Long = 0

                            Do While totalSent < zipLength
                                ' Checked before each block, so a cancel stops the body after at
                                ' most one more 64 KB write.
                                cancellationToken.ThrowIfCancellationRequested()

                                ' For a 200,000-byte ZIP, the reads are 65,536, 65,536, 65,536 and
                                ' then 3,392 bytes. The last read is capped so no bytes beyond the
                                ' announced size are sent.
                                Dim remainingBytes As Long = zipLength - totalSent

                                ' only read up to 64 KB
                                Dim bytesToRead As Integer =
                                    CInt(Math.Min(buffer.Length, remainingBytes))

                                Dim bytesRead As Integer =
                                    Await fileStream.ReadAsync(buffer, 0, bytesToRead, cancellationToken)

                                ' A read of zero bytes before the loop finishes means the file got
                                ' shorter after it was measured.
                                If bytesRead = 0 Then
                                    Throw New IO.EndOfStreamException(
                                        "The ZIP file ended before all expected bytes were sent.")
                                End If

                                ' Only the bytes actually read are written, so a short read does
                                ' not send stale buffer content.
                                Await sslStream.WriteAsync(buffer, 0, bytesRead, cancellationToken)

                                totalSent += bytesRead

                                ' Uses 64-bit multiplication before dividing. After the first
                                ' block of a 200,000-byte file: 6,553,600 / 200,000 = 32.768,
                                ' which CInt rounds to 33. The result always stays between 0 and
                                ' 100.
                                Dim percentage As Integer = CInt((totalSent * 100L) / zipLength)

                                progressTransfer.Value = percentage
                                lblStatus.Text =
                                     "Sending: " &
                                     totalSent.ToString("N0") &
                                     " / " &
                                     zipLength.ToString("N0") &
                                     " bytes"
                            Loop

                            ' Compares the total sent with the announced size once more after the
                            ' loop ends.
                            If totalSent <> zipLength Then
                                Throw New IO.IOException(
                                    "The transferred ZIP file size does not match the expected size.")
                            End If

                            cancellationToken.ThrowIfCancellationRequested()

                            ' Stage 7: Send SHA-256 hash after the ZIP contents.
                            ' Receiver uses this hash to verify the received ZIP file.
                            Await sslStream.WriteAsync(originalZipHash, 0, originalZipHash.Length, cancellationToken)
                            ' The 32-byte hash follows the body directly and is flushed, so the
                            ' receiver can verify the file before it answers.
                            Await sslStream.FlushAsync(cancellationToken)
                        End Using

                        ' 4. RECEIVE ACKNOWLEDGMENT
                        Dim ack(1) As Byte
                        ' The ack buffer holds 2 bytes, the length of "OK". As with
                        ' authentication, the loop keeps reading until the buffer is full.
                        Dim ackRead As Integer = 0

                        Do While ackRead < ack.Length
                            Dim ackBytesRead As Integer =
                                Await sslStream.ReadAsync(ack, ackRead, ack.Length - ackRead, cancellationToken)

                            If ackBytesRead = 0 Then
                                Throw New IOException("Receiver closed the connection before acknowledgment.")
                            End If

                            ackRead += ackBytesRead
                        Loop

                        Dim ackResult As String = Encoding.UTF8.GetString(ack)

                        ' Any other two bytes count as a failed verification. InvalidDataException
                        ' does not derive from IOException, so the general catch handles it.
                        If ackResult <> "OK" Then
                            Throw New InvalidDataException("Receiver returned an invalid acknowledgment.")
                        End If
                        cancellationToken.ThrowIfCancellationRequested()

                        lblStatus.Text = "Receiver confirmed successful ZIP verification."
                    End Using
                End Using
            End Using

            ' Reached only after the receiver has confirmed the hash, so 100% means the file was
            ' verified, not just sent.
            progressTransfer.Value = 100
            lblStatus.Text = "ZIP file sent successfully."
            MessageBox.Show("ZIP file sent successfully!", "Transfer Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As OperationCanceledException
            ' Also catches TaskCanceledException, which derives from OperationCanceledException,
            ' when a cancel interrupts an awaited network or file call.
            progressTransfer.Value = 0
            lblStatus.Text = "Transfer cancelled."
            MessageBox.Show("The ZIP transfer was cancelled.", "Transfer Cancelled", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As UnauthorizedAccessException
            lblStatus.Text = "File access denied."
            MessageBox.Show("Access denied. Please check the ZIP file permissions and try again." & Environment.NewLine & Environment.NewLine & ex.Message, "File Access Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As IOException
            ' Catches FileNotFoundException from validation, EndOfStreamException from the send
            ' loop, and IOException from stream reads or writes, including the receiver closing
            ' the connection early.
            lblStatus.Text = "File access or transfer error."
            MessageBox.Show("Unable to read the ZIP file or complete the transfer." & Environment.NewLine & Environment.NewLine & ex.Message, "File I/O Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            ' Catches everything else, such as TLS handshake failures, a bad or missing token, and
            ' invalid ZIP or acknowledgement data.
            lblStatus.Text = "Transfer failed."
            MessageBox.Show("Unable to send ZIP file: " & ex.Message, "Transfer Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs on every outcome, so the buttons always return to the idle state.
            btnSend.Enabled = True
            btnCancelSend.Enabled = False

            ' Disposing the source and setting it to Nothing means a later cancel click has no
            ' source to signal and does nothing.
            If sendCancellation IsNot Nothing Then
                sendCancellation.Dispose()
                sendCancellation = Nothing
            End If
        End Try
    End Sub
End Class
