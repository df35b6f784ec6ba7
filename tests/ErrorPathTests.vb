Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Shares the one DownloadServerFixture with JobTests through the Updater collection, so xUnit runs
''' these tests one at a time against the same served folder.
''' </summary>
<Collection("Updater")>
Public Class ErrorPathTests
    Private ReadOnly server As DownloadServerFixture
    Private ReadOnly log As String = Path.Combine(Application.StartupPath, "UpdaterLog.txt")

    Public Sub New(ByVal server As DownloadServerFixture)
        Me.server = server
        ' xUnit builds a new instance for each test, so the log is emptied first and every test
        ' reads only the lines its own session wrote.
        File.Delete(log)
    End Sub

    <Fact>
    Public Sub WithoutBrisaLinItSaysSoAndExits()
        Dim brisaLin As String = Path.Combine(Application.StartupPath, "BrisaLin.exe")
        ' Renaming the program makes it missing, and the Finally puts it back even when an
        ' assertion fails, because later tests start it.
        File.Move(brisaLin, brisaLin & ".away")
        Try
            Using s As New Session()
                Assert.True(s.WaitFor(Function() s.Form.IsDisposed))
                ' Single also proves that no other message box came up before the form closed
                ' itself.
                Assert.StartsWith(Application.StartupPath & "\BrisaLin.exe is missing.", s.Messages.Single())
            End Using
        Finally
            File.Move(brisaLin & ".away", brisaLin)
        End Try
    End Sub

    <Fact>
    Public Sub VersionFileMissingOnServerIsTriedFiveTimesThenLogged()
        server.Remove("Version.txt")
        Using s As New Session()
            ' Sixty seconds instead of the default thirty, because five failed tries have to run
            ' before the label changes.
            Assert.True(s.WaitFor(Function() s.Control("lblDetails").Text = "Failed to download Version.txt", 60))
            Assert.StartsWith("Failed to download http://downloads.example/file/application/update/Version.txt 5 times.", s.Messages.Last())
            Assert.False(s.Control("btnStartBrisaLin").Enabled)
        End Using
        ' The log is expected to hold six such lines for the five tries the message reports.
        Assert.Equal(6, File.ReadAllLines(log).Count(Function(line) line.StartsWith("System.Net.WebException")))
    End Sub

    <Fact>
    Public Sub AVersionFileOfOneLineEndsTheCheck()
        ' Only the updater's version line is served, with no BrisaLin line after it.
        server.Serve("Version.txt", Text.Encoding.ASCII.GetBytes("1.0.0.0" & vbCrLf))
        Using s As New Session()
            Assert.True(s.WaitFor(Function() s.Control("lblDetails").Text = "Failed to read Version.txt"))
            Assert.False(s.Control("btnStartBrisaLin").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ABrokenUpdaterZipIsNotHandedToCmd()
        server.ServeVersions("99.0.0.0", "5.2.1006.11")
        ' New Byte(99) gives 100 zero bytes, which do not form a zip archive.
        server.Serve("ElvaNor.zip", New Byte(99) {})
        Try
            Using s As New Session()
                ' Start BrisaLin is still enabled after the unzip fails, so the check runs to its
                ' end.
                Assert.True(s.Checked())
                Assert.StartsWith("Error in unzipAllFiles()", s.Messages.Last())
            End Using
            Assert.False(File.Exists("updater.bat"))
        Finally
            File.Delete("cmd.log")
            File.Delete("updater.bat")
        End Try
    End Sub

    <Fact>
    Public Sub SetupMissingOnServerIsLoggedAndGivesTheButtonsBack()
        server.ServeVersions("1.0.0.0", "5.2.1006.12")
        server.Remove("BrisaLinSetup.msi")
        Using s As New Session()
            Assert.True(s.Checked())
            s.Click("btnUpdate")
            Assert.True(s.WaitFor(Function() s.Control("lblDetails").Text = "Failed to download BrisaLinSetup.msi"))
            Assert.StartsWith("Failed to download http://downloads.example/file/application/update/BrisaLinSetup.msi", s.Messages.Last())
            Assert.True(s.Control("btnUpdate").Enabled)
            Assert.True(s.Control("btnStartBrisaLin").Enabled)
            Assert.Equal("Exit", s.Control("btnStop").Text)
        End Using
        Assert.Contains("System.Net.WebException", File.ReadAllText(log))
    End Sub
End Class
