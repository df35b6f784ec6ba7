Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Forms
Imports Xunit

<Collection("Updater")>
Public Class JobTests
    Private ReadOnly server As DownloadServerFixture

    Public Sub New(ByVal server As DownloadServerFixture)
        Me.server = server
    End Sub

    ''' <summary>
    ''' Each row serves one BrisaLin version against the installed 5.2.1006.11. The .12 row is newer
    ''' and enables Update, and the equal .11 row shows the up-to-date text. The label pads the
    ''' minor part to two digits, so 2 shows as 02.
    ''' </summary>
    <Theory>
    <InlineData("5.2.1006.12", "5.02.1006.12", True)>
    <InlineData("5.2.1006.11", "5.02.1006.11", False)>
    Public Sub CheckForUpdatesOffersANewerBrisaLin(ByVal onServer As String, ByVal shown As String, ByVal newer As Boolean)
        server.ServeVersions("1.0.0.0", onServer)
        Using s As New Session()
            Assert.True(s.Checked())
            ' The connection prompt is the only message box, and the session answers it with OK by
            ' default.
            Assert.Equal("Press OK when connected to the internet", s.Messages.Single())
            Assert.Equal("Current Version: 5.02.1006.11", s.Control("lblCurrVersion").Text)
            Assert.Equal("Updated Version: " & shown, s.Control("lblUpdateVersion").Text)
            Assert.Equal(newer, s.Control("btnUpdate").Enabled)
            Assert.Equal(Not newer, s.Control("lblDetails").Text.EndsWith("You have the most up-to-date version of BrisaLin."))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateDownloadsTheSetupAndWritesTheInstallBatch()
        server.ServeVersions("1.0.0.0", "5.2.1006.12")
        ' New Byte(199999) serves 200000 bytes, the length checked below.
        server.Serve("BrisaLinSetup.msi", New Byte(199999) {})
        Using s As New Session()
            Assert.True(s.Checked())
            s.Click("btnUpdate")
            Assert.True(s.WaitFor(Function() s.Form.IsDisposed))
        End Using
        ' The fixture points TEMP at server.Temp, so the setup lands in its BrisaLin subfolder.
        Dim setupFolder As String = Path.Combine(server.Temp, "BrisaLin")
        Assert.Equal(200000, New FileInfo(Path.Combine(setupFolder, "BrisaLinSetup.msi")).Length)
        Dim bat() As String = File.ReadAllLines(Path.Combine(setupFolder, "ElvaNo.bat"))
        ' The first batch line installs the downloaded setup into the application folder, and the
        ' second starts BrisaLin.exe from there.
        Assert.StartsWith("msiexec /i """ & server.Temp, bat(0))
        Assert.Contains("BrisaLinSetup.msi"" /qb TARGETDIR=""" & Application.StartupPath, bat(0))
        Assert.Equal("""" & Application.StartupPath & "\BrisaLin.exe""", bat(1))
    End Sub

    <Fact>
    Public Sub StopCancelsTheSetupDownload()
        server.ServeVersions("1.0.0.0", "5.2.1006.12")
        ' The server sends 3000000 bytes in 46 chunks of 65536 with 50 ms between them, about 2.3
        ' seconds, so Stop arrives in the middle of the download.
        server.Serve("BrisaLinSetup.msi", New Byte(2999999) {})
        Using s As New Session()
            Assert.True(s.Checked())
            ' This is registered before the update click, because the session's timer is what
            ' clicks Stop once the label shows the download has begun.
            s.ClickWhen("btnStop", Function() s.Control("lblDetails").Text.StartsWith("Downloading..."))
            s.Click("btnUpdate")
            Assert.True(s.WaitFor(Function() s.Control("lblDetails").Text = "Download cancelled.  Update was not completed."))
            Assert.False(File.Exists(Path.Combine(server.Temp, "BrisaLin", "BrisaLinSetup.msi")))
            Assert.True(s.Control("btnUpdate").Enabled)
            Assert.True(s.Control("btnStartBrisaLin").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ANewerUpdaterIsUnpackedBesideItAndHandedToCmd()
        Dim zip As New MemoryStream()
        ' The archive must be disposed before ToArray, since that is when it writes its directory
        ' into the stream. The folder entry and the nested file check that paths inside the zip
        ' are recreated beside the updater.
        Using archive As New ZipArchive(zip, ZipArchiveMode.Create)
            Using writer As New StreamWriter(archive.CreateEntry("ElvaNo.exe.UPDATE").Open())
                writer.Write("new updater")
            End Using
            archive.CreateEntry("Folder/")
            Using writer As New StreamWriter(archive.CreateEntry("Folder/Note.txt").Open())
                writer.Write("note")
            End Using
        End Using
        server.ServeVersions("99.0.0.0", "5.2.1006.11")
        server.Serve("ElvaNor.zip", zip.ToArray())
        Dim here As String = Application.StartupPath
        Try
            ' Two OK answers go to the two message boxes, and Messages(1) below is the second of
            ' them.
            Using s As New Session(DialogResult.OK, DialogResult.OK)
                ' cmd.log appears in the working folder once the updater has handed the batch file
                ' to cmd.
                Assert.True(s.WaitFor(Function() File.Exists("cmd.log")))
                Assert.StartsWith("BrisaLin Updater needs updating.", s.Messages(1))
            End Using
            Assert.Equal("new updater", File.ReadAllText(Path.Combine(here, "ElvaNo.exe.UPDATE")))
            Assert.Equal("note", File.ReadAllText(Path.Combine(here, "Folder", "Note.txt")))
            Assert.False(File.Exists(Path.Combine(here, "ElvaNor.zip")))
            Dim cmd As String = File.ReadAllText("cmd.log")
            Assert.StartsWith("cmd.exe /C updater.bat", cmd)
            ' cmd's log repeats the batch file's lines, which include renaming the zip library's
            ' .UPDATE file.
            Assert.Contains("ren C1.C1Zip.2.dll.UPDATE C1.C1Zip.2.dll", cmd)
        Finally
            File.Delete("cmd.log")
            File.Delete("updater.bat")
            File.Delete(Path.Combine(here, "ElvaNo.exe.UPDATE"))
            If Directory.Exists(Path.Combine(here, "Folder")) Then Directory.Delete(Path.Combine(here, "Folder"), True)
        End Try
    End Sub

    <Fact>
    Public Sub StartBrisaLinStartsItAndCloses()
        server.ServeVersions("1.0.0.0", "5.2.1006.11")
        ' Deleting the log first means that its reappearance proves this start.
        File.Delete("BrisaLin.log")
        Using s As New Session()
            Assert.True(s.Checked())
            s.Click("btnStartBrisaLin")
            ' This is checked right after the click with no wait, so the form is disposed within
            ' the click itself.
            Assert.True(s.Form.IsDisposed)
            ' BrisaLin may write its log after the click returns, so the test polls for it.
            Assert.True(s.WaitFor(Function() File.Exists("BrisaLin.log")))
        End Using
        Assert.Equal("BrisaLin started.", File.ReadAllText("BrisaLin.log").Trim())
    End Sub

    <Fact>
    Public Sub AboutNamesTheUpdaterAndZipLibraryVersions()
        server.ServeVersions("1.0.0.0", "5.2.1006.11")
        Using s As New Session()
            Assert.True(s.Checked())
            s.Click("AboutToolStripMenuItem")
            Assert.Equal("BrisaLin Updater Version: 1.0.0.0" & Environment.NewLine & "C1.C1Zip.2 Version: 1.0.0.0", s.Messages.Last())
        End Using
    End Sub
End Class
