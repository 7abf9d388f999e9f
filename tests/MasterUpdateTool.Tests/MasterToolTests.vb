' Drives the tool end to end through its shared module state. xUnit builds a new instance per
' test, so the constructor's reset gives each test a fresh temporary application folder and
' default settings. Tests act on the default MainForm instance or a new DConfig, clicking buttons
' through reflection. MessageBoxAnswer answers message boxes and records their texts for
' comparison. Expected list rows are titles plus the status suffixes CheckINIInformation and
' UpdateFiles append.
Imports System.Diagnostics
Imports System.Reflection
Imports System.Xml.XPath

' The tool's work through MainForm, DConfig, NodeInfo and CommonModule as the program joins them,
' against the update site that the test command serves on port 8001 and tinyproxy on port 8888.
Public Class MasterToolTests
    Private Shared ReadOnly SiteUrl As String = "http://127.0.0.1:8001"
    ''' <summary>
    ''' Five levels up from the test assembly; the shared-folder tests read the same files the HTTP
    ''' site serves.
    ''' </summary>
    Private Shared ReadOnly SiteFolder As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(MasterToolTests).Assembly.Location), "../../../../../stubs/update-site"))
    ''' <summary>
    ''' A new GUID folder per test instance serves as the application root.
    ''' </summary>
    Private ReadOnly app As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly form As MainForm = My.MyProject.Forms.MainForm

    ' The state MainForm_Load leaves: the three arguments, the default settings and the check place.
    Public Sub New()
        ' Local versions 1.0, 3.0 and 1.0; Listed expects the first two to need an update and the
        ' third not.
        File.WriteAllText(Path.Combine(app, "Master.dat"), "1.0" & vbLf & "master data, edition 1" & vbLf)
        File.WriteAllText(Path.Combine(app, "Dict.dat"), "3.0" & vbLf)
        File.WriteAllText(Path.Combine(app, "Readme.txt"), "1.0" & vbLf)
        ' Set directly in place of command-line arguments; with this name the failing-update test
        ' sees no prompt to end an application.
        GApplicationFileName = "NoSuchApp.exe"
        GApplicationPath = app
        GApplicationName = "Sample"
        WindowTitle = "Sample"
        ' Cleared first so proxy or shared-folder values from an earlier test cannot survive in
        ' the shared table.
        INISettingHash.Clear()
        SetDefaultValue()
        INISettingHash(GINTRAINTERNETURL) = SiteUrl
        updatemode = INISettingHash(GDEFAULTCHECKPLACE)
    End Sub

    Private Shared Sub Click(ByVal button As Button)
        ' Calling OnClick raises the Click handlers even though the form was never shown;
        ' PerformClick would do nothing on a control that cannot be selected.
        GetType(Button).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button, New Object() {EventArgs.Empty})
    End Sub

    Private Function Lines() As String()
        Return form.LBUpdateFiles.Items.Cast(Of String)().ToArray()
    End Function

    ''' <summary>
    ''' Rows in the order of the site's information file: two updates, then one current file.
    ''' </summary>
    Private Shared ReadOnly Listed As String() = {"マスタデータ" & MSGIDU001, "辞書データ" & MSGIDU001, "説明書" & MSGIDU003}

    <Fact>
    Public Sub Check_ByUrl_ListsEachFileAndTheUpdateInformation()
        form.CheckINIInformation()
        Assert.Equal(Listed, Lines())
        Assert.StartsWith("サンプルアプリケーションのマスタ更新", form.TBUpdateInfo.Text)
        Assert.Equal("更新開始(&U)", form.BTNAction.Text)
        ' The downloaded information file stays in the work directory after the check.
        Assert.True(File.Exists(WorkDirectoryRootFullPath & SMBFSEP & GDEFAULTUPDATEINFOXML))
    End Sub

    <Fact>
    Public Sub Check_ThroughTheProxy_AndBySharedFolder()
        ' A loopback address never goes through a proxy; this machine's host name does, and names 127.0.0.1 here.
        INISettingHash(GINTRAINTERNETURL) = "http://" & Net.Dns.GetHostName() & ":8001"
        INISettingHash(GPROXYUSE) = GPROXYUSE_ON
        INISettingHash(GPROXYSERVER) = "127.0.0.1"
        ' Nothing listens on 8899, so the fetch fails, MSGID3001 appears and the button becomes
        ' Recheck; 8888 then succeeds.
        INISettingHash(GPROXYPORT) = "8899"
        Using answer As New MessageBoxAnswer(DialogResult.OK)
            form.CheckINIInformation()
            Assert.Equal({MSGID3001}, answer.Texts)
        End Using
        Assert.Equal("再確認(&R)", form.BTNAction.Text)
        INISettingHash(GPROXYPORT) = "8888"
        form.CheckINIInformation()
        Assert.Equal(Listed, Lines())

        updatemode = UPDATEMODEFROMSHARED
        ' The application folder holds no information file, so the shared-folder fetch fails with
        ' MSGID3003.
        INISettingHash(GSHAREDFOLDERPATH) = app
        Using answer As New MessageBoxAnswer(DialogResult.OK)
            form.CheckINIInformation()
            Assert.Equal({MSGID3003}, answer.Texts)
        End Using
        INISettingHash(GSHAREDFOLDERPATH) = SiteFolder
        form.CheckINIInformation()
        Assert.Equal(Listed, Lines())
    End Sub

    <Fact>
    Public Sub Settings_AskForEmptyFields_OkChecksAgain_CancelKeepsTheOldOnes()
        Dim dialog As New DConfig()
        dialog.Show()
        Using answer As New MessageBoxAnswer(DialogResult.OK)
            ' Each OK meets one unfilled field in turn, a whitespace-only URL counting as empty,
            ' and the dialog stays open.
            dialog.TBInterIntraURL.Text = " "
            Click(dialog.OK_Button)
            dialog.TBInterIntraURL.Text = SiteUrl
            dialog.CBInternetProxy.Checked = True
            Click(dialog.OK_Button)
            dialog.RBDefaultSharedFolder.Checked = True
            Click(dialog.OK_Button)
            Assert.Equal({MSGID2001, MSGID2002, MSGID2003}, answer.Texts)
        End Using
        Assert.True(dialog.Visible)
        ' Still the constructor's value, so the rejected blank URL was not stored.
        Assert.Equal(SiteUrl, INISettingHash(GINTRAINTERNETURL))

        dialog.TBSharedFolder.Text = SiteFolder
        ' The accepted OK stores the mode, the proxy flag and the folder, and reruns the check
        ' over the shared folder.
        Click(dialog.OK_Button)
        Assert.Equal(DialogResult.OK, dialog.DialogResult)
        Assert.Equal((UPDATEMODEFROMSHARED, GPROXYUSE_ON, SiteFolder), (updatemode, INISettingHash(GPROXYUSE), INISettingHash(GSHAREDFOLDERPATH)))
        Assert.Equal(Listed, Lines())

        dialog = New DConfig()
        dialog.Show()
        dialog.RBDefaultInternet.Checked = True
        dialog.TBSharedFolder.Text = ""
        ' Cancel keeps the earlier mode and folder despite the edits made in the dialog.
        Click(dialog.Cancel_Button)
        Assert.Equal((UPDATEMODEFROMSHARED, SiteFolder), (updatemode, INISettingHash(GSHAREDFOLDERPATH)))
    End Sub

    <Fact>
    Public Sub Update_EndsTheRunningApplication_FetchesSubFilesAndTheArchive_AndBacksUp()
        ' A copy of sleep runs for 60 seconds under the application's name; the form is given the
        ' name with ".exe".
        File.Copy("/bin/sleep", Path.Combine(app, "MasterTestApp"))
        Dim running As Process = Process.Start(Path.Combine(app, "MasterTestApp"), "60")
        GApplicationFileName = "MasterTestApp.exe"
        form.CheckINIInformation()
        Using answer As New MessageBoxAnswer(DialogResult.Yes)
            Click(form.BTNAction)
            ' Yes answers the prompt to end the application; the success message then gets OK.
            Assert.Equal({MSGID1001, MSGID0003}, answer.Texts)
        End Using
        ' Ending well inside five seconds shows the update stopped the process.
        Assert.True(running.WaitForExit(5000))
        Assert.Equal({"マスタデータ" & MSGIDU002, "辞書データ" & MSGIDU002, "説明書" & MSGIDU003}, Lines())
        Assert.StartsWith("2.0", File.ReadAllText(Path.Combine(app, "Master.dat")))
        Assert.Equal("sub file 2, edition 2" & vbLf, File.ReadAllText(Path.Combine(app, "sub/Sub2.dat")))
        ' Sub files and the archive's contents land in their own subfolders.
        Assert.Equal("word list 1, edition 3.1" & vbLf, File.ReadAllText(Path.Combine(app, "dict/Word1.dat")))
        Assert.StartsWith("1.0", File.ReadAllText(Path.Combine(app, "backup/Master.dat")))
        Assert.False(Directory.Exists(WorkDirectoryRootFullPath))
    End Sub

    <Fact>
    Public Sub Update_ThatFailsToCopy_RestoresTheBackups()
        ' A directory where a sub file must be copied makes the copy pass fail after the backups
        ' are made.
        Directory.CreateDirectory(Path.Combine(app, "sub/Sub2.dat"))
        form.CheckINIInformation()
        Using answer As New MessageBoxAnswer(DialogResult.OK)
            Click(form.BTNAction)
            Assert.Equal({MSGID0005}, answer.Texts)
        End Using
        Assert.StartsWith("1.0", File.ReadAllText(Path.Combine(app, "Master.dat")))
        Assert.Equal("再確認(&R)", form.BTNAction.Text)
    End Sub

    <Fact>
    Public Sub DownloadFile_ShowsItsProgressOnTheStatusStrip()
        Assert.True(DownloadFile(SiteUrl & "/files/Master.dat", Path.Combine(app, "copy.dat")))
        ' A finished download leaves the bar at 100 and the file name with its percentage on the
        ' status label.
        Assert.Equal((100, "Master.dat(100%完了)"), (form.TSPBStatus.Value, form.TSSLProcessInfo.Text))

        ' A server that sends no content length
        Dim server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        server.Start()
        ' A one-shot server reads the request and replies HTTP/1.0 with no Content-Length, so the
        ' body ends only when the connection closes.
        Dim answer As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                Using client As Net.Sockets.TcpClient = server.AcceptTcpClient(), stream As Net.Sockets.NetworkStream = client.GetStream()
                    stream.Read(New Byte(4095) {}, 0, 4096)
                    Dim reply As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & vbCrLf & "abc")
                    stream.Write(reply, 0, reply.Length)
                End Using
            End Sub)
        ' Port 0 let the system choose, so the URL takes the port from LocalEndpoint.
        Assert.True(DownloadFile("http://127.0.0.1:" & CType(server.LocalEndpoint, Net.IPEndPoint).Port & "/files/Chunked.dat", Path.Combine(app, "chunked.dat")))
        Assert.Equal("abc", File.ReadAllText(Path.Combine(app, "chunked.dat")))
        server.Stop()
    End Sub

    ''' <summary>
    ''' fileName is a raw XML fragment, so "" leaves out FileName; every node has one sub file.
    ''' </summary>
    Private Function Node(ByVal fileName As String, ByVal version As String, Optional ByVal attributes As String = "includecontent=""1""") As NodeInfo
        Dim xml As String = "<File><Title>t</Title>" & fileName & "<Version " & attributes & ">" & version & "</Version>" &
            "<SubFiles><SubFile><FileName>/s.dat</FileName></SubFile></SubFiles></File>"
        Return New NodeInfo(New XPathDocument(New StringReader(xml)).CreateNavigator().SelectSingleNode("File"))
    End Function

    <Fact>
    Public Sub CheckVersion_ComparesContentOrFileVersion_AndForcesCompulsion()
        Dim info As NodeInfo = Node("<FileName>/Missing.dat</FileName>", "1.0")
        ' A local file that does not exist always needs an update.
        Assert.True(info.CheckVersion())
        Assert.True(info.IsUpdate())
        info = Node("<FileName>/Master.dat</FileName>", "1.0")
        Assert.True(info.CheckVersion())
        ' Equal content version: no update, and the current version is read from the file's first
        ' line.
        Assert.Equal((False, "1.0", True), (info.IsUpdate(), info.GetFileCurrentFileVersion(), info.IsHasSubFile()))
        info = Node("<FileName>/Master.dat</FileName>", "1.1")
        info.CheckVersion()
        Assert.True(info.IsUpdate())
        ' compulsion="y" forces an update despite equal versions.
        info = Node("<FileName>/Master.dat</FileName>", "1.0", "includecontent=""1"" compulsion=""y""")
        info.CheckVersion()
        Assert.True(info.IsUpdate())

        GApplicationPath = Path.GetDirectoryName(GetType(MainForm).Assembly.Location)
        ' Without includecontent the version comes from the file itself, here an executable in the
        ' test output folder.
        info = Node("<FileName>/App.exe</FileName>", "1.0.0.0", "")
        info.CheckVersion()
        Assert.Equal((False, "1.0.0.0"), (info.IsUpdate(), info.GetFileCurrentFileVersion()))

        ' A node with no FileName or an empty Version fails the check and is never marked for
        ' update.
        For Each faulty As NodeInfo In {Node("", "1.0"), Node("<FileName>/Missing.dat</FileName>", "")}
            Assert.False(faulty.CheckVersion())
            Assert.False(faulty.IsUpdate())
        Next
    End Sub

    <Fact>
    Public Sub PathChecks_RefuseAFileNameOutsideItsFolder()
        Dim info As NodeInfo = Node("<FileName>/../outside.dat</FileName><GetFile>/Master.dat</GetFile>", "1.0")
        info.CheckVersion()
        Assert.True(info.IsUpdate())
        ' A name that climbs out of the application folder makes fetch, backup, copy and restore
        ' all refuse.
        Assert.Equal({False, False, False, False}, {info.GetUpdateFile(UPDATEMODEFROMNET), info.BackupApplicationFile(), info.CopyApplicationFile(), info.RestoreOriginalFiles()})
        Assert.False(File.Exists(Path.Combine(WorkDirectoryRootFullPath, "outside.dat")))
    End Sub
End Class
