Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports ElvaNo
Imports Xunit

'One download server stand-in for all tests, reached through http_proxy as the start command has it
Public Class DownloadServerFixture
    ''' <summary>
    ''' Folder repeats the URL path /file/application/update under the served root, so a file
    ''' written here answers the matching request.
    ''' </summary>
    Public ReadOnly Folder As String
    Public ReadOnly Temp As String

    Public Sub New()
        Dim root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Folder = Path.Combine(root, "file", "application", "update")
        Temp = Path.Combine(root, "temp")
        Directory.CreateDirectory(Folder)
        Directory.CreateDirectory(Temp)
        ' Port 0 lets the system pick a free port, and the probe is stopped so that the server can
        ' listen on that number.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As String = CType(probe.LocalEndpoint, IPEndPoint).Port.ToString()
        probe.Stop()
        ' It runs on a background thread, so it ends with the test process.
        Dim server As New Thread(Sub() DownloadServer.Main({root, port}))
        server.IsBackground = True
        server.Start()
        ' Both variables apply to the whole process and are set before any session builds FUpdate,
        ' so every test's downloads and temp files go through this server and folder.
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & port)
        Environment.SetEnvironmentVariable("TEMP", Temp)
    End Sub

    ''' <summary>
    ''' The folder is shared and overwritten, so each test serves the files it relies on instead of
    ''' counting on an earlier test.
    ''' </summary>
    Public Sub Serve(ByVal name As String, ByVal content() As Byte)
        File.WriteAllBytes(Path.Combine(Folder, name), content)
    End Sub

    Public Sub ServeVersions(ByVal updater As String, ByVal brisaLin As String)
        ' The file has two lines: the updater's version first, then BrisaLin's.
        Serve("Version.txt", Text.Encoding.ASCII.GetBytes(updater & vbCrLf & brisaLin & vbCrLf))
    End Sub

    Public Sub Remove(ByVal name As String)
        File.Delete(Path.Combine(Folder, name))
    End Sub
End Class

''' <summary>
''' Ties the fixture to the Updater collection, so xUnit creates it once for both test classes and
''' runs their tests serially.
''' </summary>
<CollectionDefinition("Updater")>
Public Class UpdaterCollection
    Implements ICollectionFixture(Of DownloadServerFixture)
End Class

'Shows FUpdate as the program does, answers its message boxes in turn and clicks its controls by name
Public Class Session
    Implements IDisposable

    Public ReadOnly Form As New FUpdate()
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' One answer is dequeued for each message box in order, and once the queue is empty every box
    ''' gets OK.
    ''' </summary>
    Private ReadOnly answers As Queue(Of DialogResult)
    ''' <summary>
    ''' A Forms timer only ticks while the UI thread pumps messages, as during WaitFor's DoEvents or
    ''' a message box's modal loop.
    ''' </summary>
    Private WithEvents ticker As New System.Windows.Forms.Timer With {.Interval = 50}
    Private whenReady As Func(Of Boolean)
    Private readyClick As String

    Public Sub New(ByVal ParamArray answers() As DialogResult)
        Me.answers = New Queue(Of DialogResult)(answers)
        ticker.Start()
        Form.Show()
    End Sub

    Private Sub ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ticker.Tick
        ' The forms are copied with ToList, because answering a box closes it and changes
        ' OpenForms.
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
            ' Matches the message box by its internal type name and reads its text from a private
            ' field. A box whose DialogResult is already set was handled on an earlier tick and is
            ' skipped.
            If box.GetType().Name = "MessageBoxForm" AndAlso box.DialogResult = DialogResult.None Then
                Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                box.DialogResult = If(answers.Count > 0, answers.Dequeue(), DialogResult.OK)
            End If
        Next
        If whenReady IsNot Nothing AndAlso whenReady() Then
            ' Cleared before clicking, so a tick that runs while the click is still pumping
            ' messages cannot click again.
            whenReady = Nothing
            Click(readyClick)
        End If
    End Sub

    Public Function Control(ByVal name As String) As Control
        ' The search includes nested controls, and an unknown name throws at index 0.
        Return Form.Controls.Find(name, True)(0)
    End Function

    Public Sub Click(ByVal name As String)
        Dim found() As Control = Form.Controls.Find(name, True)
        If found.Length > 0 Then
            ' Controls found by name are taken as buttons, and names not found among them are
            ' looked up as menu items.
            CType(found(0), Button).PerformClick()
        Else
            Form.MainMenuStrip.Items.Find(name, True)(0).PerformClick()
        End If
    End Sub

    'Clicks while another click is still running, once the condition holds
    Public Sub ClickWhen(ByVal name As String, ByVal condition As Func(Of Boolean))
        readyClick = name
        whenReady = condition
    End Sub

    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 30) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do Until condition() OrElse Now > deadline
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return condition()
    End Function

    'The version check has run to its end once Start BrisaLin is enabled
    Public Function Checked() As Boolean
        Return WaitFor(Function() Control("btnStartBrisaLin").Enabled)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer is disposed first so that it cannot tick against a disposed form.
        ticker.Dispose()
        Form.Dispose()
        'Application.Exit leaves a quit message that would end the next session's first message box
        Application.DoEvents()
    End Sub
End Class
