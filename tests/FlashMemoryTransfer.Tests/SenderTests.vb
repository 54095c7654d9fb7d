''' <summary>S1 to S4, then the rules that collection, compression, ZIP choice and sending rest on.</summary>
Public Class SenderTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh Sender window, disposed with the Ui afterwards.
    ''' </summary>
    Private ReadOnly ui As New Ui()
    Private ReadOnly sender As FlashMemorySender.FrmMain = ui.Open(Of FlashMemorySender.FrmMain)()

    <Fact>
    Public Sub BrowseLoadsFolderListMarkingMissingFolders()
        Dim first As String = ui.NewFolder("first"), second As String = ui.NewFolder("second")
        Dim missing As String = Path.Combine(first, "missing")
        ' Blank and whitespace-only lines must vanish, and the missing folder is listed but
        ' marked; the count of 2 includes only folders that exist.
        ui.Answers.Enqueue(WriteList(first, "", "   ", missing, second))
        ui.Click(sender, "btnBrowseList")

        Assert.Equal({first, missing & " (Not Found)", second}, Ui.Find(Of ListBox)(sender, "lstFolders").Items.Cast(Of String)())
        Assert.Equal("Loaded 2 valid folders.", Ui.Shown(sender, "lblStatus"))
    End Sub

    <Fact>
    Public Sub CollectFindsEveryFileOnceSkippingLinksAndMissingFolders()
        ' "nested" sits inside "first" and is listed too, so b.txt is reachable twice yet must
        ' appear once.
        Dim first As String = ui.NewFolder("first"), nested As String = ui.NewFolder("first", "nested"), outside As String = ui.NewFolder("outside")
        Dim expected As String() = {Touch(first, "a.txt"), Touch(nested, "b.txt")}
        Touch(outside, "c.txt")
        ' The Unix ln command makes a folder link and a file link into "outside"; c.txt must not
        ' be collected through either.
        Process.Start("ln", "-s """ & outside & """ """ & Path.Combine(first, "folder-link") & """").WaitForExit()
        Process.Start("ln", "-s """ & Path.Combine(outside, "c.txt") & """ """ & Path.Combine(first, "file-link.txt") & """").WaitForExit()

        Collect(WriteList(first, nested, Path.Combine(first, "missing")))

        ' The list is compared in sorted order, with each file once.
        Assert.Equal(expected.OrderBy(Function(f) f), Ui.Find(Of ListBox)(sender, "lstFiles").Items.Cast(Of String)())
        Assert.Equal("Files Found: 2", Ui.Shown(sender, "lblFileCount"))
    End Sub

    <Fact>
    Public Sub CompressNamesEntriesByLongestListedFolderKeepingFirstOfEqualNames()
        ' "Photos" sits inside the listed "Data" and is listed itself, while "other" is a second
        ' folder also named Photos.
        Dim data As String = ui.NewFolder("x", "Data"), photos As String = ui.NewFolder("x", "Data", "Photos"), other As String = ui.NewFolder("y", "Photos")
        ' Each entry is named from the longest listed folder holding the file: readme.txt becomes
        ' "Data/readme.txt", a.jpg becomes "Photos/a.jpg" rather than "Data/Photos/a.jpg", and
        ' b.jpg becomes "Photos/Trip/b.jpg".
        Touch(data, "readme.txt")
        File.WriteAllText(Path.Combine(photos, "a.jpg"), "first")
        Touch(ui.NewFolder("x", "Data", "Photos", "Trip"), "b.jpg")
        ' This a.jpg would also map to "Photos/a.jpg"; the assertions below require that the first
        ' one, with content "first", is kept.
        File.WriteAllText(Path.Combine(other, "a.jpg"), "second")
        Collect(WriteList(data, photos, other))

        ' Saved over an earlier archive, as when the default name is taken a second time.
        Dim zipPath As String = Path.Combine(ui.NewFolder("out"), "backup.zip")
        ' The old file is plain text, so opening the result as an archive only works if
        ' compression replaced it.
        File.WriteAllText(zipPath, "an earlier archive")
        ui.Answers.Enqueue(zipPath)
        ui.Click(sender, "btnCompress")
        ui.WaitFor(Function() Ui.Shown(sender, "lblStatus") = "Compression completed successfully.")

        Using zip As ZipArchive = ZipFile.OpenRead(zipPath)
            ' Exactly three names, compared in ordinal order, so the duplicate name was dropped
            ' rather than added twice.
            Assert.Equal({"Data/readme.txt", "Photos/Trip/b.jpg", "Photos/a.jpg"}, zip.Entries.Select(Function(entry) entry.FullName).OrderBy(Function(name) name, StringComparer.Ordinal))
            Using content As New StreamReader(zip.GetEntry("Photos/a.jpg").Open())
                Assert.Equal("first", content.ReadToEnd())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BrowseZipTakesOnlyAnArchive()
        ' The .zip extension alone must not be enough: the content is text.
        Dim notArchive As String = Path.Combine(ui.NewFolder("zips"), "notes.zip")
        File.WriteAllText(notArchive, "not an archive")
        ui.Answers.Enqueue(notArchive)
        ui.Click(sender, "btnBrowseZip")
        Assert.Equal("Unable to select ZIP file: The selected file is not a valid ZIP archive.", ui.Messages.Single())
        ' After the refusal the status stays "Ready".
        Assert.Equal("Ready", Ui.Shown(sender, "lblStatus"))

        ui.Answers.Enqueue(ValidZip())
        ui.Click(sender, "btnBrowseZip")
        Assert.Equal("Existing ZIP file selected.", Ui.Shown(sender, "lblStatus"))
    End Sub

    <Theory>
    <InlineData("missing.zip", Nothing, "The selected ZIP file does not exist.")>
    <InlineData("archive.txt", "text", "Please select a ZIP file.")>
    <InlineData("empty.zip", "", "The selected ZIP file is empty.")>
    Public Sub ValidateZipFileRefuses(name As String, content As String, reason As String)
        Dim zipPath As String = Path.Combine(ui.NewFolder("zips"), name)
        If content IsNot Nothing Then File.WriteAllText(zipPath, content)

        ' ThrowsAny accepts any exception type, so only the message is compared; empty.zip is
        ' written as a zero-length file.
        Assert.Equal(reason, Assert.ThrowsAny(Of Exception)(Sub() Ui.CallPrivate(sender, "ValidateZipFile", zipPath)).Message)
    End Sub

    <Fact>
    Public Sub EachStepRefusesToStartWithoutItsInput()
        ' On a fresh window, with nothing collected, compressed or selected, each click should
        ' refuse with its own message, in this order.
        ui.Click(sender, "btnCollectFiles")
        ui.Click(sender, "btnCompress")
        ui.Click(sender, "btnSend")
        ui.Answers.Enqueue(ValidZip())
        ui.Click(sender, "btnBrowseZip")
        ' A host name rather than an address, so Send is refused even though a valid ZIP is now
        ' selected.
        Ui.Find(Of TextBox)(sender, "txtIPAddress").Text = "receiver.local"
        ui.Click(sender, "btnSend")

        Assert.Equal({
            "Please select a valid folder list TXT file.",
            "Please collect files before compression.",
            "Please compress the folders or select an existing ZIP file before sending.",
            "Enter a valid destination IP address."
        }, ui.Messages.Where(Function(message) Not message.StartsWith("ZIP file selected")))
        ' A refusal leaves Send enabled for another try.
        Assert.True(Ui.Find(Of Button)(sender, "btnSend").Enabled)
    End Sub

    ''' <summary>Types the list file's path into the window, clicks Collect Files and waits for the list.</summary>
    Private Sub Collect(listFile As String)
        Ui.Find(Of TextBox)(sender, "txtListFile").Text = listFile
        ui.Click(sender, "btnCollectFiles")
        ui.WaitFor(Function() Ui.Shown(sender, "lblStatus") = "File collection completed.")
    End Sub

    Private Function WriteList(ParamArray lines As String()) As String
        ' The GUID name keeps several lists written in one test apart.
        Dim listFile As String = Path.Combine(ui.NewFolder("lists"), Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllLines(listFile, lines)
        Return listFile
    End Function

    Private Function ValidZip() As String
        Dim zipPath As String = Path.Combine(ui.NewFolder("zips"), "valid.zip")
        Using zip As ZipArchive = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            ' One empty entry is enough to make a valid, non-empty archive.
            zip.CreateEntry("a.txt").Open().Close()
        End Using
        Return zipPath
    End Function

    Private Shared Function Touch(folder As String, name As String) As String
        Dim filePath As String = Path.Combine(folder, name)
        ' The file's content is its own name, so it is never empty.
        File.WriteAllText(filePath, name)
        Return filePath
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ui.Dispose()
    End Sub
End Class
