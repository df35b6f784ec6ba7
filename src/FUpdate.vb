Imports System.Net
Imports System.IO
Imports C1.C1Zip

Public Class FUpdate

    ''' <summary>
    ''' Server address of the version file. The text after the final "/" becomes the local file name
    ''' in the startup folder. The file is read as two lines: the first is compared with this
    ''' updater's own version, the second with the installed program's file version.
    ''' </summary>
    Private Const versionText As String = "http://downloads.example/file/application/update/Version.txt"
    Private Const updateZip As String = "http://downloads.example/file/application/update/BrisaLin.zip"
    ''' <summary>
    ''' Installer package that the update button downloads asynchronously. Its file name, taken
    ''' after the last "/", names both the local copy under downloadToSetup and the package in the
    ''' msiexec line that StartSetupUpdater writes.
    ''' </summary>
    Private Const updateSetup As String = "http://downloads.example/file/application/update/BrisaLinSetup.msi"
    ''' <summary>
    ''' Package that replaces this updater itself. updateUpdater downloads it into the startup
    ''' folder, extracts it and then deletes it.
    ''' </summary>
    Private Const updaterZip As String = "http://downloads.example/file/application/update/ElvaNor.zip"
    ''' <summary>
    ''' Startup folder with a trailing backslash, so file names can be appended directly. It is set
    ''' in the Load handler and stays empty until then.
    ''' </summary>
    Private downloadTo As String = String.Empty
    ''' <summary>
    ''' Temporary folder for the installer, a subfolder of the TEMP environment folder, also ending
    ''' in a backslash. The update button creates it on demand before downloading.
    ''' </summary>
    Private downloadToSetup As String = String.Empty
    ''' <summary>
    ''' Set only after the installer download finishes without error or cancellation. The
    ''' FormClosing handler checks it to decide whether to launch the installer batch file.
    ''' </summary>
    Private isInstalling As Boolean
    ''' <summary>
    ''' Right-align and right-to-left reading flags for right-to-left UI cultures, and zero
    ''' otherwise. Every message box receives it, so text direction follows the user's culture.
    ''' </summary>
    Private localizedOptions As MessageBoxOptions
    ''' <summary>
    ''' Fills the path fields and message box options before the other handlers use them. Shown,
    ''' which runs after Load, depends on downloadTo already ending in a backslash. Example: a
    ''' startup path of C:\App gives downloadTo "C:\App\" and a log file at "C:\App\UpdaterLog.txt".
    ''' </summary>
    Private Sub frmUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        downloadTo = Application.StartupPath & "\"
        downloadToSetup = System.Environment.GetEnvironmentVariable("TEMP") & "\BrisaLin\"
        If System.Globalization.CultureInfo.CurrentUICulture.TextInfo.IsRightToLeft Then
            localizedOptions = MessageBoxOptions.RightAlign Or MessageBoxOptions.RtlReading
        Else
            localizedOptions = 0
        End If
    End Sub

    ''' <summary>
    ''' Appends an entry to UpdaterLog.txt in the startup folder: a separator line, the current date
    ''' and time, then the given text. The True argument opens the file for appending, so entries
    ''' accumulate across runs. For the caught exception types, a failure to write the log is shown
    ''' in a message box instead of being thrown to the caller.
    ''' </summary>
    Private Sub recordError(ByVal text As String)
        'Write Error Text to log file. 
        Try
            'Create or Open a file stream
            Dim oStreamWriter As New StreamWriter(downloadTo & "UpdaterLog.txt", True)

            'Write to the file
            oStreamWriter.WriteLine("=======================================================================================")
            ' Timestamp line, indented so it sits under the middle of the separator.
            oStreamWriter.WriteLine("                             " & Now())
            oStreamWriter.WriteLine(text)

            'Close the file
            oStreamWriter.Close()
        Catch exUnauthorized As UnauthorizedAccessException
            MessageBox.Show("Error in recordError() - Detailed Error log:" & Environment.NewLine & exUnauthorized.ToString(), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, localizedOptions)
        Catch exArgument As ArgumentException
            MessageBox.Show("Error in recordError() - Detailed Error log:" & Environment.NewLine & exArgument.ToString(), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, localizedOptions)
        Catch exDirectoryNotFound As DirectoryNotFoundException
            MessageBox.Show("Error in recordError() - Detailed Error log:" & Environment.NewLine & exDirectoryNotFound.ToString(), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, localizedOptions)
        Catch exIO As IO.IOException
            MessageBox.Show("Error in recordError() - Detailed Error log:" & Environment.NewLine & exIO.ToString(), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, localizedOptions)
        Catch exSecurity As System.Security.SecurityException
            MessageBox.Show("Error in recordError() - Detailed Error log:" & Environment.NewLine & exSecurity.ToString(), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, localizedOptions)
        Catch exObjectDisposed As ObjectDisposedException
            MessageBox.Show("Error in recordError() - Detailed Error log:" & Environment.NewLine & exObjectDisposed.ToString(), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, localizedOptions)
        End Try
    End Sub

    ''' <summary>
    ''' Synchronous download used by the retry loops. It returns True on success. It returns False
    ''' after logging when the web request fails or the path format is unsupported. Other exception
    ''' types are not caught and reach the caller. The call blocks the UI thread until the transfer
    ''' ends.
    ''' </summary>
    Private Function tryDownloadFile(ByVal address As String, ByVal filename As String) As Boolean
        Try
            WebClient1.DownloadFile(address, filename)
            Return True
        Catch e As WebException
            recordError(e.ToString)
            Return False
        Catch e As NotSupportedException
            recordError(e.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Waits about dblSecs seconds while pumping Windows messages, so the form keeps repainting and
    ''' answering input during retry pauses. It spins on the clock rather than sleeping. It is
    ''' Shared because it touches no instance state.
    ''' </summary>
    Private Shared Sub Delay(ByVal dblSecs As Double)
        'Delay loop.  Try using this to respect other network apps.
        'Hopefully won't be a problem with 5 tries and a 5 sec delay.
        Dim dtTimeUp As DateTime

        Const vSecond As Double = 1 / 86400
        ' The end time is fixed once, and the loop compares the clock against it on each pass.
        ' Example: a call with 5.0 returns on the first check after roughly five seconds have
        ' passed.
        dtTimeUp = Now.AddSeconds(vSecond).AddSeconds(dblSecs)
        While Now <= dtTimeUp
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' Deletes the file if it is present, so a missing file is a no-op. Failures of the caught
    ''' types are logged and shown but not rethrown, so callers carry on with their next step either
    ''' way.
    ''' </summary>
    Private Sub deleteFile(ByVal filename As String)
        Try
            If File.Exists(filename) Then
                File.Delete(filename)
            End If
        Catch ex As ArgumentException
            recordError(ex.ToString)
            MessageBox.Show("Error deleting " & filename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch ex As DirectoryNotFoundException
            recordError(ex.ToString)
            MessageBox.Show("Error deleting " & filename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch ex As IOException
            recordError(ex.ToString)
            MessageBox.Show("Error deleting " & filename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch ex As NotSupportedException
            recordError(ex.ToString)
            MessageBox.Show("Error deleting " & filename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch ex As UnauthorizedAccessException
            recordError(ex.ToString)
            MessageBox.Show("Error deleting " & filename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces this updater in four steps. It downloads the package with retries, extracts it,
    ''' deletes the zip, then writes updater.bat and hands over to it through a hidden cmd.exe
    ''' before exiting. The order matters: the batch file keeps deleting the running executable
    ''' until it is gone, so this process must exit for that loop to finish and for the new copy to
    ''' be renamed into place.
    ''' </summary>
    Private Sub updateUpdater()
        lblDetails.Text = "Updating Updater..."
        'Disable the Updaters update button
        btnUpdate.Enabled = False
        ' Both update controls are switched off so a second update cannot start while this one
        ' runs.
        UpdateToolStripMenuItem.Enabled = False

        'Delete Updater Zip
        'If ElvaNor.zip exists then delete it
        deleteFile(downloadTo & updaterZip.Substring(updaterZip.LastIndexOf("/", StringComparison.Ordinal) + 1))

        'Download the Updater zip file
        Dim Retries As Integer = 0
        ' Retry loop: on each failure it waits five seconds and tries again. Retries is checked
        ' before it is incremented, so the loop makes up to six attempts with five pauses between
        ' them. After the sixth failure it reports and returns.
        While Not tryDownloadFile(updaterZip, downloadTo & updaterZip.Substring(updaterZip.LastIndexOf("/", StringComparison.Ordinal) + 1))
            If Retries = 5 Then
                lblDetails.Text = "Failed to download " & updaterZip.Substring(updaterZip.LastIndexOf("/", StringComparison.Ordinal) + 1)
                MessageBox.Show("Failed to download " & updaterZip & _
                                " 5 times." & Environment.NewLine & _
                                "Please try again later or check ""UpdaterLog.txt"" for detailed error messages.", _
                                Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                                MessageBoxDefaultButton.Button1, localizedOptions)
                ' Returns to the Shown handler, which carries on with its remaining checks.
                Return
            Else
                Retries += 1
                Delay(5.0)
            End If
        End While

        'Extract the files from the Updater zip file
        If Not unzipAllFiles(downloadTo & updaterZip.Substring(updaterZip.LastIndexOf("/", StringComparison.Ordinal) + 1)) Then Return

        'Delete Updater Zip
        'If ElvaNor.zip exists then delete it
        deleteFile(downloadTo & updaterZip.Substring(updaterZip.LastIndexOf("/", StringComparison.Ordinal) + 1))

        'Rename Updater file to ElvaNor.exe
        'Find and End Update Updater Process

        'Starts a Process to find and end the "ElvaNo" process

        Dim EXEName As String = My.Application.Info.AssemblyName & ".exe"
        ' EXEName is built from the assembly name, so the batch file targets whichever updater
        ' executable is running now.
        MakeBat(EXEName)
        '=======================================================
        '   This must go here    
        '=======================================================
        Dim startinfo As New ProcessStartInfo
        startinfo.Arguments = "/C updater.bat"
        startinfo.WindowStyle = ProcessWindowStyle.Hidden
        startinfo.CreateNoWindow = True
        startinfo.FileName = "cmd.exe"
        ' cmd /C runs updater.bat by relative name, which relies on the same current directory
        ' where MakeBat wrote it. The window is hidden. Application.Exit follows at once so the
        ' batch loop can delete the executable.
        startProcess(startinfo)
        Application.Exit()
        '=======================================================

    End Sub

    ''' <summary>
    ''' Builds the handover script. It repeatedly deletes the updater executable and the zip library
    ''' until the executable is gone, which can only succeed once this process has exited and
    ''' released the files. It then renames the ".UPDATE" copies over the originals, starts the new
    ''' updater and deletes itself. The script is written by relative path into the current
    ''' directory, and False overwrites any earlier script.
    ''' </summary>
    Private Sub MakeBat(ByVal EXEName As String)
        'Write the Bat File
        Dim Bat As New System.Text.StringBuilder
        Bat.AppendLine("@echo off")
        Bat.AppendLine(":loopb")
        Bat.AppendLine("del " & EXEName & " > nul")
        Bat.AppendLine("del C1.C1Zip.2.dll > nul")
        ' Only the executable's presence controls the loop. The library delete is repeated along
        ' with it but never checked.
        Bat.AppendLine("IF EXIST " & EXEName & " goto loopb")
        ' These renames expect the extracted package to have left EXEName.UPDATE and
        ' C1.C1Zip.2.dll.UPDATE in the same directory the script runs in.
        Bat.AppendLine("ren " & EXEName & ".UPDATE " & EXEName)
        Bat.AppendLine("ren C1.C1Zip.2.dll.UPDATE C1.C1Zip.2.dll")
        Bat.AppendLine(EXEName)
        Bat.AppendLine("del updater.bat")
        'Save the Bat File
        Try
            ' Write failures of the caught types are only logged and shown, so updateUpdater still
            ' goes on to start cmd.exe and exit.
            My.Computer.FileSystem.WriteAllText("updater.bat", Bat.ToString, False)
        Catch ex As ArgumentException
            recordError(ex.ToString)
            MessageBox.Show("Error writing updater.bat" & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch ex As FileNotFoundException
            recordError(ex.ToString)
            MessageBox.Show("Error writing updater.bat" & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch ex As DirectoryNotFoundException
            recordError(ex.ToString)
            MessageBox.Show("Error writing updater.bat" & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch ex As IOException
            recordError(ex.ToString)
            MessageBox.Show("Error writing updater.bat" & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch ex As NotSupportedException
            recordError(ex.ToString)
            MessageBox.Show("Error writing updater.bat" & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch ex As System.Security.SecurityException
            recordError(ex.ToString)
            MessageBox.Show("Error writing updater.bat" & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        End Try
    End Sub

    ''' <summary>
    ''' Main startup sequence after the form appears. It checks that the main executable exists,
    ''' fetches and reads the version file, and offers to replace this updater if the file lists a
    ''' newer one. It then warns about older installs and enables the update button only when a
    ''' newer program version is listed. The AlreadyDownloaded argument skips the connection prompt
    ''' and the download, and reads whatever version file is already in the startup folder.
    ''' </summary>
    Private Sub frmUpdate_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown

        'Parse the command line
        Dim alreadyUpdated As Boolean
        ' Any argument that exactly matches AlreadyDownloaded, compared case-sensitively, sets the
        ' flag. Repeats change nothing.
        For Each item As String In Environment.GetCommandLineArgs()
            If item = "AlreadyDownloaded" Then
                alreadyUpdated = True
            End If
        Next

        '=============================================================================
        '        If BrisaLin.exe does not exist, then stop everything
        '=============================================================================
        If Not System.IO.File.Exists(downloadTo & "BrisaLin.exe") Then
            ' Without the main executable there is nothing to compare or launch, so the updater
            ' tells the user and exits. The Return is needed because Application.Exit does not
            ' stop the rest of this handler by itself.
            MessageBox.Show(downloadTo & "BrisaLin.exe is missing." & Environment.NewLine & _
                            "Please reinstall BrisaLin using the latest install file found at " & _
                            "http://downloads.example", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
            Application.Exit()
            Return
        End If

        '=============================================================================
        '     Internet connectivity check
        '          Check if we can get at the version file
        '=============================================================================

        If Not alreadyUpdated Then
            'Notify the user that we want them to be connected
            MessageBox.Show("Press OK when connected to the internet", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
            lblDetails.Text = "Downloading Updated Version Info..."
        End If

        'Get the filenames for the the current version, server's version and updated version needed
        Dim versionFilename As String = String.Empty
        Dim serverVersion As String = String.Empty
        Dim currentVersion As String = String.Empty
        Dim updateVersion As String = String.Empty

        ' Local name of the version file, taken after the final "/" of its address.
        versionFilename = versionText.Substring(versionText.LastIndexOf("/", StringComparison.Ordinal) + 1)
        'Get the current version of the dll being checked.
        currentVersion = FileVersionInfo.GetVersionInfo(downloadTo & "BrisaLin.exe").FileVersion

        Dim currentVersionFormatted() As String
        ' FileVersion is split on ".", and each of its first four parts must parse as an integer,
        ' since fewer parts make the indexing below throw. The label pads parts two to four to at
        ' least two digits. Example: 5.2.1006.1 shows as 5.02.1006.01, while 1006 keeps all four
        ' digits.
        currentVersionFormatted = currentVersion.Split(CChar("."))

        'Set the Current Version lable to the current version of BrisaLin
        lblCurrVersion.Text = "Current Version: " & _
            String.Format(System.Globalization.CultureInfo.CurrentCulture, _
                          "{0}.{1:00}.{2:00}.{3:00}", _
                          CInt(currentVersionFormatted(0)), _
                          CInt(currentVersionFormatted(1)), _
                          CInt(currentVersionFormatted(2)), _
                          CInt(currentVersionFormatted(3)))

        ' When not already downloaded, the old version file is removed first. A failed download
        ' then cannot leave earlier data behind to be read.
        If Not alreadyUpdated Then
            'Delete Version Text File
            'If Version.txt exists then delete it
            deleteFile(downloadTo & versionFilename)

            'Download the Version text file
            Dim retries As Integer = 0

            ' Same retry pattern as updateUpdater: up to six attempts, five seconds apart, then a
            ' message and an early return that leaves the other controls as they were.
            While Not tryDownloadFile(versionText, downloadTo & versionFilename)
                If retries = 5 Then
                    lblDetails.Text = "Failed to download " & versionFilename
                    MessageBox.Show("Failed to download " & versionText & _
                                    " 5 times." & Environment.NewLine & _
                                    "Please try again later or check ""UpdaterLog.txt"" for detailed error messages.", _
                                    Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                                    MessageBoxDefaultButton.Button1, localizedOptions)
                    Return
                Else
                    retries += 1
                    Delay(5.0)
                End If
            End While
        End If
        ' Reached both after a fresh download and when AlreadyDownloaded skipped it.
        lblDetails.Text = "Updated Version Info Downloaded."

        'Open the Version text File and read the top line with the version number
        Try
            ' The first line is compared with this updater's version, the second with the
            ' installed program's. If opening or reading fails, both strings stay empty and the
            ' check after the delete stops the handler.
            Dim fVersion As StreamReader = File.OpenText(downloadTo & versionFilename)
            serverVersion = fVersion.ReadLine
            updateVersion = fVersion.ReadLine
            fVersion.Close()
        Catch exUnauthorized As UnauthorizedAccessException
            recordError(exUnauthorized.ToString)
            MessageBox.Show("Error reading " & downloadTo & versionFilename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch exArgument As ArgumentException
            recordError(exArgument.ToString)
            MessageBox.Show("Error reading " & downloadTo & versionFilename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch exPathTooLong As IO.PathTooLongException
            recordError(exPathTooLong.ToString)
            MessageBox.Show("Error reading " & downloadTo & versionFilename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch exDirectoryNotFound As DirectoryNotFoundException
            recordError(exDirectoryNotFound.ToString)
            MessageBox.Show("Error reading " & downloadTo & versionFilename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch exFileNotFound As FileNotFoundException
            recordError(exFileNotFound.ToString)
            MessageBox.Show("Error reading " & downloadTo & versionFilename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch exNotSupported As NotSupportedException
            recordError(exNotSupported.ToString)
            MessageBox.Show("Error reading " & downloadTo & versionFilename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch exMemory As OutOfMemoryException
            recordError(exMemory.ToString)
            MessageBox.Show("Error reading " & downloadTo & versionFilename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch exIO As IOException
            recordError(exIO.ToString)
            MessageBox.Show("Error reading " & downloadTo & versionFilename & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        End Try   'From reading the version number

        'Delete Version Text File
        'If Version.txt exists then delete it
        deleteFile(downloadTo & versionFilename)
        ' A single test covers an unreadable file, empty lines and a short file, because ReadLine
        ' returns Nothing past the end. In every case the handler stops here with only the details
        ' label changed.
        If String.IsNullOrEmpty(serverVersion) OrElse String.IsNullOrEmpty(updateVersion) Then
            lblDetails.Text = "Failed to read " & versionFilename
            Return
        End If

        ' The listed program version gets the same four-part parse and two-digit padding as the
        ' current version label.
        Dim upd() As String = updateVersion.Split(CChar("."))

        lblUpdateVersion.Text = "Updated Version: " & _
            String.Format(System.Globalization.CultureInfo.CurrentCulture, _
                          "{0}.{1:00}.{2:00}.{3:00}", _
                          CInt(upd(0)), _
                          CInt(upd(1)), _
                          CInt(upd(2)), _
                          CInt(upd(3)))


        '=============================================================================
        '        Check to see if the updater needs to be updated
        '=============================================================================

        Dim localVersion() As String = Application.ProductVersion.Split(CChar("."))
        Dim serverVersionSplit() As String = serverVersion.Split(CChar("."))

        'Look for a difference in one of four places to indicate the need to update the Updater
        If CInt(serverVersionSplit(0)) > CInt(localVersion(0)) _
           Or CInt(serverVersionSplit(0)) = CInt(localVersion(0)) _
           And CInt(serverVersionSplit(1)) > CInt(localVersion(1)) _
           Or CInt(serverVersionSplit(0)) = CInt(localVersion(0)) _
           And CInt(serverVersionSplit(1)) = CInt(localVersion(1)) _
           And CInt(serverVersionSplit(2)) > CInt(localVersion(2)) _
           Or CInt(serverVersionSplit(0)) = CInt(localVersion(0)) _
           And CInt(serverVersionSplit(1)) = CInt(localVersion(1)) _
           And CInt(serverVersionSplit(2)) = CInt(localVersion(2)) _
           And CInt(serverVersionSplit(3)) > CInt(localVersion(3)) Then


            'Stating that the Updater needs to be updated.
            If MessageBox.Show("BrisaLin Updater needs updating." & _
                               Environment.NewLine & _
                               "Press Ok to update or Cancel to exit this updater.", _
                               Application.ProductName, MessageBoxButtons.OKCancel, _
                               MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, _
                               localizedOptions) = Windows.Forms.DialogResult.OK Then
                'Pressing OK will update the updater
                '===========================    Update the updater
                '===========================    Update the updater
                '===========================    Update the updater
                updateUpdater()
                '===========================    Update the updater
                '===========================    Update the updater
                '===========================    Update the updater

            Else
                'Exiting the application when NOT updateing the updater.
                Application.Exit()
                ' Declining to update the updater exits, and Return keeps the later checks from
                ' running.
                Return
            End If
        End If   'Updating the updater

        '=============================================================================
        '               Samples of the versions numbers
        '=============================================================================
        'currentversion      5.02.1006.01  (version installed on the hard drive)
        'versionnumber       (5.02.1006.02) - read from the text file

        '=============================================================================
        '              Inform user if their version needs unistall
        '=============================================================================

        Dim VersionSplit() As String = currentVersion.Split(CChar("."))
        ' Second line of the version file, split for the newer-version check further down.
        Dim updateVersionSplit() As String = updateVersion.Split(CChar("."))


        ' Flags installed versions below 5.2.1006.11 using the same left-to-right pattern against
        ' fixed numbers. Example: 5.2.1006.3 matches the fourth alternative, 5.2.1007.0 matches
        ' none, and 4.9.9999.99 matches the first.
        If CInt(VersionSplit(0)) < 5 _
           Or CInt(VersionSplit(0)) = 5 And CInt(VersionSplit(1)) < 2 _
           Or CInt(VersionSplit(0)) = 5 And CInt(VersionSplit(1)) = 2 And CInt(VersionSplit(2)) < 1006 _
           Or CInt(VersionSplit(0)) = 5 And CInt(VersionSplit(1)) = 2 And CInt(VersionSplit(2)) = 1006 And CInt(VersionSplit(3)) < 11 Then

            If MessageBox.Show("A error has been found in the updating process which may have caused multiple entries for BrisaLin to be placed within Windows’ Add/Remove Programs which may stop upgrades and new installations of BrisaLin." & _
                               Environment.NewLine & Environment.NewLine & _
                               "Before attempting to upgrade, please check your computer’s Add/Remove Programs (just called Programs in Windows Vista/7) in the Control Panel for multiple entries of BrisaLin." & _
                               Environment.NewLine & Environment.NewLine & _
                               "If there are multiple entries, please unistall all of them and reinstall BrisaLin by downloading the installer from the BrisaLin website." & _
                               Environment.NewLine & Environment.NewLine & _
                               "Would you like to exit this updater now?", _
                Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Error, _
                MessageBoxDefaultButton.Button1, localizedOptions) = Windows.Forms.DialogResult.Yes Then
                Application.Exit()
            End If
        End If  'Inform user if their version needs unistall

        '=============================================================================
        '           Enable Start App and Exit is app has been successfully downloaded
        '           User will be able to Start the App after failed update attempt
        '=============================================================================
        btnStartBrisaLin.Enabled = True
        StartBrisaLinToolStripMenuItem.Enabled = True
        ' The Exit caption makes btnStop_Click close the form instead of cancelling a download.
        btnStop.Text = "Exit"
        btnStop.Enabled = True

        '=============================================================================
        '               If there is a newer version, enable update button
        '=============================================================================

        If CInt(updateVersionSplit(0)) > CInt(VersionSplit(0)) _
        Or CInt(updateVersionSplit(0)) = CInt(VersionSplit(0)) And CInt(updateVersionSplit(1)) > CInt(VersionSplit(1)) _
        Or CInt(updateVersionSplit(0)) = CInt(VersionSplit(0)) And CInt(updateVersionSplit(1)) = CInt(VersionSplit(1)) And CInt(updateVersionSplit(2)) > CInt(VersionSplit(2)) _
        Or CInt(updateVersionSplit(0)) = CInt(VersionSplit(0)) And CInt(updateVersionSplit(1)) = CInt(VersionSplit(1)) And CInt(updateVersionSplit(2)) = CInt(VersionSplit(2)) And CInt(updateVersionSplit(3)) > CInt(VersionSplit(3)) Then
            ' Enabled only when the listed program version is strictly greater than the installed
            ' one, by the same four-alternative comparison. Equal or lower versions fall to the
            ' else branch, which appends an up-to-date note to the details label.
            btnUpdate.Enabled = True
            UpdateToolStripMenuItem.Enabled = True
        Else
            lblDetails.Text = lblDetails.Text + Environment.NewLine + "You have the most up-to-date version of BrisaLin."
        End If
    End Sub

    ''' <summary>
    ''' Starts the installer download. The controls that could start another download or launch the
    ''' program are disabled, and btnStop becomes a Stop button, so a click during the transfer
    ''' cancels it. This handler waits for the asynchronous download in a message-pumping loop. The
    ''' completion handler decides what happens next.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click, UpdateToolStripMenuItem.Click
        Dim filename As String = String.Empty

        'Disable the Update Button
        btnUpdate.Enabled = False
        UpdateToolStripMenuItem.Enabled = False
        btnStartBrisaLin.Enabled = False
        StartBrisaLinToolStripMenuItem.Enabled = False

        'Enable the Exit Button = Stop the update
        btnStop.Text = "Stop"
        btnStop.Enabled = True
        StopToolStripMenuItem.Enabled = True

        '========================================================
        '         Download new BrisaLin Setup File
        '========================================================

        filename = updateSetup.Substring(updateSetup.LastIndexOf("/", StringComparison.Ordinal) + 1)

        ' The setup folder must exist before the downloaded file can be written into it.
        If Not Directory.Exists(downloadToSetup) Then
            Directory.CreateDirectory(downloadToSetup)
        End If

        'Delete BrisaLinSetup.msi file if it exists
        deleteFile(downloadToSetup & filename)
        'Download the BrisaLinSetup.Msi file
        Try
            ' DownloadFileAsync returns at once. The loop keeps the form responsive and lets the
            ' progress and completion events run until IsBusy turns false. Errors during the
            ' transfer itself reach WebClient1_DownloadFileCompleted through e.Error. These Catch
            ' blocks only cover failures to start it.
            WebClient1.DownloadFileAsync(New Uri(updateSetup), downloadToSetup & filename)
            While WebClient1.IsBusy
                Application.DoEvents()
            End While
        Catch ex As WebException
            MessageBox.Show("Error accessing " & versionText & Environment.NewLine & _
                            "Please check your internet connection and try again.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch ex As InvalidOperationException
            MessageBox.Show("Error downloading to " & downloadToSetup & filename & Environment.NewLine & _
                            "A file may already exist and be in use.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        End Try

    End Sub

    'Unzip all files from a zip file

    Private Function unzipAllFiles(ByVal zipFileName As String) As Boolean

        'Examine each file in the zip file and extract to downloadTo
        'A progress bar is used to show that something is happing.
        'The percent on the download bar is an approximation.

        Dim unzip As New C1ZipFile
        ' Extracts every archive entry into the startup folder while moving the progress bar. It
        ' returns True once all entries are handled. If any exception occurs, it logs and shows
        ' the error and returns False, which lets updateUpdater stop before writing its batch
        ' file. The count starts at 1 so the first entry already advances the bar.
        Dim count As Integer = 1
        Try
            unzip.Open(zipFileName)
            Dim entryCount As Integer = unzip.Entries.Count
            For Each entry As C1ZipEntry In unzip.Entries

                ' Maps entries onto the upper half of the bar, 50 to 100. Example: with 4 entries,
                ' counts 1 to 4 give 62.5, 75, 87.5 and 100, which CInt rounds half to even as 62,
                ' 75, 88 and 100. An empty archive never enters the loop, so this division is
                ' never reached with zero entries.
                ProgressBar1.Value = CInt(50 / entryCount * count + 50)
                '======================================================
                'Extract Files
                If entry.SizeCompressed = 0 Then
                    'This is a subdirectory
                    If Not Directory.Exists(downloadTo & entry.FileName) Then
                        ' Any entry with zero compressed size is treated as a directory and
                        ' created under the startup folder instead of being extracted.
                        Directory.CreateDirectory(downloadTo & entry.FileName)
                    End If
                Else
                    'It is file.  Is it a root file or a subdirectory file
                    Dim pathParts As String() = entry.FileName.Split(CChar("/"))
                    ' Entry names use "/" separators. A name with more than one part gets an
                    ' explicit destination under the startup folder. A root-level name is
                    ' extracted to the library's default target.
                    If pathParts.Length > 1 Then
                        'it is a file in a subdirectory
                        unzip.Entries.Extract(entry.FileName, downloadTo & entry.FileName)
                    Else
                        'It is a root file
                        unzip.Entries.Extract(entry.FileName)
                    End If
                End If
                '======================================================
                count += 1
            Next
            ' Reached only after every entry has been processed.
            Return True
        Catch ex As Exception
            recordError(ex.ToString)
            MessageBox.Show("Error in unzipAllFiles()" & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
            Return False
        End Try
    End Function

    'download completed event
    Private Sub WebClient1_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles WebClient1.DownloadFileCompleted
        '========================================================
        ' Cancel Download
        '========================================================
        If e.Cancelled = True Then

            'Enable the Update Button
            btnUpdate.Enabled = True
            ' A cancellation, from btnStop or from the form closing, restores the idle controls.
            ' btnStop itself stays enabled with the Exit caption, so its next click closes the
            ' form.
            UpdateToolStripMenuItem.Enabled = True
            'Enable the Start App Button
            btnStartBrisaLin.Enabled = True
            StartBrisaLinToolStripMenuItem.Enabled = True
            'Enable the Exit Button
            btnStop.Text = "Exit"
            StopToolStripMenuItem.Enabled = False
            lblDetails.Text = "Download cancelled.  Update was not completed."

            'Delete partially updated file
            deleteFile(downloadToSetup & updateSetup.Substring(updateSetup.LastIndexOf("/", StringComparison.Ordinal) + 1))
            ' The partial installer was deleted just above, so a later attempt starts with no
            ' leftover file.
            Exit Sub
        End If

        '========================================================
        ' Error Return
        '========================================================
        If Not e.Error Is Nothing Then

            ' A transfer error is logged in full and then handled like a cancellation: the
            ' controls are restored, a message is shown and the partial file is removed.
            recordError(e.Error.ToString())
            lblDetails.Text = "Failed to download " & updateSetup.Substring(updateSetup.LastIndexOf("/", StringComparison.Ordinal) + 1)
            'Enable the Update Button
            btnUpdate.Enabled = True
            UpdateToolStripMenuItem.Enabled = True
            'Enable the Start App Button
            btnStartBrisaLin.Enabled = True
            StartBrisaLinToolStripMenuItem.Enabled = True
            'Enable the Exit Button
            btnStop.Text = "Exit"
            StopToolStripMenuItem.Enabled = False

            MessageBox.Show("Failed to download " & updateSetup & Environment.NewLine & _
                            "Please try again later or check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, _
                            localizedOptions)

            'Delete partially updated file
            deleteFile(downloadToSetup & updateSetup.Substring(updateSetup.LastIndexOf("/", StringComparison.Ordinal) + 1))
            Exit Sub
        End If


        '*********************************************************************************
        'Finished Downloading BrisaLinSetup.msi
        '*********************************************************************************
        isInstalling = True
        'Disable the Exit Button
        btnStop.Enabled = False
        StopToolStripMenuItem.Enabled = False

        ' Success path. isInstalling was just set, so the Close call below raises FormClosing,
        ' which starts the installer batch file. The stop controls are disabled first so the
        ' download cannot be cancelled between these steps.
        lblDetails.Text = "Download Complete.  Now installing..."
        ProgressBar1.Value = 0
        Close()
    End Sub

    'download progress
    Private Sub WebClient1_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles WebClient1.DownloadProgressChanged
        ' The percentage comes straight from the client. Sizes are divided by 1024 twice and shown
        ' to two decimals, so 5,242,880 bytes received shows as 5.00MB.
        ProgressBar1.Value = e.ProgressPercentage
        '***********************
        lblDetails.Text = "Downloading..." & Environment.NewLine & _
            (e.BytesReceived / 1024 / 1024).ToString("f2", System.Globalization.CultureInfo.CurrentCulture) & "MB of " & _
            (e.TotalBytesToReceive / 1024 / 1024).ToString("f2", System.Globalization.CultureInfo.CurrentCulture) & "MB receieved."
    End Sub

    ''' <summary>
    ''' Runs on every close, whatever triggered it. With isInstalling set, the installer batch file
    ''' is started before the form goes away. Any download still running is cancelled in either
    ''' case.
    ''' </summary>
    Private Sub frmUpdate_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If isInstalling Then
            StartSetupUpdater()
        End If
        If WebClient1.IsBusy Then
            WebClient1.CancelAsync()
        End If
    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click, StopToolStripMenuItem.Click
        ' The caption doubles as the mode flag. "Exit" closes the form, and any other caption
        ' cancels the running download, after which the completion handler restores the controls.
        If btnStop.Text = "Exit" Then
            Me.Close()
        Else
            'Cancel Update
            If WebClient1.IsBusy Then
                WebClient1.CancelAsync()
            End If
        End If
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        ' The zip library's file version is read from the startup folder, while the updater's own
        ' version comes from its assembly.
        MessageBox.Show("BrisaLin Updater Version: " & Application.ProductVersion & Environment.NewLine & _
                        "C1.C1Zip.2 Version: " & FileVersionInfo.GetVersionInfo(downloadTo & "C1.C1Zip.2.dll").FileVersion, _
                        "About BrisaLin Updater", MessageBoxButtons.OK, MessageBoxIcon.Information, _
                        MessageBoxDefaultButton.Button1, localizedOptions)
    End Sub

    Private Sub btnStartBrisaLin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartBrisaLin.Click, StartBrisaLinToolStripMenuItem.Click
        ' Started by relative file name, so it resolves against the current directory rather than
        ' downloadTo. The form closes right afterwards, whether or not the start succeeded.
        Dim startinfo As New ProcessStartInfo("BrisaLin.exe")
        startinfo.WindowStyle = ProcessWindowStyle.Normal
        startProcess(startinfo)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes a batch file in the setup folder and starts it. The script installs the downloaded
    ''' package with msiexec using basic UI (/qb), with TARGETDIR set to the updater's startup
    ''' folder, then launches the installed program from that folder. Any earlier script of the same
    ''' name is removed first. It is called only from FormClosing once isInstalling is set.
    ''' </summary>
    Private Sub StartSetupUpdater()
        '=============================================================================
        '               Starts a process to update the BrisaLin software
        '               The batch file is deleted by this updater when it runs
        '=============================================================================
        Dim bat As String = downloadToSetup & "ElvaNo.bat"
        deleteFile(bat)

        Dim writer As New StreamWriter(bat)
        ' Paths are wrapped in quotes so spaces in the temp or startup path do not split the
        ' arguments. Example: a startup path of C:\Program Files\App gives TARGETDIR="C:\Program
        ' Files\App\".
        writer.WriteLine("msiexec /i """ & _
                         downloadToSetup & _
                         updateSetup.Substring(updateSetup.LastIndexOf("/", StringComparison.Ordinal) + 1) & _
                         """ /qb TARGETDIR=""" & Application.StartupPath & "\""")
        writer.WriteLine("""" & Application.StartupPath & "\BrisaLin.exe""")
        writer.Close()

        Dim startinfo As New ProcessStartInfo
        startinfo.WindowStyle = ProcessWindowStyle.Hidden
        startinfo.CreateNoWindow = True
        ' The batch file is started directly by its full path in the setup folder, with its window
        ' hidden.
        startinfo.FileName = bat
        startProcess(startinfo)

    End Sub

    ''' <summary>
    ''' Shared launcher. Failures of the caught types are logged and shown but never rethrown, so a
    ''' caller such as updateUpdater still goes on to exit the application even when the start
    ''' failed.
    ''' </summary>
    Private Sub startProcess(ByVal info As ProcessStartInfo)
        'Use a process Start Info object to start the process

        'Error Handling
        Try
            Diagnostics.Process.Start(info)
        Catch ex As InvalidOperationException
            recordError(ex.ToString)
            MessageBox.Show("Error starting " & info.FileName & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch ex As ArgumentNullException
            recordError(ex.ToString)
            MessageBox.Show("Error starting " & info.FileName & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        Catch ex As ComponentModel.Win32Exception
            recordError(ex.ToString)
            MessageBox.Show("Error starting " & info.FileName & Environment.NewLine & _
                            "Check ""UpdaterLog.txt"" for detailed error messages.", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1, localizedOptions)
        End Try

    End Sub
End Class
